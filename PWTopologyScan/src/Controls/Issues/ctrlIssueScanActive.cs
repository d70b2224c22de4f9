/*
 * Shows the live progress of a running scan. The constructor subscribes to the scan engine's
 * node-start event. Each node start resets the display and moves the ScanProgress subscription to
 * the new node. Both handlers re-post themselves to the UI thread with BeginInvoke. Dispose
 * detaches from the engine and from the current node.
 */
using System.Windows.Forms;

using PWUtil5;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueScanActive : ctrlIssueBase
    {

        private delegate void DelegateOnScanNodeStart(clsTopologyNode node);

        /// <summary>
        /// The node whose ScanProgress is currently subscribed. At most one node is subscribed at a
        /// time.
        /// </summary>
        private clsTopologyNode m_Node;

        /// <summary>
        /// The pattern for the scanning label. OnUpdateLanguage replaces it with the localized
        /// text.
        /// </summary>
        private string m_ScanStr = "Scanning %s";

        private ctrlIssueScanActive()
            : base(null, null, false)
        {
        }

        public ctrlIssueScanActive(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, false)
        {
            InitializeComponent();
            clsIssueScanActive si = issue as clsIssueScanActive;
            // Only a clsIssueScanActive issue brings a scan engine. For any other issue, the
            // labels keep their designer text.
            if (si != null) 
                si.ScanEngine.OnScanNodeStart += new DelegateOnNodeAction(ScanEngine_OnScanNodeStart);

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            clsIssueScanActive si = Issue as clsIssueScanActive;
            if (si != null) 
                si.ScanEngine.OnScanNodeStart -= new DelegateOnNodeAction(ScanEngine_OnScanNodeStart);
            if (m_Node != null) m_Node.ScanProgress -= new DelegateScanProgress(Node_ScanProgress);

            base.Dispose(disposing);
        }

        private void ScanEngine_OnScanNodeStart(object source, clsTopologyNode node)
        {
            // Scan events can come from another thread. The call is queued to the UI thread and
            // returns, so the rest runs only there.
            if (InvokeRequired)
            {
                DelegateOnNodeAction d = new DelegateOnNodeAction(ScanEngine_OnScanNodeStart);
                this.BeginInvoke(d, new object[] { source, node});
                return;
            }
            else if (!this.IsDisposed && !this.Disposing)
            {
                lblScanNode.Text = clsStringUtil.FillString(m_ScanStr, node.DeviceName);
                lblProgress.Text = "";
                progressBar.Value = 0;
            }
            // The last message is reset so that the first message of the new node shows even if it
            // matches the previous node's last one. The old node is unsubscribed before the new
            // one is subscribed.
            m_LastProgressMsg = "";
            if (m_Node != null) m_Node.ScanProgress -= new DelegateScanProgress(Node_ScanProgress);
            m_Node = node;
            m_Node.ScanProgress += new DelegateScanProgress(Node_ScanProgress);
        }

        private string m_LastProgressMsg = "";

        private void Node_ScanProgress(object source, clsTopologyNode node, int progress, string msg)
        {
            if (InvokeRequired)
            {
                DelegateScanProgress d = new DelegateScanProgress(Node_ScanProgress);
                this.BeginInvoke(d, new object[] { source, node, progress, msg });
                return;
            }

            if (!this.IsDisposed && !this.Disposing)
            {
                // Caps the value, so a progress of 130 shows as 100.
                if (progress > 100) progress = 100;
                progressBar.Value = progress;
                progressBar.Refresh();

                // Skips empty and repeated messages and appends each new one on its own line.
                // Messages "A", "A", "B" give the text "\nA\nB".
                if (msg != "" && msg != m_LastProgressMsg)
                {
                    m_LastProgressMsg = msg;
                    lblProgress.Text = lblProgress.Text + "\n" + msg;
                    lblProgress.Refresh();
                }
            }
        }

        /// <summary>
        /// Only the label shown at the next node start uses the new pattern. The current label text
        /// is not rebuilt.
        /// </summary>
        protected override void OnUpdateLanguage()
        {
            m_ScanStr = Language.GetString("Scanning", "Scanning %s");
        }
    }
}
