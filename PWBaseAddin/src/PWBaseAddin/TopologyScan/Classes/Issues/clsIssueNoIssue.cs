/*
 * Issue of type NoIssue for a node, with only base behaviour.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueNoIssue : clsIssueBase
    {

        public clsIssueNoIssue(clsTopologyNode node)
            : base(enumIssueType.NoIssue, node.Addin, node)
        {
        }

    }

}
