/*
 * Localizes WPF controls from a language file. Each wrapper stores the control's current text as
 * the fallback when it is constructed. SetText later asks Language.GetString for the entry in the
 * given section keyed by the control's Name, falling back to that stored text. A wrapper built
 * after a translation has been applied keeps the translated text as its fallback.
 */
using System.Windows.Controls;
using PWUtil.Language.Classes;

namespace PWDC.Controls
{
    /// <summary>
    /// A WPF control whose text is taken from the language file: key is the control's name,
    /// the text at registration is the default.
    /// </summary>
    public abstract class clsLanguageDesc
    {
        public abstract void SetText(string section, PWUtil.Language.Classes.Language language);
    }

    public class clsLanguageDescContentControl : clsLanguageDesc
    {
        private ContentControl m_Ctrl;
        private string m_Default;

        public clsLanguageDescContentControl(ContentControl ctrl)
        {
            m_Ctrl = ctrl;
            // Content that is not a string, such as a nested element, gives an empty default, and
            // SetText then replaces that content with a string.
            m_Default = ctrl.Content as string ?? "";
        }

        public override void SetText(string section, PWUtil.Language.Classes.Language language)
        {
            m_Ctrl.Content = language.GetString(section, m_Ctrl.Name, m_Default);
        }
    }

    public class clsLanguageDescTextBlock : clsLanguageDesc
    {
        private TextBlock m_Ctrl;
        private string m_Default;

        public clsLanguageDescTextBlock(TextBlock ctrl)
        {
            m_Ctrl = ctrl;
            m_Default = ctrl.Text ?? "";
        }

        public override void SetText(string section, PWUtil.Language.Classes.Language language)
        {
            m_Ctrl.Text = language.GetString(section, m_Ctrl.Name, m_Default);
        }
    }

    /// <summary>
    /// Column headers of a grid: key is the grid's name and the column index.
    /// </summary>
    public class clsLanguageDescDataGrid : clsLanguageDesc
    {
        private DataGrid m_Ctrl;
        private string[] m_Default;

        public clsLanguageDescDataGrid(DataGrid ctrl)
        {
            m_Ctrl = ctrl;
            m_Default = new string[ctrl.Columns.Count];
            for (int i = 0; i < m_Default.Length; i++)
            {
                m_Default[i] = ctrl.Columns[i].Header as string ?? "";
            }
        }

        public override void SetText(string section, PWUtil.Language.Classes.Language language)
        {
            // Both bounds are checked, so columns added after construction are left alone and
            // columns removed since then are skipped. For example, a grid named dgMain gets the
            // keys dgMain_Column0 and dgMain_Column1.
            for (int i = 0; i < m_Default.Length && i < m_Ctrl.Columns.Count; i++)
            {
                m_Ctrl.Columns[i].Header = language.GetString(section, m_Ctrl.Name + "_Column" + i, m_Default[i]);
            }
        }
    }
}
