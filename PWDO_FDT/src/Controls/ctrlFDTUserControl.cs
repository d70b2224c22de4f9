/*
 * Hosts a driver-supplied user interface in a project window and ties the driver's close handshake
 * to the window's unload. The driver adds its control through the environment window interface,
 * and the call is marshalled to the GUI thread. There the control is docked and optionally wrapped
 * in a scrolling panel; action and status areas are added when the callback exposes a UI status.
 * Unloading asks the driver to close and keeps the window's async result in m_CloseResult until
 * the driver's CloseWindow call or the close-fail callback registered on the PWDO completes it.
 * m_LockObject guards m_CloseRequested and m_CloseResult, which these paths share.
 */
namespace PWDO_FDT.Controls {
    using System;
    using System.Windows.Forms;
    using PWDO_FDT.Classes;
    using System.Windows.Forms.Integration;
    using OEMFDTContainer.Runtime.Callbacks;
    using PWUtil5;
    using PWID.Interfaces;
    using PWID;
    using System.Drawing;
    using PWID.Attributes;
    using PWID.Enumerations;
    using PWUtil5.Resources;
    using PWDO_FDT.Classes.Helpers;
    using OEMFDTContainer.Runtime.Exceptions;
    using Fdt.Dtm.Functions;
    using Fdt;
    using PWID.EventArgs;
    using System.ComponentModel;
    using OEMFDTContainer.Runtime;

    /// <summary>
    /// Hosts a driver's user interface (WinForms, WPF via ElementHost) in a QuaneVel window and
    /// links the driver's close handshake to the window unload.
    /// </summary>
    public class ctrlFDTUserControl : ctrlPWBase, IEnvironmentWindowEx, IEnvironmentDialog, IEnvironmentWindow {
        private object m_LockObject = new object(); // Lock for close handling
        private bool m_CloseRequested; // Close had been requested
        private AsyncResult<bool> m_CloseResult; // Delayed close window result
        private Control m_UserControl; // WinForms User Control
        private IEnvironmentWindowCallback m_EnvironmentWindowCallback; // Callback handler
        /// <summary>
        /// When false, the hosted control goes into a scrolling panel sized to its preferred size
        /// instead of being placed directly in the window.
        /// </summary>
        private Boolean m_Sizeable = true;
        /// <summary>
        /// Window shown by ShowModal; nothing is shown until SetModalWnd supplies it.
        /// </summary>
        private IQuaneVelWindow m_ModalWnd;
        private ctrlActionArea m_ActionArea;
        private ctrlStatusArea m_StatusArea;
        /// <summary>
        /// The node id and the function id together key the close-fail callback registered on the
        /// PWDO.
        /// </summary>
        private string m_SystemTag = "";
        private string m_FunctionId = "";
        private clsLanguage m_Language;
        private clsPWDO m_PWDO;
        private IQuaneVelKernel m_PWBO;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Reads the node's id, PWDO, kernel and main language up front, so later calls do not go
        /// back to the node. The callback must be non-null, because AddWinFormsControl reads its
        /// UiStatus.
        /// </summary>
        internal ctrlFDTUserControl(clsProjectNode node, IEnvironmentWindowCallback callback, bool sizeable, string functionid)
            : base() {
            InitializeComponent();
            m_SystemTag = node.Id;
            m_FunctionId = functionid;
            m_PWDO = node.PWDO;
            m_PWBO = m_PWDO.PWBO;
            m_Language = m_PWDO.PWMainLanguage;
            m_EnvironmentWindowCallback = callback;
            m_Sizeable = sizeable;
        }

