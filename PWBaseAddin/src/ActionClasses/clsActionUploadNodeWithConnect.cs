/*
 * Runs connect, upload and disconnect for one project node as a single asynchronous action by
 * chaining three sub-actions. DoStartAction picks the first step from the node's online state, and
 * StateMachine creates and starts the sub-action for m_State. Each sub-action's StateChanged
 * handler unsubscribes, disposes it, then either advances m_State and calls StateMachine again or
 * sets this action's final state. A node that was already connected is uploaded without connecting
 * or disconnecting, so it keeps its connection.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.EventArgs;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Complete Action: Connect Node => Upload Node => Disconnect Node
	/// </summary>
	public class clsActionUploadNodeWithConnect:clsBaseAction
	{
	    #region Private Fields

        private enumState m_State = enumState.Connect;
        private IQuaneVelProjectNode m_ProjectNode = null;
	    /// <summary>
	    /// True when the node was Connected or Online at start; it decides whether the action
	    /// disconnects after the upload.
	    /// </summary>
	    private bool m_InitialConnected = false;
	    /// <summary>
	    /// Records upload success only. The final state after a disconnect follows this flag,
	    /// whatever the disconnect's own outcome.
	    /// </summary>
	    private bool m_MainActionSuccess = false;

        #endregion
        #region Constructors

        public clsActionUploadNodeWithConnect(clsPWBaseAddin addin, IQuaneVelProjectNode prjnode)
            : base(addin)
		{
            m_ProjectNode = prjnode;
        }
        #endregion

        #region Public/Internal Methods

        protected override bool Dispose(bool disposing)
        {
            m_ProjectNode = null;
            return base.Dispose(disposing);
        }

        public IQuaneVelProjectNode ProjectNode
        {
            get
            {
                return m_ProjectNode;
            }
        }

        protected override void DoStartAction()
        {
            // Connected and Online both count as already connected; any other state starts with a
            // connect.
            if ((m_ProjectNode.OnlineState == QuaneVelEnumNodeOnlineState.Connected) ||
                (m_ProjectNode.OnlineState == QuaneVelEnumNodeOnlineState.Online))
            {
                m_State = enumState.Upload;
                m_InitialConnected = true;
            }
            else
            {
                m_State = enumState.Connect;
            }


            m_MainActionSuccess = false;
            StateMachine();
        }

        #endregion

        #region Help Functions and Events

	    private void StateMachine()
	    {
            switch (m_State)
            {
                case enumState.Connect:
                    {
                        // Each step is a separate action, subscribed before StartAction so that a
                        // state change raised during the start is still handled. The literal true
                        // is passed as it stands.
                        var act = new clsActionConnectNode(Addin, m_ProjectNode, true);
						act.StateChanged += ConnectNode_StateChanged;
						act.StartAction();
                    }
                    break;

                case enumState.Upload:
                    {
                        var act = new clsActionUploadNode(Addin, m_ProjectNode);
						act.StateChanged += UploadNode_StateChanged;
						act.StartAction();
                    }
                    break;


                case enumState.Disconnect:
                    {
                        var act = new clsActionDisconnectNode(Addin, m_ProjectNode, true);
						act.StateChanged += DisconnectNode_StateChanged;
						act.StartAction();
                    }
                    break;
			}
        }

        private void ConnectNode_StateChanged(object sender, enumActionState newstate)
        {
            var act = sender as clsActionConnectNode;
            switch (newstate)
            {
                // All three handlers act only on the final states and ignore other state changes.
                // Only the state reaches this action; the sub-action's exception is not copied.
                case enumActionState.DONESUCCESS:
					{
                        act.StateChanged -= ConnectNode_StateChanged;
						act.Dispose();
                        m_State = enumState.Upload;
                        StateMachine();
                    }
                    break;

                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    {
                        act.StateChanged -= ConnectNode_StateChanged;
						act.Dispose();
                        // A failed or cancelled connect ends the action at once with DONEERROR; no
                        // disconnect is attempted.
                        SetState(enumActionState.DONEERROR);
                    }
                    break;
			}
        }

        private void UploadNode_StateChanged(object sender, enumActionState newstate)
        {
            var act = sender as clsActionUploadNode;
            switch (newstate)
            {
                case enumActionState.DONESUCCESS:
                    {
                        act.StateChanged -= UploadNode_StateChanged;
                        act.Dispose();

                        m_MainActionSuccess = true;
                        if (m_InitialConnected == false)
                        {
                            m_State = enumState.Disconnect;
                            StateMachine();
                        }
                        else
                        {
                            SetState(enumActionState.DONESUCCESS);
                        }
                    }
                    break;

                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    {
                        act.StateChanged -= UploadNode_StateChanged;
                        act.Dispose();

                        // If this action made the connection, it still disconnects after a failed
                        // upload. For example, an Offline node connects, the upload fails and the
                        // disconnect runs; the result is DONEERROR because m_MainActionSuccess is
                        // false.
                        if (m_InitialConnected == false)
                        {
                            m_State = enumState.Disconnect;
                            StateMachine();
                        }
                        else
                        {
                            SetState(enumActionState.DONEERROR);
                        }
                    }
                    break;
			}
        }

        private void DisconnectNode_StateChanged(object sender, enumActionState newstate)
        {
            var act = sender as clsActionDisconnectNode;
            switch (newstate)
            {
                case enumActionState.DONESUCCESS:
                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    {
                        act.StateChanged -= DisconnectNode_StateChanged;
						act.Dispose();
						// The disconnect's outcome is ignored: success, cancel and error all end
						// the action with the upload's result.
						SetState((m_MainActionSuccess == true) ? enumActionState.DONESUCCESS : enumActionState.DONEERROR);
                    }
                    break;
			}
        }
		#endregion

        #region Help Types

        private enum enumState
        {
            Connect,
            Upload,
            Disconnect,
            Done
		}

        #endregion

    }
}
