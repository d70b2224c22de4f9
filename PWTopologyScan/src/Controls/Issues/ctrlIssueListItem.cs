/*
 * Shows one issue as a titled frame with its reason, a state icon and a button. Clicking the
 * button raises OnShowIssue with that issue.
 */
using System;
using System.Text;
using System.Windows.Forms;

using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Interfaces;
using PWBaseAddin.TopologyScan.Classes.Issues;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueListItem : UserControl
    {

        /// <summary>
        /// The default prefix is replaced in the constructor when the addin can supply a localized
        /// one.
        /// </summary>
        private string m_TitlePrefix = "Issue: ";
        private clsIssueBase m_Issue;

        private ctrlIssueListItem()
        {

        }

        public ctrlIssueListItem(clsIssueBase issue)
        {
            InitializeComponent();
            // The localized prefix is used only if the addin implements IAddinTopologyExtension.
            if (issue.Addin is IAddinTopologyExtension) m_TitlePrefix = ((IAddinTopologyExtension)issue.Addin).GetString(enumLanguageId.IssuePrefix) + " ";
            m_Issue = issue;
            lblReason.Text = issue.Reason;
            btAction.Text = issue.Title;
            frameIssue.Text = m_TitlePrefix + " " +  issue.Title;
            // The state's integer value is the image index. The list holds NODE_ISSUE.png at 0 and
            // NODE_CHANGED.png at 1.
            picState.Image = imageList.Images[(int)issue.State];
        }

        private DelegateOnDoIssue OnShowIssueEvent;


        /// <summary>
        /// Explicit accessors store the handlers in OnShowIssueEvent, which btAction_Click invokes.
        /// </summary>
        public event DelegateOnDoIssue OnShowIssue
        {
            add { OnShowIssueEvent += value; }
            remove { OnShowIssueEvent -= value; }
        }

        private void btAction_Click(object sender, EventArgs e)
        {
            // Does nothing when no handler is attached.
            if (OnShowIssueEvent != null) OnShowIssueEvent(this, m_Issue);
        }
    }
}
