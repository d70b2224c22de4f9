/*
 * Asks the host to create a new project as an asynchronous action. DoStartAction obtains the
 * kernel as IQuaneVelAction and calls BeginNewProject. Action_NewProject ends the call and maps
 * its boolean result to DONESUCCESS or DONEERROR, with a false result reported as a user cancel.
 * The two methods share m_PWAction, which the callback clears.
 */
using System;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;
using System.Windows.Forms;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Create new project in QuaneVel Hostapplication.
	/// </summary>
	public class clsActionNewProject : clsBaseAction
	{
        #region Private Fields

        /// <summary>
        /// Unlike loading a project, the default here is noSave; the constructor overloads can
        /// override it and the error mode.
        /// </summary>
        private QuaneVelEnumSaveMode m_SaveMode = QuaneVelEnumSaveMode.noSave;
        private QuaneVelEnumErrorMode m_ErrorMode;
        private IQuaneVelAction m_PWAction;
        #endregion

        #region Constructors

        public clsActionNewProject(clsPWBaseAddin addin)
            : base(addin)
		{
		}

        public clsActionNewProject(clsPWBaseAddin addin, QuaneVelEnumSaveMode savemode)
            : this(addin)
		{
            m_SaveMode = savemode;
        }

        public clsActionNewProject(clsPWBaseAddin addin, QuaneVelEnumSaveMode savemode, QuaneVelEnumErrorMode errormode)
            : this(addin, savemode)
		{
            m_ErrorMode = errormode;
        }

        #endregion

        #region Public/Internal Methods

        protected override bool Dispose(bool disposing)
        {
            m_PWAction = null;
            return base.Dispose(disposing);
        }

        protected override void DoStartAction()
        {
            bool isOk = false;

            isOk = true;

			if (isOk == true)
			{
				if (Addin.UIKernel != null)
				{
					// Requires the kernel to implement IQuaneVelAction. Without it, the action
					// fails synchronously.
					m_PWAction = Addin.UIKernel.QuaneVelKernel as IQuaneVelAction;
				}
				if (m_PWAction == null)
				{
					SetException(new QuaneVelExceptionInternalError("QuaneVelAction interface not found"));
					SetState(enumActionState.DONEERROR);
					isOk = false;
				}
			}

			if (isOk == true)
			{
                // The request id is a new upper-case GUID in braces; the empty second argument is
                // passed as it stands.
                if (m_PWAction.BeginNewProject("{" + Guid.NewGuid().ToString().ToUpper() + "}", "", m_SaveMode, m_ErrorMode, Action_NewProject, null) == null)
				{
					// Action_NewProject clears m_PWAction. If it has already run, its final state
					// stands and only isOk changes here.
					if (m_PWAction != null)
					{
						if (Exception == null)
						{
							SetException(new QuaneVelExceptionUserCancel("NewProject returned false"));
						}
                        SetState(enumActionState.DONEERROR);
					}
					isOk = false;
				}
			}
        }

        #endregion

        
        #region Help Functions and Events

        private void Action_NewProject(IAsyncResult result)
        {
            // Taking and clearing the reference makes the callback's body run once; a later or
            // post-Dispose call finds null and returns.
            var pwaction = m_PWAction;
            m_PWAction = null;
            if (pwaction != null)
            {
                try
                {
                    var res = pwaction.EndNewProject(result);
                    if (res == true)
                    {
                        SetState(enumActionState.DONESUCCESS);
                    }
                    else
                    {
                        if (Exception == null)
                        {
                            // A false result keeps any exception already set; otherwise it becomes
                            // a user cancel, not an internal error.
                            SetException(new QuaneVelExceptionUserCancel("OnNewProject returned false"));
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
