/*
 * Lets the user set a device address by hand when the issue cannot set it automatically. The
 * constructor shows issue.Reason and walks up from the node to find the parent project node,
 * enabling the button only if one exists. Clicking the button subscribes once to the scan window's
 * OnUIRequest and asks the addin to open that node's device menu. When a UI request later arrives
 * from that same node, the handler unsubscribes, marks the issue Changed and starts a
 * clsIssueShowDtmUi issue to show the requested window. Dispose drops the subscription if no such
 * request came.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Enumerations;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueSetAddress : ctrlIssueBase
    {
        /// <summary>
        /// Caption of a channel passed on the way up. The loop overwrites it at each channel, so it
        /// ends with the channel closest to the parent that was found.
        /// </summary>
        private string m_ChannelName = "";
        private PWID.Interfaces.IQuaneVelProjectNode m_ParentProjectNode = null;
        /// <summary>
        /// True while subscribed to m_BaseCtrl.OnUIRequest. It keeps repeated clicks from
        /// subscribing twice and tells Dispose whether to unsubscribe.
        /// </summary>
        private bool m_OpenUiActive = false;
        private ctrlTopologyScan m_BaseCtrl = null;

        private ctrlIssueSetAddress()
        {
        }

        /// <summary>
        /// basectrl is the scan window; its UI requests are watched while the parent's menu is open.
        /// </summary>
        public ctrlIssueSetAddress(ctrlTopologyScan basectrl, clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, true)
        {
            InitializeComponent();
            m_BaseCtrl = basectrl;
            lblExplain.Text = issue.Reason;

            // The address is set by the nearest device above the node's channel (the parent DTM).
            for (clsTopologyNode cnode = issue.Node.Parent; cnode != null; cnode = cnode.Parent)
            {
                // Nodes without a project node are skipped, so neither the channel name nor the
                // parent can come from them.
                if (cnode.ProjectNode == null) continue;
                if (cnode.NodeType == enumTopologyNodeType.ProjectChannel)
                {
                    m_ChannelName = cnode.ProjectNode.Caption;
                    continue;
                }
                m_ParentProjectNode = cnode.ProjectNode;
                break;
            }
            // If no ancestor qualifies, the button stays disabled, so btSetDeviceAddress_Click
            // never runs with a null parent node.
            btSetDeviceAddress.Enabled = (m_ParentProjectNode != null);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            if ((m_BaseCtrl != null) && (m_OpenUiActive))
            {
                m_BaseCtrl.OnUIRequest -= BaseCtrl_OnUIRequest;
            }
            m_BaseCtrl = null;
            m_ParentProjectNode = null;

            base.Dispose(disposing);
        }

        #region Eventhandler UI-Buttons

        /// <summary>
        /// Opens the parent DTM's menu; the window it asks for comes back through OnUIRequest and is
        /// shown in the scan window.
        /// </summary>
        private void btSetDeviceAddress_Click(object sender, EventArgs e)
        {
            if (!m_OpenUiActive)
            {
                m_OpenUiActive = true;
                m_BaseCtrl.OnUIRequest += BaseCtrl_OnUIRequest;
            }
            Addin.UIKernel.BeginShowDeviceMenu(PWUtil5.clsGuid.GetGuid(false), m_ParentProjectNode, null, null);
        }

        private void btCancel_Click(object sender, EventArgs e)
        {
            IssueUIClosed();
        }

        private void btApply_Click(object sender, EventArgs e)
        {
            Issue.State = enumIssueState.Changed;
            IssueUIClosed();
        }
        #endregion // Eventhandler UI-Buttons

        private void BaseCtrl_OnUIRequest(object source, PWID.Interfaces.IQuaneVelDescriptor uisource, QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            // Requests from other sources are ignored and the subscription stays in place.
            if (uisource == m_ParentProjectNode)
            {
                // Clearing the flag together with the unsubscribe lets the next click subscribe
                // again and stops Dispose from removing the handler a second time.
                m_OpenUiActive = false;
                m_BaseCtrl.OnUIRequest -= BaseCtrl_OnUIRequest;
                Issue.State = enumIssueState.Changed;
                ScanEngine.StartIssue(new PWBaseAddin.TopologyScan.Classes.Issues.clsIssueShowDtmUi(Issue.Node, m_ParentProjectNode, typ, typinfo));
            }
        }
    }
}
