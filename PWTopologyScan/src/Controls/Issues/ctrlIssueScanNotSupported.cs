using System;
using System.Windows.Forms;
using Fdt;
using PWBaseAddin;
using PWBaseAddin.TopologyScan.Classes.Issues;

namespace PWTopologyScan.Controls.Issues {
	public partial class ctrlIssueScanNotSupported : ctrlIssueBase {
		//===========================================================================
		/// <summary>
		/// Hide default constructor.
		/// </summary>
		private ctrlIssueScanNotSupported() {
		}

		//===========================================================================
		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="issue">The issue shown by this control.</param>
		/// <param name="addin">Instance of a working clsPWAddin.</param>
		public ctrlIssueScanNotSupported(clsIssueBase issue, clsPWAddin addin)
			: base(issue, addin) {
			InitializeComponent();
		}

		//=============================================
        /// <summary>
		/// Cleanup on Dispose.
		/// </summary>
		protected override void Dispose(bool disposing) {
			// InitializeComponent never assigns components, so it stays null here and the check
			// skips disposal.
			if (disposing && (components != null)) {
				components.Dispose();
			}
			// Called in both paths so the base control also releases its resources.
			base.Dispose(disposing);
		}

		//=============================================
		private void btApply_Click(object sender, EventArgs e) {
            // Mark the issue resolved before closing, so it already reads as resolved when the
            // panel reports it is closed.
            Issue.State = enumIssueState.Changed;
            IssueUIClosed();
		}
	}
}
