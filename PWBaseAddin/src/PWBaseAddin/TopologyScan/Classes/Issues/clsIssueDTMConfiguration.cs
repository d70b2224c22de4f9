/*
 * Issue of type DTMConfiguration whose Reason returns the text given at construction; the node
 * must not be null, because its Addin is read.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueDTMConfiguration : clsIssueBase
    {
        private string m_Reason = "";

        public clsIssueDTMConfiguration(clsTopologyNode node, string reason)
            : base(enumIssueType.DTMConfiguration, node.Addin, node)
        {
            m_Reason = reason;
        }

        public override string Reason
        {
            get
            {
                return m_Reason;
            }
        }

    }

}
