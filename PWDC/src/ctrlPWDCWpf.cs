/*
 * A Windows Forms user control that hosts the WPF main UI (ctrlMainUI) in an ElementHost and links
 * it to the host's UI kernel and a state machine. OnLoad reads two start-up flags from the program
 * parameters and resets them to 0 in storage. It then subscribes to the kernel's progress events,
 * creates the clsStateMachine with this control as its UI wrapper, and builds the WPF UI.
 * OnControlUnload writes the flags back, unsubscribes, and in standalone mode ends the process.
 * The IDCUiWrapper members forward to m_MainUi, so they need OnLoad to have run first. Shutdown is
 * started either by the main UI's close request or by the kernel's unload request in standalone
 * mode.
 */
using System;
using System.Runtime.InteropServices;
using System.ComponentModel;
using System.Diagnostics;
using System.Windows.Forms;
using PWBaseAddin.BaseControls;
using PWDC.Classes;
using PWDC.Controls;
using PWDC.Classes.General;
using PWDC.Classes.States;
using PWDC.Interfaces;
using PWID.Interfaces;
using PWID.Enumerations;

using PWID.EventArgs;
using PWUtil5;
using System.Windows.Threading;

namespace PWDC
{
    /// <summary>
    /// Implements IDCUiWrapper; OnLoad hands this instance to clsStateMachine so the state machine
    /// can drive dialogs, progress and state views.
    /// </summary>
    public class ctrlPWDCWpf : ctrlPWBaseAddinControl, IDCUiWrapper
    {
        #region Variable

        /// <summary>
        /// Bridges the WPF main UI into this control; it is created in OnLoad and docked to fill
        /// the control.
        /// </summary>
        private System.Windows.Forms.Integration.ElementHost m_WpfHost = null;
        private ctrlMainUI m_MainUi = null;
        /// <summary>
        /// The host's main window, looked up through the kernel; it is null when that lookup does
        /// not return a Form, and MainUi_IconizeUI checks for that.
        /// </summary>
        private Form m_PWMainForm = null;
        /// <summary>
        /// Our StateMachine..
        /// </summary>
        private clsStateMachine m_StateMachine = null;

        /// <summary>
        /// Start-up flags read from the program parameters in OnLoad and kept here, because OnLoad
        /// resets them in storage and OnControlUnload writes them back.
        /// </summary>
        private bool m_RestoreProjectLayout = false;
        private bool m_AutoConnectOnLoad = false;
        /// <summary>
        /// The process started by ShowHelp, kept so that a later ShowHelp or the unload can end it.
        /// </summary>
        private Process m_HelpProcess = null;
        private clsPWAddin m_Addin = null;

        private System.ComponentModel.IContainer components = null;

        #endregion Variable

        #region Constructor

        public ctrlPWDCWpf()
            : base()
        {
            this.InitializeComponent();
        }

        #endregion // Constructor

        #region Help

        /// <summary>
        /// Kills the help process if it is still running and then forgets it. With no stored
        /// process, it does nothing.
        /// </summary>
        private void CloseHelpWindow()
        {
            if (m_HelpProcess != null)
            {
                if (!m_HelpProcess.HasExited)
                {
                    try
                    {
                        m_HelpProcess.Kill();
                    }
                    catch (Exception e)
                    {
                        //Ignore any error. The process may have finished inside the time interval, after the
                        //check for HasExited..
                    }
                }
                // Cleared even when Kill threw, so the next ShowHelp starts fresh.
                m_HelpProcess = null;
            }
        }

        #endregion // Help

        #region Event handling

        /// <summary>
        /// Here we can create our user interface in a depending on our Uitypinfo 
        /// (view offline, view online).
        /// </summary>
        /// <param name="e"></param>
        /// <remarks></remarks>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            this.m_Addin = base.SourceObject as clsPWAddin;

