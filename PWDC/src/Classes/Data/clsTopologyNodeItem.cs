/*
 * Wraps a scanned topology node for display, taking its first device-match issue and keeping only
 * the catalogue matches the model knows. Device information text comes from the first match at 100
 * percent or above and falls back to the node's extended device name; the multiline and
 * single-line variants differ only in the separator placed before the tag.
 */
#region

using System.Collections.Generic;
using System.Collections.ObjectModel;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWDC.Classes.Extensions;
using PWID.Interfaces;

#endregion

namespace PWDC.Classes.Data {
    public class clsTopologyNodeItem {
        #region constructor

        public clsTopologyNodeItem(clsModel model, clsTopologyNode node) {
            m_Node = node;
            m_MatchList = new List<clsCatalogueMatch>();

            //search for the device match issue
            if (m_Node.IssueList != null) {
                // Only the first device-match issue is taken; a null issue list, or none of that
                // type, leaves DeviceMatch null and MatchList empty.
                foreach (clsIssueBase issue in m_Node.IssueList) {
                    if (issue is clsIssueDeviceMatch) {
                        m_DeviceMatch = issue as clsIssueDeviceMatch;
                        break;
                    }
                }
            }

            //fill matches
            if ((m_DeviceMatch != null) && (m_DeviceMatch.CatalogueList.Count > 0)) {
                foreach (clsCatalogueMatch match in m_DeviceMatch.CatalogueList) {
                    // Matches whose catalogue node has no item in the model are dropped, so
                    // MatchList can be shorter than the issue's list.
                    if (model.GetCatalogueItem(match.CatalogueNode) != null) {
                        m_MatchList.Add(match);
                    }
                }
            }
        }

        #endregion

        #region private members

        private clsIssueDeviceMatch m_DeviceMatch;
        private clsTopologyNode m_Node;
        private List<clsCatalogueMatch> m_MatchList;
        #endregion

        #region private Methods

        private string GetDeviceInformation(string tagseparator) {
            string s = "";
            string tag;
            foreach (clsCatalogueMatch match in m_MatchList) {
                // Matches are checked in list order and the first with a value of at least 100
                // ends the loop, so later full matches are never used.
                if (match.MatchValue >= 100) {
                    tag = m_Node.Tag;
                    s = match.CatalogueNode.Name + " / " + match.CatalogueNode.Vendor;
                    if (string.IsNullOrEmpty(tag)) {
                        break;
                    }
                    // For a node tagged "P-101" matched to "Pump" from "VendorA", the multiline
                    // form reads "Pump / VendorA" followed by "Tag: P-101" on the next line;
                    // without a tag only the first part is returned.
                    s = s + tagseparator + "Tag: " + tag;
                    break;
                }
            }
            // No full match leaves s empty, so the node's own extended device name is shown
            // instead.
            if (string.IsNullOrEmpty(s)) {
                s = m_Node.ExtendedDeviceName;
            }

            return s;
        }

        #endregion

        #region public Properties

        public string DeviceAddress {
            get { return m_Node.DeviceAddress; }
        }

        #endregion

        #region public Properties

        public string DeviceInformationMultiline {
            get { return GetDeviceInformation("\n"); }
        }

        public string DeviceInformationSingleline {
            get { return GetDeviceInformation(" "); }
        }

        #endregion

        #region public Properties

        public clsIssueDeviceMatch DeviceMatch {
            get { return m_DeviceMatch; }
        }

        #endregion

        #region public Properties

        public ReadOnlyCollection<clsIssueBase> IssueList {
            get { return m_Node.IssueList; }
        }

        #endregion

        #region public Properties

        public List<clsCatalogueMatch> MatchList {
            get { return m_MatchList; }
        }

        public IQuaneVelProjectNode ParentProjectNode {
            get { return m_Node.Parent.ProjectNode; }
        }

        #endregion

        #region public Properties

        public clsTopologyNode TopologyNode {
            get { return m_Node; }
        }

        #endregion
    }
}
