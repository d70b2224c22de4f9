namespace PWDC.Classes.States
{
	using System;
	using System.ComponentModel;
	using PWDC.Classes.Data;
	using PWDC.Controls.States;

	/// <summary>State representation for showing errors</summary>
	internal class clsStateError : clsState
	{
		#region private fields

		/// <summary>list of the errors to show</summary>
		private BindingList<clsErrorItem> m_ErrorList = null;
		#endregion

		#region construction and initialization

		/// <summary>Initializes a new instance of the <see cref="clsStateError" /> class.</summary>
		/// <param name="statemachine">reference to state machine</param>
		/// <param name="errortext">short description of the error</param>
		/// <param name="errordesc">error description</param>
		public clsStateError(clsStateMachine statemachine, string errortext, string errordesc = "") : base(enumState.Error, statemachine)
		{
			// The state is created with its first error, so the list is not empty at start.
			this.m_ErrorList = new BindingList<clsErrorItem>();
			this.AddError(errortext, errordesc);
		}
		#endregion

		#region public methods

		/// <summary>Adds an error to the error list</summary>
		/// <param name="errortext">short description of the error</param>
		/// <param name="errordesc">error description</param>
		public void AddError(string errortext, string errordesc = "")
		{
			if (this.StateMachine.MainUi.InvokeRequired)
			{
				// The list is bound to the UI, so adds from other threads are posted to the UI
				// thread. The item appears only after this call returns.
				this.StateMachine.MainUi.BeginInvoke(new Action<string, string>(this.AddError), errortext, errordesc);
				return;
			}

			this.m_ErrorList.Add(new clsErrorItem(errortext, errordesc));
		}

		/// <summary>Removes an error from the error list</summary>
		/// <param name="item">the error</param>
		public void RemoveError(clsErrorItem item)
		{
			// Items not in the list are ignored.
			if (this.m_ErrorList.Contains(item))
			{
				this.m_ErrorList.Remove(item);
				if (this.m_ErrorList.Count == 0)
				{
					// Removing the last error also removes this state from the state machine.
					this.StateMachine.RemoveState(this, false, true);
				}
			}
		}
		#endregion

		#region properties

		/// <summary>Gets sthe error list</summary>
		public BindingList<clsErrorItem> ErrorList
		{
			get
			{
				return this.m_ErrorList;
			}
		}

		/// <summary>
		/// Gets the reference to the user interface
		/// </summary>
		public override Type UIType
		{
			get
			{
				return typeof(ctrlStateWpfError);
			}
		}
		#endregion
	}
}
