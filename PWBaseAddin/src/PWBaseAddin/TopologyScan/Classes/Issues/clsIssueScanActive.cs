/*
 * Issue for the scan engine as a whole: it has no node, so its state changes notify nothing, and
 * it adds only ScanEngine.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueScanActive : clsIssueBase
    {
        clsScanEngine m_ScanEngine;

        public clsIssueScanActive(clsScanEngine scanengine)
            : base(enumIssueType.ScanActive, scanengine.Addin, null)
        {
            m_ScanEngine = scanengine;
        }

        public clsScanEngine ScanEngine
        {
            get
            {
                return m_ScanEngine;
            }

        }



    }

}
