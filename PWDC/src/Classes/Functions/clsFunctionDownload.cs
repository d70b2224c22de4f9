/*
 * Downloads the stored parameters of the device node currently selected in the model. It builds
 * one download action and runs it through the model's StartAction, which shows the wait window and
 * reports a failed action to the state machine. The function resets itself after each run.
 */
#region using...
using System.Collections.Generic;

using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;

using PWDC.Classes.States;

using PWDC.Properties;
#endregion


namespace PWDC.Classes.Functions
{
    /// <summary>
    /// One shot function: stores the device's parameters to the device (download of the selected device node).
    /// </summary>
    class clsFunctionDownload : clsFunction
    {
        public clsFunctionDownload(clsState state, clsStateMachine statemachine)
            : base(state, statemachine, enumFunctionType.Download, "Download", Resources.Download)
        {
            this.AutoResetFunction = true;
        }


        protected override bool DoFunction()
        {
            List<clsBaseAction> actions = new List<clsBaseAction>();

            actions.Add(new clsActionDownloadNode(this.StateMachine.Addin, this.StateMachine.Model.SelectedDeviceNode, false));

            StateMachine.Model.StartAction(this.Caption, actions);

            // Returns true once StartAction has been called, whatever the action's outcome,
            // because StartAction itself reports any failure through SetStateError.
            return true;
        }


        public override string Caption
        {
            get
            {
                return this.Addin.GetText(enumTextItem.Download);
            }
        }
    }
}