            // Only a non-exclusive addin reads and resets the start-up parameters, so for an
            // exclusive addin both flags stay false.
            if (!this.m_Addin.ExclusiveAddin)
            {
                clsXml oXml = new clsXml();
                string s = "";
                oXml.XmlStream = this.m_Addin.UIKernel.ProgramParameter.Parameter;

                s = oXml.GetInformation("x:QuaneVel/x:Parameters/x:RestoreProjectLayout/restoreProjectLayout", null, "");
                // The value is compared with 0, so "1" enables the flag and "0" leaves it off.
                this.m_RestoreProjectLayout = clsToolFunctions.ToInt(s, 0) != 0;
                s = oXml.GetInformation("x:QuaneVel/x:Parameters/x:AutomaticConnectOnProjectLoad/automaticConnectOnProjectLoad", null, "");
                this.m_AutoConnectOnLoad = clsToolFunctions.ToInt(s, 0) != 0;
                // The stored reset only happens when at least one flag was on. The values read are
                // kept in the fields for OnControlUnload.
                if ((m_RestoreProjectLayout || m_AutoConnectOnLoad) == true)
                {
                    // Reset the parameter, so the next call open the module with the default position
                    string strParameter = "";

                    strParameter = strParameter + "<?xml version=\"1.0\"?>" + Environment.NewLine;
                    strParameter = strParameter + "<QuaneVel xmlns=\"x-schema:QuaneVelProgramParameterSchema.xml\">" + Environment.NewLine;
                    strParameter = strParameter + "<Parameters>" + Environment.NewLine;
                    strParameter = strParameter + "<RestoreProjectLayout restoreProjectLayout=\"0\"/>" + Environment.NewLine;
                    strParameter = strParameter + "<AutomaticConnectOnProjectLoad automaticConnectOnProjectLoad=\"0\"/>" + Environment.NewLine;
                    strParameter = strParameter + "</Parameters>" + Environment.NewLine;
                    strParameter = strParameter + "</QuaneVel>" + Environment.NewLine;

                    // BeginSetParameter and EndSetParameter are used as a synchronous pair,
                    // waiting for the write to finish; the wait is skipped when no async result
                    // comes back.
                    IAsyncResult asyncResult = this.m_Addin.UIKernel.ProgramParameter.BeginSetParameter(Guid.Empty.ToString(), strParameter, null, null);
                    if (asyncResult != null)
                    {
                        m_Addin.UIKernel.ProgramParameter.EndSetParameter(asyncResult);
                    }
                }
            }

            // In standalone mode the kernel's unload request is intercepted, so the control can
            // run its own ordered shutdown.
            if (StandaloneMode == true) // Standalone
            {
                m_Addin.UIKernel.PrepareUIKernelUnload += UIKernel_PrepareUIKernelUnload;
            }

            // The as-cast yields null instead of throwing when the window found is not a Form.
            this.m_PWMainForm = this.m_Addin.UIKernel.GetWindow("{D68A3662-A219-4166-856C-E582C163819E}") as Form;

            this.m_Addin.UIKernel.ProgressEvent += UIKernel_ProgressEvent;
            this.m_Addin.UIKernel.SetExternalProgressWindow += UIKernel_SetExternalProgressWindow;
            // The state machine must exist before InitializeDC, which receives it.
            this.m_StateMachine = new clsStateMachine(this.m_Addin, this, this.StandaloneMode);
            this.m_WpfHost = new System.Windows.Forms.Integration.ElementHost();
            this.m_WpfHost.Dock = DockStyle.Fill;

            this.Controls.Add(this.m_WpfHost);

            // The WPF control is initialized, bound to the state machine and given its close and
            // iconize handlers before it is placed in the host.
            this.m_MainUi = new ctrlMainUI();
            this.m_MainUi.InitializeComponent();
            this.m_MainUi.InitializeDC(m_StateMachine);
            this.m_MainUi.CloseUI += new EventHandler(this.MainUi_CloseUI);
            this.m_MainUi.IconizeUI += new EventHandler(this.MainUi_IconizeUI);

            this.m_WpfHost.Child = m_MainUi;
        }

