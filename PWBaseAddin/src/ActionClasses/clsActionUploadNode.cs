/*
 * Uploads one project node through the host project as an asynchronous action. DoStartAction
 * rejects a missing node or one whose online state is Offline or Undefined. It then resolves the
 * project into m_Project and starts BeginUploadNode with the id stored at construction.
 * Project_UploadNode ends the call and maps its boolean result to DONESUCCESS or DONEERROR.
 */
using System;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.EventArgs;
using System.Windows.Forms;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Upload given addin node
	/// </summary>
	public class clsActionUploadNode : clsBaseAction
	{
        #region Private Fields

        private IQuaneVelProjectNode m_Node;
        /// <summary>
        /// Captured from the node at construction, so the upload uses that id; it stays empty for a
        /// null node.
        /// </summary>
        private string m_NodeId = "";
        /// <summary>
        /// Left true by the two-argument constructor; passed to BeginUploadNode as it stands.
        /// </summary>
        private bool m_Verbose = true;          
        private IQuaneVelProject m_Project;

        #endregion

        #region Constructors

        public clsActionUploadNode(clsPWBaseAddin addin, IQuaneVelProjectNode node)
            : this(addin, node, true)
        {
		}

        public clsActionUploadNode(clsPWBaseAddin addin, IQuaneVelProjectNode node, bool verbose)
            : base(addin)
		{
			m_Node = node;
			if (m_Node != null)
			{
				m_NodeId = m_Node.Id;
			}
            m_Verbose = verbose;
        }


        #endregion

        #region Public/Internal Methods

        protected override bool Dispose(bool disposing)
        {
            m_Project = null;
            m_Node = null;
            return base.Dispose(disposing);
        }

		public IQuaneVelProjectNode ProjectNode
		{
			get
			{
				return m_Node;
			}
		}

        protected override void DoStartAction()
        {
            bool isOk = false;

            isOk = true;   // Test everything before AsynccallBack was called!!

            if (m_Node == null)
            {
                SetException(new QuaneVelExceptionInternalError("No project node defined"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }

            if (isOk == true)
            {
                // Only Offline and Undefined are rejected; any other online state lets the upload
                // start.
                if ((m_Node.OnlineState == QuaneVelEnumNodeOnlineState.Offline) ||
                    (m_Node.OnlineState == QuaneVelEnumNodeOnlineState.Undefined))
                {
                    SetException(new QuaneVelExceptionInternalError("Upload not possible: No Connection"));
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
                }
            }

            if (isOk == true)
            {
                if (Addin.UIKernel != null && Addin.UIKernel.QuaneVelKernel != null)
                {
                    m_Project = Addin.UIKernel.QuaneVelKernel.Project;
                }
                if (m_Project == null)
                {
                    SetException(new QuaneVelExceptionInternalError("QuaneVel Project collection not found"));
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
                }
            }

            if (isOk == true)
            {
                // The request id is a new upper-case GUID in braces, and the literal false and
                // m_Verbose are passed as they stand. A null async result keeps an earlier
                // exception or records a user cancel.
                if (m_Project.BeginUploadNode("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_NodeId, false, m_Verbose, Project_UploadNode, null) == null)
				{
					if (Exception == null)
					{
						SetException(new QuaneVelExceptionUserCancel("UploadNode returned false"));
					}
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
				}
            }
        }

        #endregion

        #region Help Functions and Events

        private void Project_UploadNode(IAsyncResult result)
        {
			// Takes and clears m_Project before ending the call, so a repeated callback, or one
			// after Dispose, finds null and does nothing.
			IQuaneVelProject project = m_Project;
            m_Project = null;
			if (project != null)
			{
				try
				{
					bool res = project.EndUploadNode(result);
					if (res == true)
					{
                        SetState(enumActionState.DONESUCCESS);
					}
					else
					{
						// A false result keeps any exception already recorded and otherwise
						// records an internal error, unlike the user cancel used at start.
						if (Exception == null)
						{
							SetException(new QuaneVelExceptionInternalError("UploadNode returned false"));
						}
                        SetState(enumActionState.DONEERROR);
					}
				}
				catch (Exception ex)
				{
					SetException(ex);
                    SetState(enumActionState.DONEERROR);
				}
			}
		}
    	#endregion
	}
}
