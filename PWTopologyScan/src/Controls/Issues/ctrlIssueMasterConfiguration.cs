/*
 * Builds its four controls in code at fixed pixel bounds and preselects a radio button from the
 * issue's current MasterConfiguration. On Done it writes the choice back, sets the issue state to
 * Changed and raises the base class's closed notification.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWBaseAddin.TopologyScan.Interfaces;

namespace PWTopologyScan.Controls.Issues
{
    /// <summary>
    /// Asks whether the configured or the plugged device counts for a node whose configured and
    /// found devices differ (clsIssueMasterConfiguration). Done writes the choice to the node.
    /// </summary>
    public class ctrlIssueMasterConfiguration : ctrlIssueBase
    {
        private Label lblExplain;
        private RadioButton rdPlugged;
        private RadioButton rdConfigured;
        private Button btApply;

        /// <summary>
        /// Private and sets nothing up, so outside code can only create the panel with an issue and
        /// an add-in.
        /// </summary>
        private ctrlIssueMasterConfiguration()
        {
        }

        /// <summary>
        /// Passes false to the base so no title header is added; the explanation label stands at
        /// the top instead.
        /// </summary>
        public ctrlIssueMasterConfiguration(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin, false)
        {
            lblExplain = new Label();
            rdPlugged = new RadioButton();
            rdConfigured = new RadioButton();
            btApply = new Button();

            lblExplain.Name = "lblExplain";
            lblExplain.Text = "The configured devices differ from the devices found on the bus. Which configuration is valid?";
            lblExplain.SetBounds(6, 6, 333, 48);
            rdPlugged.Name = "rdPlugged";
            rdPlugged.Text = "Use the &plugged devices";
            rdPlugged.SetBounds(12, 60, 320, 22);
            rdConfigured.Name = "rdConfigured";
            rdConfigured.Text = "Keep the &configured devices";
            rdConfigured.SetBounds(12, 84, 320, 22);
            btApply.Name = "btApply";
            btApply.Text = "&Done";
            btApply.SetBounds(269, 120, 73, 22);
            btApply.Click += new EventHandler(btApply_Click);
            Controls.AddRange(new Control[] { lblExplain, rdPlugged, rdConfigured, btApply });
            Name = "ctrlIssueMasterConfiguration";

            // A null issue or another issue type makes mc null, which leaves Configured unchecked
            // and Plugged checked; an issue already set to Configured checks rdConfigured only.
            clsIssueMasterConfiguration mc = issue as clsIssueMasterConfiguration;
            rdConfigured.Checked = (mc != null) && (mc.MasterConfiguration == enumMasterConfiguration.Configured);
            rdPlugged.Checked = !rdConfigured.Checked;
        }

        private void btApply_Click(object sender, EventArgs e)
        {
            clsIssueMasterConfiguration mc = Issue as clsIssueMasterConfiguration;
            // An issue of another type skips the write but still closes the panel below.
            if (mc != null)
            {
                // The choice must be set before the state, which writes it to the node.
                mc.MasterConfiguration = rdPlugged.Checked ? enumMasterConfiguration.Plugged : enumMasterConfiguration.Configured;
                mc.State = enumIssueState.Changed;
            }
            // Raises OnIssueUIClosed directly instead of going through CloseIssue.
            IssueUIClosed();
        }
    }
}
