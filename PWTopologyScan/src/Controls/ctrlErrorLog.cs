/*
 * Shows error log entries as rows of a two-column details list, type then message. Column captions
 * are translated by UpdateLanguage only after InitilizeLanguageSupport has created the language
 * helper.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan;
using PWUtil5;

namespace PWTopologyScan.Controls
{
    /// <summary>
    /// Lists the error log entries of a topology node, one row per entry.
    /// </summary>
    public class ctrlErrorLog : UserControl
    {
        private ListView lvLog;
        private ColumnHeader colClass;
        private ColumnHeader colText;
        private clsControlLanguageHelper m_Language = null;

        public ctrlErrorLog()
        {
            lvLog = new ListView();
            colClass = new ColumnHeader();
            colText = new ColumnHeader();
            colClass.Text = "Type";
            colClass.Width = 80;
            colText.Text = "Message";
            colText.Width = 400;
            lvLog.Name = "lvLog";
            lvLog.View = View.Details;
            lvLog.FullRowSelect = true;
            lvLog.Dock = DockStyle.Fill;
            lvLog.Columns.AddRange(new ColumnHeader[] { colClass, colText });
            Controls.Add(lvLog);
            Name = "ctrlErrorLog";
        }

        protected override void Dispose(bool disposing)
        {
            // The helper is disposed only on an explicit dispose, but the reference is dropped
            // either way.
            if (disposing && (m_Language != null)) m_Language.Dispose();
            m_Language = null;
            base.Dispose(disposing);
        }

        public void InitilizeLanguageSupport(clsLanguage language)
        {
            m_Language = new clsControlLanguageHelper(language, this);
        }

        public void UpdateLanguage()
        {
            // While no helper exists, the English captions set in the constructor stay.
            if (m_Language != null)
            {
                m_Language.Update();
                colClass.Text = m_Language.GetString("colClass", "Type");
                colText.Text = m_Language.GetString("colText", "Message");
            }
        }

        public void FillLogList(List<clsErrorLogEntry> list)
        {
            // Redrawing is suspended so the list repaints once, after all rows are added.
            lvLog.BeginUpdate();
            // Each call replaces the whole list, so an empty list leaves the view empty.
            lvLog.Items.Clear();
            foreach (clsErrorLogEntry entry in list)
            {
                // The cell order must follow the column order: type text first, then the message.
                lvLog.Items.Add(new ListViewItem(new string[] { entry.ErrorLogClass.ToString(), entry.ErrorText }));
            }
            lvLog.EndUpdate();
        }
    }
}