        /// <summary>
        /// Managed children are disposed only when disposing is true, but the references are
        /// cleared in both cases.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing) {
                if (components != null) {
                    components.Dispose();
                }
                if (m_UserControl != null) {
                    m_UserControl.Dispose();
                }
            }
            m_ModalWnd = null;
            m_UserControl = null;
            m_EnvironmentWindowCallback = null;
            m_Language = null;
            m_PWDO = null;
            m_ActionArea = null;
            m_StatusArea = null;
            m_PWBO = null;
            base.Dispose(disposing);
        }

        public void SetModalWnd(IQuaneVelWindow wnd) {
            m_ModalWnd = wnd;
        }

        #region IEnvironmentWindow Members
        void IEnvironmentWindow.RequestFocus() {
            // not used
        }

        /// <summary>
        /// An object that is not a WinForms Control becomes null through the as cast. Then only the
        /// action and status areas can be added.
        /// </summary>
        void IEnvironmentWindowEx.AddControl(object userControl) {
            ((IEnvironmentWindow)this).AddWinFormsControl(userControl as Control);
        }

        /// <summary>
        /// ActiveX hosting is not supported, and every call throws.
        /// </summary>
        object IEnvironmentWindow.AddActiveXControl(string progId) {
            throw new InvalidOperationException("SHOULD NOT BE USED");
        }

        void IEnvironmentWindow.AddWPFControl(object control) {
            // The cast throws when control is not a WPF UIElement. Otherwise the element is
            // wrapped in an ElementHost and handled like any WinForms control.
            ElementHost host = new ElementHost() { Child = (System.Windows.UIElement)control };
            ((IEnvironmentWindow)this).AddWinFormsControl(host);
        }

        /// <summary>
        /// When called off the GUI thread, the method re-enters itself through a synchronous
        /// Invoke, so the layout work below always runs on the GUI thread.
        /// </summary>
        void IEnvironmentWindow.AddWinFormsControl(Control control) {

            try {
                // The controls are created and added on the GUI thread: the DTM calls from its own thread.
                if (m_PWDO.PWPOUiKernel.GUIThreadInvoker.InvokeRequired) {
                    m_PWDO.PWPOUiKernel.GUIThreadInvoker.Invoke(new Action<Control>(((IEnvironmentWindow)this).AddWinFormsControl), control);
                    return;
                }
                PWDebug.TraceIn();
                // The standard size is the control's size plus the heights of the action and
                // status areas. Example: a 300x200 control with 30 and 20 pixel bars gives
                // 300x250.
                Size preferedsize = Size.Empty;
                m_UserControl = control;
                base.SuspendLayout();
                if (m_UserControl != null) {
                    // Add the FDT control to the UI
                    // Set dynamic form size (inaccurate due to lack of size information by DTM)
                    if (m_UserControl.PreferredSize != Size.Empty) {
                        preferedsize.Height += m_UserControl.PreferredSize.Height;
                        preferedsize.Width += m_UserControl.PreferredSize.Width;
                    } else {
                        preferedsize.Height += m_UserControl.Height;
                        preferedsize.Width += m_UserControl.Width;
                    }
                    m_UserControl.Dock = DockStyle.Fill;
                    // A non-sizeable window gets an auto-scrolling panel whose minimum scroll size
                    // is the preferred size, so a smaller window shows scrollbars instead of
                    // shrinking the control.
                    if (!m_Sizeable) {
                        Panel panel = new Panel();
                        panel.Dock = DockStyle.Fill;
                        panel.AutoScroll = true;
                        panel.AutoScrollMinSize = preferedsize;
                        panel.Controls.Add(m_UserControl);
                        base.Controls.Add(panel);
                    } else {
                        base.Controls.Add(m_UserControl);
                    }
                }
                // Both bottom-docked bars are added only when the callback has a UI status, and
                // the action area starts hidden.
                if (m_EnvironmentWindowCallback.UiStatus != null) {
                    m_ActionArea = new ctrlActionArea(m_PWDO.PWPOUiKernel.GUIThreadInvoker);
                    m_ActionArea.Dock = DockStyle.Bottom;
                    m_ActionArea.BackColor = SystemColors.Control;
                    m_ActionArea.Name = "ctrlActionArea";
                    m_ActionArea.TabIndex = 0;
                    m_ActionArea.Visible = false;
                    m_ActionArea.Initialize(m_Language, m_EnvironmentWindowCallback.StandardActions, m_EnvironmentWindowCallback.CustomActions);
                    preferedsize.Height += m_ActionArea.Height;
                    base.Controls.Add(m_ActionArea);
                    m_StatusArea = new ctrlStatusArea(m_PWBO, m_PWDO.PWPOUiKernel.GUIThreadInvoker, m_SystemTag);
                    m_StatusArea.Dock = DockStyle.Bottom;
                    m_StatusArea.Name = "ctrlStatusArea";
                    m_StatusArea.TabIndex = 0;
                    m_StatusArea.Initialize(m_Language, m_EnvironmentWindowCallback.UiStatus);
                    preferedsize.Height += m_StatusArea.Height;
                    base.Controls.Add(m_StatusArea);

                }
                // SetStandardSize receives the summed size before layout resumes.
                base.SetStandardSize(preferedsize);
                this.ResumeLayout(true);
                if (m_UserControl != null) {
                    m_UserControl.Focus();
                }
                PWDebug.TraceOut();
            }
            catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Called by the driver when it closes. If an unload is waiting in m_CloseResult, that
        /// result is completed with true and the close-fail callback is removed. Otherwise the
        /// window raises its own request-unload event and unloads unless a handler cancels.
        /// m_CloseRequested is set in either case, so a later ActionUnload completes at once
        /// instead of asking the driver again.
        /// </summary>
        void IEnvironmentWindow.CloseWindow() {
            AsyncResult<bool> tempresult;
            QuaneVelEventCancelBaseArgs cancelargs;
            clsPWDO tempPWDO;
            try {
                PWDebug.TraceIn();
                tempresult = null;
                lock (m_LockObject) {
                    // Close UserControl
                    tempresult = m_CloseResult;
                    m_CloseResult = null;
                    m_CloseRequested = true;
                }
                if (tempresult == null) {
                    cancelargs = new QuaneVelEventCancelBaseArgs();
                    base.OnRequestUnloadEvent(cancelargs);
                    if (!cancelargs.Cancel && base.Wnd != null) {
                        base.Wnd.BeginUnload(clsGuid.GetGuid(false), null, null);
                    }
                } else {
                    tempPWDO = m_PWDO;
                    tempresult.SetAsCompleted(true, false);
                    if (tempPWDO != null) {
                        tempPWDO.RemoveUICloseFailCallback(m_SystemTag, m_FunctionId);
                    }
                }
                PWDebug.TraceOut();
            }
            catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Height and width arrive in that order, which is the reverse of the usual width-height
        /// pairing.
        /// </summary>
        void IEnvironmentWindow.Resize(int height, int width) {
            base.Height = height;
            base.Width = width;
        }

        bool IEnvironmentWindow.Sizable {
            get {
                return m_Sizeable;
            }
            set {
                m_Sizeable = value;
            }
        }
        #endregion

        #region IEnvironmentDialog members
        /// <summary>
        /// Blocks on EndShow when BeginShow returned a result. Without a modal window set, nothing
        /// happens.
        /// </summary>
        void IEnvironmentDialog.ShowModal() {
            if (m_ModalWnd != null) {
                IAsyncResult iasyncresult = m_ModalWnd.BeginShow(clsGuid.GetGuid(false), null, null);
                if (iasyncresult != null) {
                    m_ModalWnd.EndShow(iasyncresult);
                }
            }
        }
        #endregion
        #region UI branding
        protected override void OnLanguage() {
            base.OnLanguage();
            try {
                PWDebug.TraceIn();
                string strtitle = "";
                // The caption comes from a label keyed by "fdt" plus the FDT interface type name
                // when the UI type maps to one, and otherwise from the label of the function item
                // named by UiTypInfo. Ampersands are then stripped from the text.
                Fdt.ApplicationId? FdtType = clsFdtHelpers.GetFdtUserinterfaceType(base.UiTyp);
                clsProjectNode node = base.Source as clsProjectNode;
                if (FdtType.HasValue) {
                    if (node != null) {
                        strtitle = node.PWDO.GetLabel("fdt" + FdtType.ToString(), false, "");
                    }
                } else if (base.UiTypInfo != null) {
                    Fdt.Dtm.Functions.FunctionItem funcitem = node.GetFunctionItem(base.UiTypInfo);
                    if (funcitem != null) {
                        strtitle = funcitem.Label;
                    }
                }
                strtitle = strtitle.Replace("&", "");
                if (m_ActionArea != null) {
                    m_ActionArea.SetLanguage(m_Language);
                }
                if (m_StatusArea != null) {
                    m_StatusArea.SetLanguage(m_Language);
                }
                base.Wnd.BeginSetCaption(clsGuid.GetGuid(false), strtitle, null, null);
                PWDebug.TraceOut();
            }
            catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        #endregion

        /// <summary>
        /// Runs when the window unloads. If the driver has already asked to close, the unload
        /// completes with true at once. Otherwise the async result is kept in m_CloseResult, a
        /// close-fail callback is registered and the driver is asked to close. The result then
        /// stays open until CloseWindow or the callback completes it.
        /// </summary>
        protected override void ActionUnload(object state) {
            try {
                PWDebug.TraceIn();
                bool flag = false;
                bool blcompleted = false;
                ActionParameter pstate = (ActionParameter)state;
                AsyncResult<bool> pasyncresult = (AsyncResult<bool>)pstate.AsyncResult;
                Exception exception = null;
                try {
                    bool closerequested = false;
                    lock (m_LockObject) {
                        closerequested = m_CloseRequested;
                        if (!closerequested) {
                            m_CloseResult = pasyncresult;
                        }
                    }
                    if (!closerequested) {
                        clsPWDO tempPWDO = m_PWDO;
                        if (tempPWDO != null) {
                            tempPWDO.AddUICloseFailCallback(m_SystemTag, m_FunctionId, NotifyUiFunctionFailedToClose_Callback);
                        }
                        try {
                            // CloseRequest(false) is the first request. The error paths below
                            // repeat it with true when the user agrees or when no message can be
                            // shown.
                            m_EnvironmentWindowCallback.CloseRequest(false);
                        }
                        catch (Exception e) {
                            // The callback is removed first, so it no longer fires for this close
                            // attempt.
                            if (tempPWDO != null) {
                                tempPWDO.RemoveUICloseFailCallback(m_SystemTag, m_FunctionId);
                            }
                            // Runtime and driver exceptions ask the user whether to close anyway.
                            // Answering No drops the kept result if it is still this request's,
                            // then completes the unload with false.
                            if ((e is RuntimeFrameException) || (e is OEMFDTContainer.Runtime.Exceptions.DTMException)) {
                                if (tempPWDO != null) {
                                    if (modMessage.ShowMessage(m_Language, tempPWDO.PWPOUiKernel, enumMessage.CloseUIFailed, QuaneVelEnumMessageTypes.YesNo | QuaneVelEnumMessageTypes.Question, e.Message) == QuaneVelEnumMessageReturn.Yes) {
                                        m_EnvironmentWindowCallback.CloseRequest(true);
                                    } else {
                                        lock (m_LockObject) {
                                            // Cleared only when it is still this request's result,
                                            // since CloseWindow or the callback may already have
                                            // taken it.
                                            if (m_CloseResult == pasyncresult) {
                                                m_CloseResult = null;
                                            }
                                        }
                                        flag = false;
                                        blcompleted = true;
                                    }
                                } else {
                                    PWDebug.ShowException(e);
                                    m_EnvironmentWindowCallback.CloseRequest(true);
                                }
                            } else {
                                PWDebug.ShowException(e);
                                m_EnvironmentWindowCallback.CloseRequest(true);
                            }
                        }
                    } else {
                        flag = true;
                        blcompleted = true;
                    }
                } catch (Exception exc) {
                    exception = exc;
                }
                // An exception that escapes the block above completes the result with that
                // exception. When blcompleted is false, the result is left for CloseWindow or the
                // callback to finish.
                if (exception != null) {
                    pasyncresult.SetAsCompleted(exception, false);
                } else if (blcompleted) {
                    pasyncresult.SetAsCompleted(flag, false);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        #region CALLBACKS FROM PROJECTNODE
        /// <summary>
        /// Called through the PWDO when the driver fails to close. An expected failure answers
        /// false; an unexpected one asks the user, or answers true when the PWDO is gone. Any kept
        /// unload result is completed with that answer and the callback is removed; the answer is
        /// also returned.
        /// </summary>
        private bool NotifyUiFunctionFailedToClose_Callback(bool unexpectederror) {
            bool closewindow = false;
            AsyncResult<bool> tempresult = null;
            clsPWDO tempPWDO = m_PWDO;
            if (unexpectederror) {
                if (tempPWDO != null) {
                    closewindow = modMessage.ShowMessage(m_Language, tempPWDO.PWPOUiKernel, enumMessage.CloseUIFailed, QuaneVelEnumMessageTypes.YesNo | QuaneVelEnumMessageTypes.Question, "Unexpected error") == QuaneVelEnumMessageReturn.Yes;
                } else {
                    closewindow = true;
                }
            }
            lock (m_LockObject) {
                tempresult = m_CloseResult;
                m_CloseResult = null;
            }
            if (tempresult != null) {
                tempresult.SetAsCompleted(closewindow, false);
                if (tempPWDO != null) {
                    tempPWDO.RemoveUICloseFailCallback(m_SystemTag, m_FunctionId);
                }
            }
            return closewindow;
        }

        #endregion

        private void InitializeComponent() {
            this.SuspendLayout();
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Name = "ctrlFDTUserControl";
            this.ResumeLayout(false);
        }
    }
}
