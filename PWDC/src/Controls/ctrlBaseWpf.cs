/*
 * Base WPF user control that keeps a list of registered child controls and, on SetLanguage, hands
 * each one's descriptor a section name and a language so it can set its text. Derived controls
 * register content controls, text blocks or data grids with AddTranslateControl, and only controls
 * registered before a SetLanguage call receive that language.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;


using PWUtil.Language.Classes;

namespace PWDC.Controls
{
    public class ctrlBaseWpf : UserControl
    {
        private List<clsLanguageDesc> m_LanguageControlList = new List<clsLanguageDesc>();

        private string m_LanguageSectionName = "";

        public ctrlBaseWpf()
        {
            // Uses the runtime type name, so each derived control passes its own class name as the
            // section unless it assigns LanguageSectionName.
            m_LanguageSectionName = this.GetType().Name;
        }
        #region public properties
        public string LanguageSectionName
        {
            get { return (m_LanguageSectionName); }
            protected set { m_LanguageSectionName = value; }
        }
        #endregion
        protected void AddTranslateControl(ContentControl ctrl)
        {
            m_LanguageControlList.Add(new clsLanguageDescContentControl(ctrl));
        }
        protected void AddTranslateControl(TextBlock ctrl)
        {
            m_LanguageControlList.Add(new clsLanguageDescTextBlock(ctrl));
        }
        protected void AddTranslateControl(DataGrid ctrl)
        {
            m_LanguageControlList.Add(new clsLanguageDescDataGrid(ctrl));
        }

        
        public virtual void SetLanguage(Language language)
        {
            foreach (clsLanguageDesc Desc in m_LanguageControlList)
            {
                Desc.SetText(m_LanguageSectionName, language);
            }
        }
    }
}
