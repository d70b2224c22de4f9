using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Classes;
using PWID.Interfaces;
using PWUtil5;

namespace PWTopologyScan.Controls
{
    /// <summary>
    /// Base of the scan window parts: holds the scan engine, the system information and the
    /// language helper of the control.
    /// </summary>
    public class ctrlScanBase : UserControl
    {
        private clsScanEngine m_ScanEngine = null;
        private IQuaneVelSystemInformation m_QuaneVel = null;
        private clsControlLanguageHelper m_Language = null;

        public ctrlScanBase()
        {
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (m_Language != null))
            {
                m_Language.Dispose();
            }
            m_Language = null;
            m_ScanEngine = null;
            m_QuaneVel = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// Connects the control to the engine; the language helper reads the control's texts as
        /// they are now, so call it after InitializeComponent.
        /// </summary>
        public void SetScanEngine(clsScanEngine engine, IQuaneVelSystemInformation quanevel, clsLanguage language)
        {
            m_ScanEngine = engine;
            m_QuaneVel = quanevel;
            if (m_Language == null) m_Language = new clsControlLanguageHelper(language, this);
            OnSetScanEngine();
        }

        protected virtual void OnSetScanEngine()
        {
        }

        public void UpdateLanguage()
        {
            if (m_Language != null) m_Language.Update();
            OnUpdateLanguage();
        }

        protected virtual void OnUpdateLanguage()
        {
        }

        public virtual void OnControlUnload()
        {
        }

        protected clsScanEngine ScanEngine
        {
            get { return m_ScanEngine; }
        }

        protected IQuaneVelSystemInformation QuaneVel
        {
            get { return m_QuaneVel; }
        }

        protected clsControlLanguageHelper Language
        {
            get { return m_Language; }
        }
    }
}