        /// <summary>
        /// Stops the help process, restores the stored flags, and unsubscribes from the kernel
        /// before deferring to the base unload.
        /// </summary>
        protected override bool OnControlUnload()
        {
            bool returnvalue = true;
            clsPWAddin oAddin = (base.SourceObject as clsPWAddin);

            this.CloseHelpWindow();
            if (this.StandaloneMode == true) // Standalone
            {
                oAddin.UIKernel.PrepareUIKernelUnload -= UIKernel_PrepareUIKernelUnload;
                // In standalone mode the whole current process is killed rather than only
                // unloading the control.
                Process.GetCurrentProcess().Kill();
            }

            // Writes back the flags read at load, undoing the reset made in OnLoad. For example,
            // restore on and auto-connect off are written as "1" and "0".
            if ((this.m_RestoreProjectLayout || this.m_AutoConnectOnLoad) == true)
            {
                string strParameter = "";
                strParameter = strParameter + "<?xml version=\"1.0\"?>" + Environment.NewLine;
                strParameter = strParameter + "<QuaneVel xmlns=\"x-schema:QuaneVelProgramParameterSchema.xml\">" + Environment.NewLine;
                strParameter = strParameter + "<Parameters>" + Environment.NewLine;
                strParameter = strParameter + "<RestoreProjectLayout restoreProjectLayout=\"" + (this.m_RestoreProjectLayout ? "1" : "0") + "\"/>" + Environment.NewLine;
                strParameter = strParameter + "<AutomaticConnectOnProjectLoad automaticConnectOnProjectLoad=\"" + (this.m_AutoConnectOnLoad ? "1" : "0") + "\"/>" + Environment.NewLine;
                strParameter = strParameter + "</Parameters>" + Environment.NewLine;
                strParameter = strParameter + "</QuaneVel>" + Environment.NewLine;
                IAsyncResult asyncResult = oAddin.UIKernel.ProgramParameter.BeginSetParameter(Guid.Empty.ToString(), strParameter, null, null);
                if (asyncResult != null)
                {
                    oAddin.UIKernel.ProgramParameter.EndSetParameter(asyncResult);
                }
            }

            // Detached so the kernel no longer raises progress events into this control.
            oAddin.UIKernel.ProgressEvent -= UIKernel_ProgressEvent;
            oAddin.UIKernel.SetExternalProgressWindow -= UIKernel_SetExternalProgressWindow;

            // returnvalue is still true at this point, so the base class's result decides the
            // outcome.
            if (returnvalue == true)
            {
                returnvalue = base.OnControlUnload();
            }
            return returnvalue;
        }

        protected override void OnLanguage()
        {
            base.OnLanguage();
            if(this.m_MainUi != null)
                this.m_MainUi.SetLanguage();
        }

        /// <summary>
        /// Standalone means the host supplied an empty UiTypInfo.
        /// </summary>
        private bool StandaloneMode
        {
            get
            {
                return base.UiTypInfo == "";
            }
        }

        #endregion // Event handling

        #region IWrapper Member

        /// <summary>
        /// Ends any earlier help process and builds the help path from the kernel's system path and
        /// the current language's help file. It then opens the file with Process.Start, ignoring
        /// any error from the start. A missing file is reported in the main UI instead.
        /// </summary>
        public void ShowHelp()
        {
            this.CloseHelpWindow();
            string helpfile = System.IO.Path.Combine(m_Addin.UIKernel.SystemInformation.Path,m_Addin.MainLanguage.HelpFile);
            if (System.IO.File.Exists(helpfile) == true)
            {
                try
                {
                    this.m_HelpProcess = Process.Start(helpfile);
                }
                catch
                {
                }
            }
            else
            {
                this.m_MainUi.ShowMessage("Helpfile <" + helpfile + "> not found.", enumMsgBoxButtons.Ok);
            }
        }

        public void ShowWaitWindow(string title)
        {
            this.m_MainUi.ShowWaitWindow(title);
        }

        public void HideWaitWindow()
        {
            this.m_MainUi.HideWaitWindow();
        }

        #endregion IWrapper member

        #region IDCUiWrapper member

        /// <summary>
        /// Forwards to the main UI's view model, so it must not be used before OnLoad has created
        /// m_MainUi.
        /// </summary>
        bool IDCUiWrapper.ControlInitializationActive
        {
            get
            {
                return m_MainUi.ViewModel.ControlInitializationActive;
            }
            set
            {
                m_MainUi.ViewModel.ControlInitializationActive = value;
            }
        }

        IWin32Window IDCUiWrapper.Parent
        {
            // This control itself serves as the owner window for dialogs.
            get { return this; } // Device
        }

        void IDCUiWrapper.SetProgress(float progress)
        {
            m_MainUi.SetProgress(progress);
        }

        void IDCUiWrapper.ShowDialog(Form frm)
        {
            m_MainUi.ShowDialog(this, frm);
        }

        DialogResult IDCUiWrapper.ShowDialog(CommonDialog dlg)
        {
            return m_MainUi.ShowDialog(this, dlg);
        }

