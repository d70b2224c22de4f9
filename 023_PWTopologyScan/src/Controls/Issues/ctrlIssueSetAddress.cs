using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Enumerations;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueSetAddress : ctrlIssueBase
    {
        private string m_ChannelName = "";
        private PWID.Interfaces.IQuaneVelProjectNode m_ParentProjectNode = null;
        private bool m_OpenUiActive = false;
        private ctrlTopologyScan m_BaseCtrl = null;

        private ctrlIssueSetAddress()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            // The handler stays attached only while m_OpenUiActive is set; it clears the flag when
            // it detaches itself.
            if ((m_BaseCtrl != null) && (m_OpenUiActive))
            {
                m_BaseCtrl.OnUIRequest -= BaseCtrl_OnUIRequest;
            }
            m_BaseCtrl = null;
            m_ParentProjectNode = null;

            base.Dispose(disposing);
        }

        #region Eventhandler UI-Buttons

        private void btCancel_Click(object sender, EventArgs e)
        {
            IssueUIClosed();
        }

        private void btApply_Click(object sender, EventArgs e)
        {
            Issue.State = enumIssueState.finished;
            IssueUIClosed();
        }
        #endregion // Eventhandler UI-Buttons

        private void BaseCtrl_OnUIRequest(object source, PWID.Interfaces.IQuaneVelDescriptor uisource, QuaneVelEnumUserinterfaceType typ, string typinfo)
        {
            // Requests for any other descriptor are ignored; the comparison is by reference.
            if (uisource == m_ParentProjectNode)
            {
                // Detaching first makes this act at most once. The issue is marked finished before
                // the follow-up issue that shows the requested UI is started.
                m_OpenUiActive = false;
                m_BaseCtrl.OnUIRequest -= BaseCtrl_OnUIRequest;
                Issue.State = enumIssueState.finished;
                ScanEngine.StartIssue(new PWBaseAddin.TopologyScan.Classes.Issues.clsIssueShowDtmUi(Issue.Node, m_ParentProjectNode, typ, typinfo));
            }
        }
    }
}
