/*
 * Lists every issue of the node as a stacked item control inside a scrolling panel. When an item's
 * button is clicked, its issue is passed on through IssueOnShowIssue.
 */
using System.Drawing;
using System.Windows.Forms;

using PWBaseAddin.TopologyScan.Interfaces;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueList : ctrlIssueBase
    {
        private ctrlIssueList()
        {
        }

        public ctrlIssueList(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, true)
        {
            InitializeComponent();

            clsIssueList lissue = issue as clsIssueList;

            // pos is the running top edge. With three items of height 88, the tops are 0, 88 and
            // 176, and the scroll height becomes 264.
            int pos = 0;

            ctrlIssueListItem uc = null;
            foreach (clsIssueBase i in lissue.Node.IssueList)
            {
                uc = new ctrlIssueListItem(i);
                uc.OnShowIssue += new DelegateOnDoIssue(IssueListItem_OnShowIssue);
                uc.Left = 0; uc.Top = pos;  uc.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
                uc.Visible = true;
                pos += uc.Height;
                panelUI.Controls.Add(uc);
            }
            // Setting the minimum scroll size to the total height makes the panel scroll when the
            // items do not fit.
            panelUI.AutoScrollMinSize = new Size(0, pos);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Passes the chosen issue to the base class so that it can show that issue.
        /// </summary>
        private void IssueListItem_OnShowIssue(object source, clsIssueBase issue)
        {
            IssueOnShowIssue(issue);
        }

    }
}
