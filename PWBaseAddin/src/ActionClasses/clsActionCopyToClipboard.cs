/*
 * Copies one project node onto the host kernel's clipboard as an asynchronous action and exposes
 * the resulting clipboard node. DoStartAction checks the node, resolves the clipboard into
 * m_Clipboard and starts BeginAddProjectNode. Clipboard_AddProjectNodeNode then ends that call,
 * resolves the returned id to a node and sets the final state. A failure found before the call
 * starts sets an exception and DONEERROR at once.
 */
using System;
using System.Linq;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Exceptions;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Copy project node to clipboard
	/// </summary>
	public class clsActionCopyToClipboard : clsBaseAction
	{
	    #region Private Fields

        private IQuaneVelProjectNode m_ProjectNode;
		/// <summary>
		/// Set only by the callback after a successful copy; it stays null on failure.
		/// </summary>
		private IQuaneVelClipboardNode m_NewClipboardNode;
		private IQuaneVelClipboard m_Clipboard;

        #endregion

		#region Constructors

        public clsActionCopyToClipboard(clsPWBaseAddin addin, IQuaneVelProjectNode projnode) : base(addin)
		{
            m_ProjectNode = projnode;
        }

		#endregion

        #region Public/Internal Methods

        protected override bool Dispose(bool disposing)
        {
            m_ProjectNode = null;
			m_NewClipboardNode = null;
			m_Clipboard = null;
            return base.Dispose(disposing);
        }

		public IQuaneVelClipboardNode NewClipboardNode
		{
			get
			{
				return m_NewClipboardNode;
			}
		}

        protected override void DoStartAction()
        {
			try
			{
				bool isOk = true;

				if (m_ProjectNode == null)
				{
                    SetException(new QuaneVelExceptionInternalError("No project node defined"));
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
				}

				if (isOk == true)
				{
					m_Clipboard = null;
					if (Addin.UIKernel != null && Addin.UIKernel.QuaneVelKernel != null)
					{
						m_Clipboard = Addin.UIKernel.QuaneVelKernel.Clipboard;
					}
					if (m_Clipboard == null)
					{
						SetException(new QuaneVelExceptionInternalError("QuaneVel clipboard not found"));
						SetState(enumActionState.DONEERROR);
						isOk = false;
					}
				}

				if (isOk == true)
				{
                    // Each request gets a new upper-case GUID in braces, 38 characters in all. A
                    // null async result counts as an error only while State is still ACTIVE. A
                    // final state that is already set, for example by a callback that finished
                    // first, is left alone.
                    if (m_Clipboard.BeginAddProjectNode("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_ProjectNode, Clipboard_AddProjectNodeNode, null) == null && State==enumActionState.ACTIVE)
					{
						SetException(new QuaneVelExceptionInternalError("No async result returned from Clipboard BeginAddProjectNode"));
                        SetState(enumActionState.DONEERROR);
                        isOk = false;
					}
				}
			}
			catch (Exception ex)
			{
				SetException(ex);
                SetState(enumActionState.DONEERROR);
			}
		}
        #endregion

        #region Help Functions and Events

        private void Clipboard_AddProjectNodeNode(IAsyncResult result)
		{
            // Works on a local copy. Once the clipboard reference is cleared, as Dispose does, the
            // callback returns without changing state.
            var myclip = m_Clipboard;
            if (myclip != null)
            {

                string nodeid = "";
                try
                {
                    nodeid = myclip.EndAddProjectNode(result);
                    // An empty id counts as a user cancel unless an exception was already
                    // recorded.
                    if (nodeid == "" && Exception == null)
                    {
                        SetException(new QuaneVelExceptionUserCancel("Add clipboard node not possible"));
                    }
                }
                catch (Exception ex)
                {
                    SetException(ex);
                }
                // If EndAddProjectNode threw, nodeid is still empty, so this ends in DONEERROR
                // with the caught exception.
                if (nodeid != "")
                {
                    m_NewClipboardNode = myclip.GetClipboardNode(nodeid);
                    if (m_NewClipboardNode == null)
                    {
                        SetException(new QuaneVelExceptionInternalError("New clipboard node not found"));
                        SetState(enumActionState.DONEERROR);
                    }
                    else
                    {
                        SetState(enumActionState.DONESUCCESS);
                    }
                }
                else
                {
                    SetState(enumActionState.DONEERROR);
                }
            }
		}
        #endregion

	}
}
