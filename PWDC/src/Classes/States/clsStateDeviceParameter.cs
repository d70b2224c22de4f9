namespace PWDC.Classes.States
{
	using System;
	using PWDC.Classes.Actions;
	using PWDC.Classes.Data;
	using PWDC.Classes.Extensions;
	using PWDC.Classes.Functions;
	using PWDC.Classes.ViewModel;
	using PWDC.Controls.States;
	using PWID.Classes;
	using PWID.Enumerations;
	using PWID.Interfaces;
	using PWUtil.Language.Classes;
	using PWBaseAddin.TopologyScan.Classes;
	using PWDC.Classes.General;
	using PWDC.Forms;

	/// <summary>state when showing the parameters of the device</summary>
	internal class clsStateDeviceParameter : clsState
	{
		#region construction and initialization

		/// <summary>Initializes a new instance of the <see cref="clsStateDeviceParameter" /> class.</summary>
		/// <param name="statemachine">reference to state machine</param>
		public clsStateDeviceParameter(clsStateMachine statemachine) : base(enumState.DeviceParameter, statemachine)
		{
			// Save as favorite is always offered. Device exchange is offered only when the
			// configuration supports it.
			this.AddAction(new clsAction(statemachine, "btSaveAsFavorite", "Save as favorite", null, () => statemachine.Model.MyScanSave()));
			if (this.StateMachine.Configuration.ExchangeDeviceSupported)
			{
				this.AddAction(new clsAction(statemachine, "btExchangeDevice", "Device exchange", null, () => statemachine.SetState(enumState.PrepareDeviceExchange)));
			}
		}
		#endregion

		#region public properties

		/// <summary>
		/// Gets the type of the user interface for device parameter state
		/// </summary>
		public override Type UIType
		{
			get
			{
				return typeof(ctrlStateWpfDeviceParameter);
			}
		}
		#endregion

		#region publicpverridden methods

		/// <summary>This overridable function is called, when the initialization of the state is called</summary>
		/// <returns>true, if success</returns>
		public override enumInitializeSuccess InitializeState()
		{
			enumInitializeSuccess returnValue = enumInitializeSuccess.Success;
			bool success = this.Model.DeviceDtmLoad();
			// The template reset runs whether or not the driver load succeeded.
			this.Model.MyScanResetTemplate();
			if (success)
			{
				// True puts Upload and Download at the top of the function list.
				this.SetProjectNodeFunctionList(this.Model.SelectedDeviceNode, true);
			}
			else
			{
				returnValue = enumInitializeSuccess.Failed;
			}

			return returnValue;
		}

		/// <summary>This overridable function is called, when the language must be set</summary>
		public override void SetLanguage()
		{
			base.SetLanguage();
			// SetLanguage also runs from the base constructor, when no device may be selected yet.
			// Rebuilding here gives the new language's captions.
			if (this.Model.SelectedDeviceNode != null)
			{
				this.SetProjectNodeFunctionList(this.Model.SelectedDeviceNode, true);
			}
		}

		/// <summary>Handles this UI state</summary>
		public override void HandleState()
		{
			// Handling this state always returns the wizard to Start.
			enumState nextState = enumState.Start;
			this.StateMachine.SetState(nextState);
		}
		#endregion
	}
}
