/*
 * Opens an add-in's user interface as an asynchronous action. The add-in is either passed in
 * directly or looked up by id at construction. DoStartAction checks it and the UI kernel, then
 * starts a modal or non-modal show call depending on m_Modal, each with its own callback. Both
 * callbacks treat a non-empty string result as success and an empty one as a user cancel.
 */
using System;
using PWBaseAddin.BaseClasses;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.EventArgs;

namespace PWBaseAddin.ActionClasses
{
	/// <summary>
	/// Open Addin UI (window, UIControl or Dialog)
	/// </summary>
	public class clsActionOpenAddinUI : clsBaseAction
	{
	    /// <summary>
	    /// Null until a constructor sets it; a null value makes DoStartAction fail with "No addin
	    /// defined".
	    /// </summary>
	    private IQuaneVelAddinKernel m_UiAddin = null;
	    private QuaneVelEnumUserinterfaceType m_Typ;
	    private string m_TypInfo = "";
	    private bool m_Modal = false;

	    public clsActionOpenAddinUI(clsPWBaseAddin addin, IQuaneVelAddinKernel uiaddin, QuaneVelEnumUserinterfaceType typ, string typinfo, bool modal)
	        : base(addin)
	    {
	        m_UiAddin = uiaddin;
	        m_Typ = typ;
            m_TypInfo = typinfo;
	        m_Modal = modal;
	    }

        /// <summary>
        /// Looks the add-in up by Id in the UI kernel's add-in collection and takes the first
        /// match. If none matches, or the UI kernel or its collection is null, the add-in stays
        /// null and the action fails when started.
        /// </summary>
        public clsActionOpenAddinUI(clsPWBaseAddin addin, string addinid, QuaneVelEnumUserinterfaceType typ, string typinfo, bool modal)
            : this(addin, (IQuaneVelAddinKernel)null, typ, typinfo, modal)
        {
            // The null cast in the constructor chain selects the IQuaneVelAddinKernel overload,
            // since a bare null would be ambiguous with this string overload. A null UI kernel or
            // collection leaves the add-in null.
            var addins = Addin.UIKernel != null ? Addin.UIKernel.AddinCollection : null;
            if (addins != null)
            {
                foreach (var item in addins)
                {
                    // This is plain string equality, so the match is case-sensitive; with
                    // duplicate ids the first in collection order wins.
                    if (item.Id == addinid)
                    {
                        m_UiAddin = item;
                        break;
                    }
                }
            }
            
        }
        
        protected override bool Dispose(bool disposing)
	    {
	        m_UiAddin = null;
	        return base.Dispose(disposing);
	    }

        protected override void DoStartAction()
        {
            bool isOk = false;

            isOk = true;   // Test everything before AsynccallBack was called!!

            if (m_UiAddin == null)
            {
                SetException(new QuaneVelExceptionInternalError("No addin defined"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }
            else if (Addin.UIKernel == null)
            {
                SetException(new QuaneVelExceptionInternalError("No UI-Kernel found"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }

            if (isOk == true)
            {

                if (m_Modal == true)
                {
                    // The modal call takes one more argument than the non-modal one, passed here
                    // as null. In both branches a null async result sets isOk to false and is
                    // handled below.
                    isOk = Addin.UIKernel.BeginShowModalWindow("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_UiAddin, m_Typ, m_TypInfo, null, Action_ShowModalWindow, null) != null;
                }
                else
                {
                    isOk = Addin.UIKernel.BeginShowWindow("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_UiAddin, m_Typ, m_TypInfo, Action_ShowWindow, null) != null;
                }
                if (isOk == false)
                {
                    SetException(new QuaneVelExceptionInternalError("Window Creation failed: Begin function did not return async result"));
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
                }
            }
        }

        private void Action_ShowModalWindow(IAsyncResult result)
        {
            try
            {
                // Addin.UIKernel is read again here without a null check; any exception this
                // throws is caught below and ends in DONEERROR.
                var modres = Addin.UIKernel.EndShowModalWindow(result);
                // A non-empty result string means success. An empty one keeps any exception
                // already set and otherwise records a user cancel.
                if (modres != "")
                {
                    SetState(enumActionState.DONESUCCESS);
                }
                else
                {
                    if (Exception == null)
                    {
                        SetException(new QuaneVelExceptionUserCancel("Window Creation failed"));
                    }
                    SetState(enumActionState.DONEERROR);
                }
            }
            catch (Exception e)
            {
                SetException(e);
                SetState(enumActionState.DONEERROR);
            }
        }

        private void Action_ShowWindow(IAsyncResult result)
        {
            try
            {
                // Same result handling as the modal callback, applied to the result of
                // BeginShowWindow.
                var modres = Addin.UIKernel.EndShowWindow(result);
                if (modres != "")
                {
                    SetState(enumActionState.DONESUCCESS);
                }
                else
                {
                    if (Exception == null)
                    {
                        SetException(new QuaneVelExceptionUserCancel("Window Creation failed"));
                    }
                    SetState(enumActionState.DONEERROR);
                }
            }
            catch (Exception e)
            {
                SetException(e);
                SetState(enumActionState.DONEERROR);
            }
        }
    }
}
