/*
 * ShowIssue asks the UI kernel for a window with a back-to-back
 * BeginGetWindowControl/EndGetWindowControl pair. It docks the window into a fill panel and
 * subscribes to the window's UnloadEvent. CloseIssue starts an unload, and the unload handler then
 * removes the window, marks the issue changed and raises the closed notification. Dispose
 * unsubscribes before unloading, so disposal raises no closed notification.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;

namespace PWTopologyScan.Controls.Issues
{
    /// <summary>
    /// Hosts the DTM window a device asked for during the scan (clsIssueShowDtmUi) inside the scan
    /// window. The issue is changed once the DTM window has unloaded.
    /// </summary>
    public class ctrlIssueShowDTMUi : ctrlIssueBase
    {
        private Panel panelUI;
        /// <summary>
        /// Set only when ShowIssue gets a window, and cleared after a successful unload or on
        /// Dispose; non-null means the window is still hosted.
        /// </summary>
        private IQuaneVelWindow m_PWCtrl = null;

        private ctrlIssueShowDTMUi()
        {
        }

        public ctrlIssueShowDTMUi(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, false)
        {
            panelUI = new Panel();
            panelUI.Name = "panelUI";
            panelUI.Dock = DockStyle.Fill;
            Controls.Add(panelUI);
            Name = "ctrlIssueShowDTMUi";
        }

        protected override void Dispose(bool disposing)
        {
            // Unsubscribing first means the unload started here never reaches PWCtrl_UnloadEvent
            // on a disposing control.
            if (disposing && (m_PWCtrl != null))
            {
                m_PWCtrl.UnloadEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                m_PWCtrl.BeginUnload(clsGuid.GetGuid(false), null, null);
            }
            m_PWCtrl = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// Gets the window from the UI kernel; without one there is nothing to show.
        /// </summary>
        public override bool ShowIssue()
        {
            clsIssueShowDtmUi ui = Issue as clsIssueShowDtmUi;
            IQuaneVelUIKernel k = Addin.UIKernel;
            if ((ui != null) && (k != null))
            {
                IAsyncResult ar = k.BeginGetWindowControl(ui.UiSource, ui.UiTyp, ui.UiTypInfo, null, null);
                // A null IAsyncResult or a null window leaves m_PWCtrl null, and ShowIssue returns
                // false.
                if (ar != null) m_PWCtrl = k.EndGetWindowControl(ar);
            }
            if (m_PWCtrl == null) return false;

            // uc is used without a null check, so the window must be a UserControl.
            UserControl uc = m_PWCtrl as UserControl;
            m_PWCtrl.UnloadEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
            uc.Dock = DockStyle.Fill;
            panelUI.Controls.Add(uc);
            return base.ShowIssue();
        }

        public override bool CloseIssue()
        {
            // Returns true when an unload was started: the close then finishes later in
            // PWCtrl_UnloadEvent, which fits the base rule that true means a deferred close.
            if (m_PWCtrl != null) return m_PWCtrl.BeginUnload(clsGuid.GetGuid(false), null, null) != null;
            return base.CloseIssue();
        }

        private void PWCtrl_UnloadEvent(object sender, QuaneVelEventActionBaseArgs e)
        {
            // A failed unload keeps the window hosted and the issue state as it was.
            if (e.Success && (m_PWCtrl != null))
            {
                m_PWCtrl.UnloadEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                panelUI.Controls.Remove(m_PWCtrl as Control);
                m_PWCtrl = null;

                // The issue state is set before the closed notification is raised.
                Issue.State = enumIssueState.Changed;
                IssueUIClosed();
            }
        }
    }
}
