#region using...
using System.Collections.Generic;

using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;

using PWDC.Classes.States;
using PWDC.Classes.General;

using PWDC.Properties;
#endregion


namespace PWDC.Classes.Functions
{
    /// <summary>
    /// Upload
    /// </summary>
    class clsFunctionUpload : clsFunction
    {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="state">Calling state</param>
        /// <param name="statemachine">The addin statemachine</param>
        public clsFunctionUpload(clsState state, clsStateMachine statemachine)
            : base(state, statemachine, enumFunctionType.Upload, "Upload", Resources.Upload)
        {
            // one shot function
            this.AutoResetFunction = true;
        }


        /// <summary>
        /// Do the function
        /// </summary>
        /// <returns>true = continue with function, false = continue with previous function</returns>
        protected override bool DoFunction()
        {
            List<clsBaseAction> actions = new List<clsBaseAction>();

            // Uploads the currently selected device node as a single action.
            actions.Add(new clsActionUploadNode(this.StateMachine.Addin, this.StateMachine.Model.SelectedDeviceNode, false));

            // Start is asynchronous from the function's view; true only says that starting
            // succeeded. Because AutoResetFunction is set, the previous function is selected again
            // anyway.
            StateMachine.Model.StartAction(this.Caption, actions);

            return true;
        }


        /// <summary>
        /// The caption to show on button
        /// </summary>
        public override string Caption
        {
            get
            {
                // The localised text is used in place of the fixed "Upload" given to the base, so
                // the caption follows language changes.
                return this.Addin.GetText(enumTextItem.Upload);
            }
        }

    }
}
