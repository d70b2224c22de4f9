/*
 * Placeholder issue view for a node without issues. It only shows a centered explanatory label and
 * has no behaviour of its own.
 */
using System.Windows.Forms;

using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueNoIssue : ctrlIssueBase
    {

        private ctrlIssueNoIssue()
        {
        }

        /// <summary>
        /// Passes false as the third base argument, as ctrlIssueScanActive does.
        /// </summary>
        public ctrlIssueNoIssue(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, false)
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

    }
}
