namespace PWDC.Classes.States
{
	using System;
	using System.Windows.Input;
	using PWDC.Classes.ViewModel;
	using PWDC.Controls.States;

	/// <summary>base state to have a state with indication of an ongoing process and a cancel option</summary>
	public abstract class clsStateWaitDialog : clsState
	{
		#region private fields

		/// <summary>reference to the cancel command</summary>
		private clsCommand m_CancelCommand;

		/// <summary>Description to indicate the current step of initialization</summary>
		private string m_StateText1 = "";

		/// <summary>Description to indicate the current step of initialization</summary>
		private string m_StateText2 = "";

		/// <summary>title of wait dialog--</summary>
		private string m_Title = "";
		#endregion

		#region construction and initialization

		/// <summary>Initializes a new instance of the <see cref="clsStateWaitDialog" /> class.</summary>
		/// <param name="state">State value, which is presented by this object</param>
		/// <param name="statemachine">reference to state machine</param>
		public clsStateWaitDialog(enumState state, clsStateMachine statemachine) : base(state, statemachine)
		{
			// Wait dialogs are not stacked and show indeterminate progress by default. Subclasses
			// may set StackState back after this constructor.
			StackState = false;
			this.Modal = true;
			this.m_CancelCommand = new clsCommand(this.CancelButton_Click);
		}
		#endregion

		#region properties

		/// <summary>Gets the cancel command</summary>
		public ICommand CancelCommand
		{
			get
			{
				return this.m_CancelCommand;
			}
		}

		/// <summary>
		/// Gets or sets the state description shown below default path 1/>
		/// </summary>
		public string StateText1
		{
			get
			{
				return this.m_StateText1;
			}

			set
			{
				this.m_StateText1 = value;
				this.OnPropertyChanged("StateText1");
			}
		}

		/// <summary>
		/// Gets or sets the state description shown below default path 2/>
		/// </summary>
		public string StateText2
		{
			get
			{
				return this.m_StateText2;
			}

			set
			{
				this.m_StateText2 = value;
				this.OnPropertyChanged("StateText2");
			}
		}
		
		/// <summary>Gets or sets the title of wait dialog--</summary>
		public string Title
		{
			get
			{
				return this.m_Title;
			}

			set
			{
				this.m_Title = value;
				this.OnPropertyChanged("Title");
			}
		}

		/// <summary>
		/// Gets the type of the user interface for the state
		/// </summary>
		public override Type UIType
		{
			get
			{
				// All subclasses share this dialog UI unless they override UIType.
				return typeof(ctrlStateWpfWaitDialog);
			}
		}
		#endregion

		#region public methods

		/// <summary>This overridable function is called, when Cancel button is clicked</summary>
		protected virtual void OnCancel()
		{
		}

		/// <summary>Occurs when the cancel button has been clicked</summary>
		private void CancelButton_Click()
		{
			// Exceptions from OnCancel are swallowed so a failing cancel doesn't escape the button
			// command.
			try
			{
				this.OnCancel();
			}
			catch
			{
			}
		}
		#endregion
	}
}
