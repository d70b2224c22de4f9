using System.Drawing;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWBaseAddin.TopologyScan.Interfaces;

namespace PWTopologyScan.Controls.Issues
{
    /// <summary>
    /// Base of the issue panels shown in the scan window's action area. It holds the issue and the
    /// add-in, shows the issue title as a header when asked to, and reports when the panel closes.
    /// </summary>
    public class ctrlIssueBase : ctrlScanBase
    {
        private clsIssueBase m_Issue = null;
        private clsPWAddin m_Addin = null;
        private Label lblIssueTitle = null;

        private DelegateOnIssueUIClosed OnIssueUIClosedEvent;
        private DelegateOnDoIssue OnShowIssueEvent;

        protected ctrlIssueBase()
        {
        }

        public ctrlIssueBase(clsIssueBase issue, clsPWAddin addin)
            : this(issue, addin, true)
        {
        }

        /// <summary>
        /// showtitle false is for panels that show their own heading (or whose issue type has no
        /// title text).
        /// </summary>
        public ctrlIssueBase(clsIssueBase issue, clsPWAddin addin, bool showtitle)
        {
            m_Issue = issue;
            m_Addin = addin;
            if (showtitle && (issue != null))
            {
                lblIssueTitle = new Label();
                lblIssueTitle.Name = "lblIssueTitle";
                lblIssueTitle.Dock = DockStyle.Top;
                lblIssueTitle.Height = 36;
                lblIssueTitle.TextAlign = ContentAlignment.MiddleLeft;
                lblIssueTitle.Font = new Font(Font, FontStyle.Bold);
                lblIssueTitle.Text = (addin != null) ? ((IAddinTopologyExtension)addin).GetString(enumLanguageId.IssuePrefix) + " " + issue.Title : issue.Title;
                Controls.Add(lblIssueTitle);
            }
        }

        protected override void Dispose(bool disposing)
        {
            m_Issue = null;
            m_Addin = null;
            base.Dispose(disposing);
        }

        public event DelegateOnIssueUIClosed OnIssueUIClosed
        {
            add { OnIssueUIClosedEvent += value; }
            remove { OnIssueUIClosedEvent -= value; }
        }

        public event DelegateOnDoIssue OnShowIssue
        {
            add { OnShowIssueEvent += value; }
            remove { OnShowIssueEvent -= value; }
        }

        /// <summary>
        /// Called once the panel is in the action area. Returns false when there is nothing to show.
        /// </summary>
        public virtual bool ShowIssue()
        {
            // The header was added before the derived controls; at the back of the z-order it is
            // docked first, so the Fill panels take only the space below it.
            if (lblIssueTitle != null) lblIssueTitle.SendToBack();
            return true;
        }

        /// <summary>
        /// Closes the panel; returns true only when the close completes later.
        /// </summary>
        public virtual bool CloseIssue()
        {
            IssueUIClosed();
            return false;
        }

        protected void IssueUIClosed()
        {
            if (OnIssueUIClosedEvent != null) OnIssueUIClosedEvent(this);
        }

        protected void IssueOnShowIssue(clsIssueBase issue)
        {
            if (OnShowIssueEvent != null) OnShowIssueEvent(this, issue);
        }

        public clsIssueBase Issue
        {
            get { return m_Issue; }
        }

        protected clsPWAddin Addin
        {
            get { return m_Addin; }
        }
    }
}
