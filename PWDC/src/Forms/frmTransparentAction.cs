/*
 * Runs a list of actions one after another inside a modal, borderless form that sits off-screen,
 * and reports overall success through the dialog result. FactoryShowDialog builds the form, copies
 * the actions and flags into it, and blocks in ShowDialog. OnLoad subscribes to every action's
 * StateChanged event and arms a one-shot timer whose tick starts the first action. Each
 * DONESUCCESS advances m_CurrentActionIndex and starts the next action until the list is used up,
 * which yields OK. A cancel, an error state, or a failed start yields Cancel. Start failures are
 * shown as a message box, while asynchronous errors are put on the shared state machine as an
 * error state.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using PWDC.Classes;

using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes;
using PWID.Enumerations;
using PWID.Exceptions;
using PWBaseAddin.TopologyScan.Classes.Actions;
using PWDC.Classes.States;
using PWBaseAddin.BaseControls;

namespace PWDC.Forms
{
    /// <summary>
    /// This form will be used to run an set of DC/PWDC/[DTM/DD] access actions invisible.
    /// The windows form:
    /// - has no control box
    /// - has no border (so, the themes display adjustment will be ignored)
    /// - is placed outside of the visible screen area
    /// </summary>
    public class frmTransparentAction : Form
    {
        /// <summary>
        /// List of actions to execute...
        /// </summary>
        private List<clsBaseAction> m_ActionList = null;

        /// <summary>
        /// Overall addin parameter for this form...
        /// </summary>
        private clsPWAddin m_Addin = null;

        /// <summary>
        /// Index of the current executed action...
        /// </summary>
        private Int32 m_CurrentActionIndex = 0;

        /// <summary>
        /// Remove the previous state, while one action returns with error
        /// </summary>
        private Boolean m_RemovePrevStateOnError = true;

        /// <summary>
        /// Primary state machine for overall use...
        /// </summary>
        private clsStateMachine m_StateMachine = null;

        /// <summary>
        /// Container that owns timStartup, so Dispose releases the timer together with the form.
        /// </summary>
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// One-shot startup timer; because its tick is handled by the modal message loop, the first
        /// action starts only after OnLoad has returned and the dialog is running.
        /// </summary>
        private Timer timStartup;

        /// <summary>
        /// Static function to fabric and display this so called invisible form. This is the only
        /// way to get instances of this form.
        /// </summary>
        /// <param name="addin"></param>
        /// <param name="statemachine"></param>
        /// <param name="actionlist"></param>
        /// <returns></returns>
        public static Boolean FactoryShowDialog(clsPWAddin addin, clsStateMachine statemachine, bool removeprevstateonerror, bool clearerrosonstart, params clsBaseAction[] actionlist)
        {
            // Stays false unless the dialog closed with DialogResult.OK; a null action array
            // returns false without showing any form.
            Boolean returnvalue = false;

            if (actionlist != null)
            {
                // ShowDialog only hides a form when it closes, so the using block is what disposes
                // it after the result has been read.
                using (frmTransparentAction form = new frmTransparentAction())
                {
                    form.m_ActionList = new List<clsBaseAction>();
                    // Copies the params array into a list owned by the form, in the caller's
                    // order, which is the execution order.
                    foreach (clsBaseAction action in actionlist)
                    {
                        form.m_ActionList.Add(action);
                    }
                    // All fields must be set before ShowDialog, because OnLoad and the timer tick
                    // read them during the modal loop.
                    form.m_Addin = addin;
                    form.m_StateMachine = statemachine;
                    form.m_RemovePrevStateOnError = removeprevstateonerror;
                    form.m_Clearerrosonstart = clearerrosonstart;
                    // Blocks until one of the success, cancel or error paths closes the form.
                    form.ShowDialog();
                    // Every failure path sets Cancel before closing, so only a completed list maps
                    // to true.
                    returnvalue = (form.DialogResult == DialogResult.OK ? true : false);
                }
            }
            return returnvalue;
        }

        /// <summary>
        /// When true, StartAction asks the state machine to remove its Error state before each
        /// action starts, not only before the first.
        /// </summary>
        private Boolean m_Clearerrosonstart = true;

        /// <summary>
        /// Private, so instances only come from FactoryShowDialog.
        /// </summary>
        private frmTransparentAction()
        {
            InitializeComponent();
        }
        
        /// <summary>
        /// Start next executing action...
        /// </summary>
        /// <remarks></remarks>
        private Boolean StartAction()
        {
            // Starts the action at m_CurrentActionIndex. A true result only means the action
            // started, and its outcome arrives later through Action_StateChanged. A false result
            // is handled here: a message box is shown and the form closes with Cancel.
            Boolean returnvalue = false;
            if (this.m_Clearerrosonstart == true)
            {
                m_StateMachine.RemoveState(enumState.Error, false, true);
            }
            // Called from the timer tick or from Action_StateChanged, both on the UI thread, so
            // the list index is not touched concurrently.
            returnvalue = m_ActionList[this.m_CurrentActionIndex].StartAction();
            if (returnvalue == false)
            {
                // A failed start with no exception closes the form silently with Cancel.
                if (m_ActionList[this.m_CurrentActionIndex].Exception != null)
                {
                    var exc = m_ActionList[this.m_CurrentActionIndex].Exception;
                    // A user cancellation is reported only when the configuration's ShowAllErrors
                    // is set. Every other exception type is always reported.
                    if ((!(exc is QuaneVelExceptionUserCancel) || m_StateMachine.Configuration.ShowAllErrors))
                    {
                        // The text depends on the exception type. A user message is shown as is,
                        // an internal error gets the prefix "Internal error: ", and anything else
                        // gets "ERROR: ". For example, an unrecognised exception with message m
                        // gives "ERROR: m".
                        String emsg = "";
                        if (exc is QuaneVelExceptionUserMessage)
                        {
                            emsg = exc.Message;
                        }
                        else if (exc is QuaneVelExceptionInternalError)
                        {
                            emsg = "Internal error: " + exc.Message;
                        }
                        else
                        {
                            emsg = "ERROR: " + exc.Message;
                        }
                        clsQuaneVelHelpers.ShowErrorMessage(m_Addin, "Action " + m_ActionList[this.m_CurrentActionIndex].ToString() + emsg);
                    }
                }
                // Close is called directly rather than through CloseWindow because StartAction
                // always runs on the UI thread.
                this.DialogResult = DialogResult.Cancel;
                this.Close();
            }
            return returnvalue;
        }

        /// <summary>
        /// Posts itself to the UI thread with BeginInvoke when called from another thread, so Close
        /// always runs on the form's own thread.
        /// </summary>
        private void CloseWindow()
        {
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(CloseWindow));
            }
            else
            {
                this.Close();
            }
        }
        
        protected override void OnHandleCreated(EventArgs e)
        {
            base.OnHandleCreated(e);
            // Pushes the helper window to the bottom of the z-order as soon as its handle exists.
            this.SendToBack();
        }

        /// <summary>
        /// Returning true makes Windows show the form without activating it, so keyboard focus
        /// stays where it was.
        /// </summary>
        protected override bool ShowWithoutActivation
        {
            get
            {
                // Instruct the value to Windows
                return true;
            }
        }

        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            // Handlers are attached before the timer is enabled, so no state change of the first
            // action can be missed.
            foreach (clsBaseAction action in m_ActionList)
            {
                action.StateChanged += new clsBaseAction.DelgateStateChangedEvent(this.Action_StateChanged);
            }
            timStartup.Enabled = true;
        }

        private void timStartup_Tick(object sender, EventArgs e)
        {
            // Disabled before StartAction runs, so the tick fires only once even if starting the
            // action takes longer than the 1 ms interval.
            timStartup.Enabled = false;
            // The return value is not needed here, because StartAction closes the form itself on
            // failure.
            StartAction();
        }

        /// <summary>
        /// Event while an action changes it's state.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="newstate"></param>
        /// <remarks></remarks>
        private void Action_StateChanged(object sender, enumActionState newstate)
        {
            // Actions may raise StateChanged on another thread. The call is re-posted to the UI
            // thread with the same arguments, so the index and the list are only used there.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action<object, enumActionState>(Action_StateChanged), new object[] { sender, newstate });
                return;
            }
            // Events from any action other than the current one are ignored.
            if (sender == m_ActionList[this.m_CurrentActionIndex])
            {
                switch (newstate)
                {
                    // With three actions, success at index 0 starts index 1, and success at index
                    // 2 makes the index 3, which is >= Count, so the form closes with OK.
                    case enumActionState.DONESUCCESS:
                        m_CurrentActionIndex++;
                        if (m_CurrentActionIndex >= m_ActionList.Count)
                        {
                            DialogResult = DialogResult.OK;
                            CloseWindow();
                        }
                        else
                        {
                            // If this start fails, StartAction itself sets Cancel and closes the
                            // form.
                            StartAction();
                        }
                        return;
                    case enumActionState.DONECANCEL:
                        DialogResult = DialogResult.Cancel;
                        CloseWindow();
                        return;
                    case enumActionState.DONEERROR:
                        // DONEERROR leaves the switch to reach the error reporting below, while
                        // any other state is only an intermediate step and is ignored.
                        break;
                    default:
                        return;
                }
                // Asynchronous errors go to the state machine as an error state rather than a
                // message box. As in StartAction, a user cancellation is reported only when
                // ShowAllErrors is set.
                if ((!(m_ActionList[this.m_CurrentActionIndex].Exception is QuaneVelExceptionUserCancel) || m_StateMachine.Configuration.ShowAllErrors))
                {
                    String errmsg = "";
                    // Receives extra text only when the exception is a
                    // QuaneVelExceptionUserMessage, and otherwise stays empty.
                    String paramhelp = "";
                    if (m_ActionList[this.m_CurrentActionIndex].Exception is QuaneVelExceptionUserMessage)
                    {
                        paramhelp = m_ActionList[this.m_CurrentActionIndex].Exception.Message;
                    }
                    // Picks a localized message by the concrete action type. The message is filled
                    // with the catalogue node name for add-device actions or the project node
                    // caption for node actions, and with an empty string when that node is null.
                    if (m_ActionList[this.m_CurrentActionIndex] is clsActionAddDevice)
                    {
                        String dtmName = "";
                        var action = (clsActionAddDevice)m_ActionList[this.m_CurrentActionIndex];
                        if (action.CatalogueNode != null)
                        {
                            dtmName = action.CatalogueNode.Name;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorAddDevice, dtmName);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionAddDeviceWithParameter)
                    {
                        String dtmName = "";
                        var action = (clsActionAddDeviceWithParameter)m_ActionList[this.m_CurrentActionIndex];
                        if (action.CatalogueNode != null)
                        {
                            dtmName = action.CatalogueNode.Name;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorAddDevice, dtmName);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionLoadProject)
                    {
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorLoadProject);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionConnectNode)
                    {
                        var action = (clsActionConnectNode)m_ActionList[this.m_CurrentActionIndex];
                        String nodename = "";
                        if (action.ProjectNode != null)
                        {
                            nodename = action.ProjectNode.Caption;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorConnectNode, nodename);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionDisconnectNode)
                    {
                        var action = (clsActionDisconnectNode)m_ActionList[this.m_CurrentActionIndex];
                        String nodename = "";
                        if (action.ProjectNode != null)
                        {
                            nodename = action.ProjectNode.Caption;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorDisconnectNode, nodename);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionDownloadNode)
                    {
                        var action = (clsActionDownloadNode)m_ActionList[this.m_CurrentActionIndex];
                        String nodename = "";
                        if (action.ProjectNode != null)
                        {
                            nodename = action.ProjectNode.Caption;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorDownloadNode, nodename);
                    }
                    else if (m_ActionList[m_CurrentActionIndex] is clsActionUploadNode)
                    {
                        var action = (clsActionUploadNode)m_ActionList[this.m_CurrentActionIndex];
                        String nodename = "";
                        if (action.ProjectNode != null)
                        {
                            nodename = action.ProjectNode.Caption;
                        }
                        errmsg = m_Addin.GetText(enumTextItem.MsgErrorUploadNode, nodename);
                    }
                    else
                    {
                        // For any other action type, the generic text is filled with the action's
                        // ToString and the exception message.
                        errmsg = m_Addin.GetText(enumTextItem.MsgActionError, m_ActionList[this.m_CurrentActionIndex].ToString(), m_ActionList[this.m_CurrentActionIndex].Exception.Message);
                    }
                    // m_RemovePrevStateOnError is passed through so the caller decides whether the
                    // previous state is removed.
                    m_StateMachine.SetStateError(m_RemovePrevStateOnError, errmsg, paramhelp);
                }
                // Cancel is set even when the error report was suppressed for a user cancellation.
                this.DialogResult = DialogResult.Cancel;                
                CloseWindow();
            }
        }

        #region Designer

        /// <summary>
        /// Free ressources...
        /// </summary>
        /// <param name="disposing"></param>
        protected override void Dispose(bool disposing)
        {
            // Disposes the components container and, with it, timStartup.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer part...
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.timStartup = new System.Windows.Forms.Timer(this.components);
            this.SuspendLayout();
            // 
            // timStartup
            // 
            this.timStartup.Interval = 1;
            this.timStartup.Tick += new System.EventHandler(this.timStartup_Tick);
            // 
            // frmTransparentAction
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.ClientSize = new System.Drawing.Size(17, 15);
            this.ControlBox = false;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Location = new System.Drawing.Point(-10000, -10000);
            this.Name = "frmTransparentAction";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.Manual;
            this.ResumeLayout(false);

        }

        #endregion // Designer
    }
}
