/*
 * Set-address issue whose Reason is looked up on every read as localized text from the addin
 * through clsHelper.GetString.
 */
using System.Text;

namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueSetAddress : clsIssueBase
    {
        public clsIssueSetAddress(clsTopologyNode node)
            : base(enumIssueType.SetAddress, node.Addin, node)
        {
        }


        public override string Reason
        {
            get
            {
                return clsHelper.GetString(this.Addin, PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeReasonSetAddress);
            }

        }
    }

}
