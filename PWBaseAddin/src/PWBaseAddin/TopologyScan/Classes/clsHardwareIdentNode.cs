/*
 * Bundles one scanned topology node with the catalogue matches identified for it, the full
 * candidate list, its semantic ID list and its protocol ID. All of these are set once in the
 * constructor and then exposed read-only.
 */
using System.Collections.Generic;

using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class clsHardwareIdentNode : clsPWBaseClass
    {
        clsTopologyNode m_TopologyNode = null;
        List<clsCatalogueMatch> m_IdentList;
        List<clsCatalogueMatch> m_FullList;
        clsSemanticIdList m_IdList = null;
        string m_ProtocolId = "";

        /// <summary>
        /// The identified matches are copied into a new list, so later changes to the caller's list
        /// do not reach this object. fulllist and idlist are kept by reference and stay shared with
        /// the caller.
        /// </summary>
        public clsHardwareIdentNode(clsTopologyNode node, List<clsCatalogueMatch> fulllist, List<clsCatalogueMatch> identlist, clsSemanticIdList idlist, string protocolid)
        {
            m_IdentList = new List<clsCatalogueMatch>();
            foreach (clsCatalogueMatch catmatch in identlist)
            {
                m_IdentList.Add(catmatch);
            }
            m_TopologyNode = node;
            m_FullList = fulllist;
            m_IdList = idlist;
            m_ProtocolId = protocolid;
        }

        /// <summary>
        /// Only drops the references; the referenced lists and nodes are not disposed here.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            m_IdentList = null;
            m_TopologyNode = null;
            m_FullList = null;
            m_IdList = null;

            return base.Dispose(disposing);
        }

        public clsTopologyNode TopologyNode
        {
            get
            {
                return m_TopologyNode;
            }
        }

        public List<clsCatalogueMatch> CatalogMatchList
        {
            get
            {
                return m_IdentList;
            }
        }

        public List<clsCatalogueMatch> FullList
        {
            get
            {
                return m_FullList;
            }
        }


        public clsSemanticIdList SemanticIdList
        {
            get
            {
                return m_IdList;
            }
        }


        public string ProtocolId
        {
            get
            {
                return m_ProtocolId;
            }
        }

    }
}
