/*
 * Opens a project node's user interface as an asynchronous action. DoStartAction rejects a missing
 * node, a missing UI kernel and any modal request. Otherwise it starts the non-modal route through
 * UIKernel.Action.BeginDoProjectNodeAction with Action_ShowWindow as the callback. The callback
 * ends the call with EndShowWindow and treats a non-empty string result as success and an empty
 * one as an internal error.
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
    /// Open Node UI (as window, UIControl or Dialog)
    /// </summary>
    public class clsActionOpenProjectNodeUI : clsBaseAction
    {
        private IQuaneVelProjectNode m_Node = null;
        private QuaneVelEnumUserinterfaceType m_Typ;
        private string m_TypInfo = "";
        /// <summary>
        /// Only false is accepted; true makes DoStartAction fail before anything is started.
        /// </summary>
        private bool m_Modal = false;


        public clsActionOpenProjectNodeUI(clsPWBaseAddin addin, IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType typ, string typinfo, bool modal)
            : base(addin)
        {
            m_Node = node;
            m_Typ = typ;
            m_TypInfo = typinfo;
            m_Modal = modal;
        }


        protected override bool Dispose(bool disposing)
        {
            m_Node = null;
            return base.Dispose(disposing);
        }

        protected override void DoStartAction()
        {
            bool isOk = true;

            if (m_Node == null)
            {
                SetException(new QuaneVelExceptionInternalError("No project node defined"));
                SetState(enumActionState.DONEERROR);
                isOk = false;
            }

            if (isOk == true)
            {
                var errmsg = "No UI-Kernel found";

                if (Addin.UIKernel != null)
                {
                    // Modal node windows are refused with their own message, which is placed in
                    // errmsg and raised by the shared check below.
                    if (m_Modal == true)
                    {
                        isOk = false;
                        errmsg = "Modal windows currently not supported for Node Windows!";
                    }
                    else
                    {
                        // The request id is a new upper-case GUID in braces. The literal true is
                        // passed as it stands, and a null async result sets isOk to false.
                        isOk = Addin.UIKernel.Action.BeginDoProjectNodeAction("{" + Guid.NewGuid().ToString().ToUpper() + "}", m_Node, m_Typ, m_TypInfo, true, Action_ShowWindow, null) != null;
                    }
                    // Reached on the modal refusal and on a null async result; both end in
                    // DONEERROR with the message held in errmsg.
                    if (isOk == false)
                    {
                        SetException(new QuaneVelExceptionInternalError(errmsg));
                        SetState(enumActionState.DONEERROR);
                        isOk = false;
                    }
                }
                else
                {
                    SetException(new QuaneVelExceptionInternalError("No UI-Kernel found"));
                    SetState(enumActionState.DONEERROR);
                    isOk = false;
                }

            }
        }

        private void Action_ShowModalWindow(IAsyncResult result)
        {
            try
            {
                var modres = Addin.UIKernel.EndShowModalWindow(result);
                if (modres != "")
                {
                    SetState(enumActionState.DONESUCCESS);
                }
                else
                {
                    if (Exception == null)
                    {
                        SetException(new QuaneVelExceptionInternalError("Window Creation failed"));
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
                // Ends the call started by BeginDoProjectNodeAction. Any exception here, including
                // one from a null UIKernel, is caught below and ends in DONEERROR.
                var modres = Addin.UIKernel.EndShowWindow(result);
                if (modres != "")
                {
                    SetState(enumActionState.DONESUCCESS);
                }
                else
                {
                    // An empty result keeps any exception already recorded and otherwise records
                    // an internal error, where clsActionOpenAddinUI records a user cancel.
                    if (Exception == null)
                    {
                        SetException(new QuaneVelExceptionInternalError("Window Creation failed"));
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
