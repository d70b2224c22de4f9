/*
 * Opens an existing project file in the host as an asynchronous action. DoStartAction checks that
 * the file exists, obtains the kernel as IQuaneVelAction and starts BeginOpenProject with the
 * chosen save and error modes. Action_OpenProject ends the call and turns its boolean result into
 * DONESUCCESS or DONEERROR. A check that fails before the call sets the exception and DONEERROR
 * synchronously.
 */
using System;
using System.Linq;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;
using System.IO;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Load existing project file
	/// </summary>
	public class clsActionLoadProject : clsBaseAction
	{
        #region Private Fields

        private string m_ProjectName = "";
        /// <summary>
        /// Stays AskForSave unless a constructor with a save mode is used; it is passed to
        /// BeginOpenProject unchanged.
        /// </summary>
        private QuaneVelEnumSaveMode m_SaveMode = QuaneVelEnumSaveMode.AskForSave;
        /// <summary>
        /// Left at the enum's default value unless the four-argument constructor sets it.
        /// </summary>
        private QuaneVelEnumErrorMode m_ErrorMode;
        private IQuaneVelAction m_PWAction = null;

        #endregion

        #region Constructors

        public clsActionLoadProject(clsPWBaseAddin addin, string projectname)
            : base(addin)
		{
            m_ProjectName = projectname;
        }

        public clsActionLoadProject(clsPWBaseAddin addin, string projectname, QuaneVelEnumSaveMode savemode)
            : this(addin, projectname)
		{
            m_SaveMode = savemode;
        }

        public clsActionLoadProject(clsPWBaseAddin addin, string projectname, QuaneVelEnumSaveMode savemode, QuaneVelEnumErrorMode errormode)
            : this(addin, projectname, savemode)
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

            isOk = true;   // Test everything before AsynccallBack was called!!

            // m_ProjectName is used as a file path. File.Exists also returns false for a null or
            // empty name, so those fail here with the user message.
            if (!File.Exists(m_ProjectName))
            {
                SetException(new QuaneVelExceptionUserMessage("Project <" + m_ProjectName + "> does not exist!"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }

			if (isOk == true)
            {
				if (Addin.UIKernel != null)
				{
					// The kernel object must also implement IQuaneVelAction. If it does not, or if
					// there is no UI kernel, the action fails.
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
                // The request id is a new upper-case GUID in braces. A null async result fails the
                // action here.
                if (m_PWAction.BeginOpenProject("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_ProjectName, m_SaveMode, m_ErrorMode, Action_OpenProject, null) == null)
				{
					SetException(new QuaneVelExceptionInternalError("Unexpected error no async result returned from BeginOpenProject"));
					SetState(enumActionState.DONEERROR);
					isOk = false;
				}
			}
        }

        #endregion


        #region Help Functions and Events

        private void Action_OpenProject(IAsyncResult result)
        {
            // Takes and clears the shared reference first, so a repeated callback, or one arriving
            // after Dispose, does nothing.
            var pwaction = m_PWAction;
            m_PWAction = null;
            if (pwaction != null)
            {
				try
				{
			        var res = pwaction.EndOpenProject(result);
			        if (res == true)
			        {
                        SetState(enumActionState.DONESUCCESS);
			        }
			        else
			        {
				        // An exception already recorded for this action is kept in preference to
				        // the generic message.
				        if (Exception == null)
				        {
					        SetException(new QuaneVelExceptionInternalError("OpenProject failed"));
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
