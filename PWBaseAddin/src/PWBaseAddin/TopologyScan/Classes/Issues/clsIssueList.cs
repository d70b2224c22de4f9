/*
 * Issue of type List for a node, adding nothing to the base behaviour.
 */
using System.Collections.Generic;

namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueList : clsIssueBase
    {

        public clsIssueList(clsTopologyNode node)
            : base(enumIssueType.List, node.Addin, node)
        {
        }

    }

}