        Boolean IDCUiWrapper.ShowDeviceDtmUi(PWID.Enumerations.QuaneVelEnumUserinterfaceType uitype, String uiinfo)
        {
            return m_MainUi.ShowDeviceDtmUi(uitype,uiinfo);
        }

        void IDCUiWrapper.ShowStateUI(clsState state, bool force)
        {
            m_MainUi.ShowStateUI(state, force);
        }

        void IDCUiWrapper.ShowStateList()
        {
            m_MainUi.ShowStateList();
        }

        /// <summary>
        /// A null state is passed on unchanged, so the main UI decides what null means.
        /// </summary>
        bool IDCUiWrapper.CloseControl(enumState? state = null)
        {
            return m_MainUi.CloseControl(state);
        }

        void IDCUiWrapper.MessageBox(string text, enumMsgBoxButtons buttons, params Action[] actionlist)
        {
            this.m_MainUi.ShowMessage(text, buttons, actionlist);
        }

        #endregion IDCUiWrapper member
        
        #region Eventhandling

        #region Control

        /// <summary>
        /// Shutdown only runs when the control has a ControlParent, since Shutdown ends by calling
        /// ControlParent.BeginUnload.
        /// </summary>
        private void MainUi_CloseUI(object sender, EventArgs e)
        {
            if (this.ControlParent != null)
            {
                Shutdown();
            }
        }

        /// <summary>
        /// Minimizes the host's main window, not just this control.
        /// </summary>
        private void MainUi_IconizeUI(object sender, EventArgs e)
        {
            if (this.m_PWMainForm != null)
            {
                this.m_PWMainForm.WindowState = FormWindowState.Minimized;
            }
        }

        #endregion // Control

        #region Application

        /// <summary>
        /// Cancels the kernel's unload and schedules Shutdown through the kernel's GUI thread
        /// invoker. This replaces the kernel's unload with the control's own shutdown sequence.
        /// </summary>
        private void UIKernel_PrepareUIKernelUnload(object sender, QuaneVelEventCancelBaseArgs e)
        {
            //User or windows closes the host => close the programm is possible
            e.Cancel = true;
            this.m_StateMachine.Addin.UIKernel.GUIThreadInvoker.BeginInvoke(new Action(Shutdown));
        }

        /// <summary>
        /// Prepares the UI for closing, puts the state machine into its block state, and shuts the
        /// project model down. Only then does it ask the parent to unload.
        /// </summary>
        private void Shutdown()
        {            
            this.m_MainUi.PrepareClose();
            this.m_StateMachine.SetBlockState();
            this.m_StateMachine.Model.ProejctShutdown();

            // Each unload request gets a fresh GUID string as its identifier.
            ControlParent.BeginUnload(Guid.NewGuid().ToString(), null, null);
        }

        #endregion Application

        #region Progress

        private void UIKernel_SetExternalProgressWindow(object sender, QuaneVelEventSetExternalProgressWindowArgs e)
        {
            // Marks the event as handled and supplies a progress window. That window is bound to
            // this control, the state machine, the kernel's GUI thread invoker, and the event's
            // own id, source, title and loaded callback.
            e.Handled = true;
            e.ProgressWindow = new clsQuaneVelProgressWindow(this, this.m_StateMachine, (base.SourceObject as clsPWAddin).UIKernel.GUIThreadInvoker, e.InvokeId, e.Source, e.Title, e.WindowloadedCallback);
        }

        private void UIKernel_ProgressEvent(object sender, QuaneVelEventProgressArgs e)
        {
            // Progress may be reported on another thread, so the call is re-posted to the
            // control's thread with the same arguments before the main UI is touched.
            if (this.InvokeRequired == true)
            {
                this.BeginInvoke(new EventHandler<QuaneVelEventProgressArgs>(this.UIKernel_ProgressEvent), new object[] { sender, e });
                return;
            }
            m_MainUi.SetProgress(e.Progress);
        }

        #endregion // Progress

        #endregion // Eventhandling

        #region from UserControl and generated code

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Disposes the designer's components container, if one was created, before the base
            // class disposes the control.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Vom Komponenten-Designer generierter Code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // ctrlPWDCWpf
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "ctrlPWDCWpf";
            this.Size = new System.Drawing.Size(741, 494);
            this.ResumeLayout(false);
        }

        #endregion // Vom Komponenten-Designer generierter Code

        #endregion // from UserControl
    }
}
