/*
 * Device-match issue for a node, carrying a reason text plus device data supplied later through
 * SetDeviceInfo: a protocol, a list of catalogue matches and a semantic id list.
 */
using System.Collections.Generic;

namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueDeviceMatch : clsIssueBase
    {
        private List<clsCatalogueMatch> m_CatalogueList;
        private PWID.Classes.QuaneVelProtocol m_Protocol;
        private clsSemanticIdList m_SemanticIdList;
        private string m_IssueReason;

        public clsIssueDeviceMatch(clsTopologyNode node, string issuereason)
            : base(enumIssueType.DeviceMatch, node.Addin, node)
        {
            m_IssueReason = issuereason;
            
        }

        /// <summary>
        /// Releases the catalogue and semantic id lists, then the base disposal drops the node and
        /// addin.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            m_CatalogueList = null;
            m_SemanticIdList = null;
            return base.Dispose(disposing);
        }


        /// <summary>
        /// Stores the references as given; until this is called, Protocol, CatalogueList and
        /// SemanticIdList return their default values.
        /// </summary>
        public void SetDeviceInfo(PWID.Classes.QuaneVelProtocol protocol, List<clsCatalogueMatch> catlist, clsSemanticIdList idlist)
        {
            m_Protocol = protocol;
            m_CatalogueList = catlist;
            m_SemanticIdList = idlist;
        }

        public clsSemanticIdList SemanticIdList
        {
            get
            {
                return m_SemanticIdList;
            }

        }

        public List<clsCatalogueMatch> CatalogueList
        {
            get
            {
                return m_CatalogueList;
            }

        }

        public PWID.Classes.QuaneVelProtocol Protocol
        {
            get
            {
                return m_Protocol;
            }
        }

        public override string Reason
        {
            get
            {
                // A null reason falls back to the base empty string, while an empty reason is
                // returned as it is.
                if (m_IssueReason != null)
                    return m_IssueReason;
                else
                    return base.Reason;
            }
        }


    }

}
