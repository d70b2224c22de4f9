/*
 * Replaces a project node through the UI kernel's asynchronous exchange call and exposes the
 * resulting node as NewDevice. DoStartAction sets the scan engine's BlockUpdateOnAddNode flag and
 * begins the exchange with UIKernelAction_ExchangeProjectNode as callback. That callback ends the
 * exchange and picks DONESUCCESS or DONEERROR by whether a node came back. Each terminal state
 * passed to SetState, and an explicit Dispose, clear the flag again.
 */
using System;
using PWBaseAddin.BaseClasses;
using PWUtil5;
using PWID.Interfaces;
using PWID.Exceptions;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    public class clsActionExchangeNode : clsBaseAction
    {
        private IQuaneVelProjectNode m_ProjectNode;
        private IQuaneVelProjectNode m_NewProjectNode;
        private clsTopologyNode m_ParentNode;
        /// <summary>
        /// Its flag is set on start and cleared when the action finishes, so it must be non-null
        /// whenever a project node is given.
        /// </summary>
        private clsScanEngine m_ScanEngine;

        public clsActionExchangeNode(clsPWBaseAddin addin, 
                                     IQuaneVelProjectNode node,
                                     clsScanEngine scanengine,
                                     clsTopologyNode parentnode)
                                        : base (addin)
        {
            m_ProjectNode = node;
            m_ScanEngine = scanengine;
            m_ParentNode = parentnode;
        }

        protected override bool Dispose(bool disposing)
        {
            if (disposing) {
                // Clears the flag if the action is disposed before reaching a terminal state.
                if (m_ScanEngine != null) {
                    m_ScanEngine.BlockUpdateOnAddNode = false;
                }
            }
            m_ProjectNode = null;
            m_NewProjectNode = null;
            m_ParentNode = null;
            m_ScanEngine = null;

            return base.Dispose(disposing);
        }

        public IQuaneVelProjectNode NewDevice
        {
            get { return m_NewProjectNode; }
        }
        public clsScanEngine ScanEngine
        {
            get { return m_ScanEngine; }
        }
        public clsTopologyNode ParentNode
        {
            get { return m_ParentNode; }
        }


        protected override void DoStartAction ()
        {
            bool doexchange = false;

            doexchange = true;

            // A null node fails the action before the flag is touched or any exchange begins.
            if (m_ProjectNode == null) {
                SetException(new QuaneVelExceptionInternalError("No project node defined"));
                SetState (enumActionState.DONEERROR);
                doexchange = false;
            }

            if (doexchange) {
                IQuaneVelUIKernelAction ikernel;

                // Addin.UIKernel must implement IQuaneVelUIKernelAction, or this cast throws an
                // InvalidCastException.
                ikernel = (IQuaneVelUIKernelAction)Addin.UIKernel;

                m_ScanEngine.BlockUpdateOnAddNode = true;

                // A null IAsyncResult fails the action here, and SetState clears the flag again.
                if (ikernel.BeginExchangeProjectNode (clsGuid.GetGuid (false), m_ProjectNode,
                                                      UIKernelAction_ExchangeProjectNode, null) == null) {
                    SetException (new QuaneVelExceptionInternalError ("Error starting exchange: Begin function returned null"));
                    SetState (enumActionState.DONEERROR);
                }
            }
        }
        protected override void SetState(enumActionState state)
        {
            switch (state) {
                case enumActionState.DONESUCCESS:
                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    if (m_ScanEngine != null) {
                        m_ScanEngine.BlockUpdateOnAddNode = false;
                    }
                    break;
            }

            base.SetState (state);
        }
        private void UIKernelAction_ExchangeProjectNode(IAsyncResult result)
        {
            IQuaneVelUIKernelAction ikernel;
            bool ret = false;

            ikernel = (IQuaneVelUIKernelAction)Addin.UIKernel;

            try {
                m_NewProjectNode = ikernel.EndExchangeProjectNode (result);
                // A null node counts as failure; the user-cancel exception is recorded only if no
                // exception is set yet.
                ret = (m_NewProjectNode != null);
                if (!ret) {
                    if (Exception == null) {
                        SetException(new QuaneVelExceptionUserCancel("ExchangeProjectNode failed"));
                    }
                }
            } catch (Exception ex) {
                SetException (ex);
            }

            if (ret) {
                SetState (enumActionState.DONESUCCESS);
            } else {
                SetState (enumActionState.DONEERROR);
            }

        }
    }
}
