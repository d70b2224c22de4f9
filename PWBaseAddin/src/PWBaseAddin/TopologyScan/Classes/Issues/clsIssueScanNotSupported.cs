/*
 * Issue of type ScanNotSupported for a node, with only base behaviour.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueScanNotSupported : clsIssueBase
    {
        public clsIssueScanNotSupported(clsTopologyNode node)
            : base(enumIssueType.ScanNotSupported, node.Addin, node)
        {
        }
    }

}
