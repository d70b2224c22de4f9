/*
 * Base type for the issues a topology scan attaches to nodes: it holds the issue type, the owning
 * node, the addin and a state. Title turns the type into display text through the addin's topology
 * extension when the addin implements it, and otherwise into the enum member name. Assigning State
 * runs OnStateChange after the new value is stored, and that hook reports the issue to its node.
 * Subclasses override OnStateChange to act on the new state and override Reason to supply
 * explanatory text.
 */
using System.Collections.Generic;
using System.Text;

namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueBase : PWBaseAddin.BaseClasses.clsBaseClass
    {
        private enumIssueType m_IssueType;
        private clsTopologyNode m_Node;
        private enumIssueState m_State;
        private PWBaseAddin.BaseClasses.clsPWBaseAddin m_Addin;
        /// <summary>
        /// Same object as m_Addin seen through IAddinTopologyExtension; it is null when the addin
        /// does not implement that interface, which makes Title fall back to enum names.
        /// </summary>
        private PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension m_AddinExtension;

        public clsIssueBase(enumIssueType issuetype, PWBaseAddin.BaseClasses.clsPWBaseAddin addin, clsTopologyNode node)
        {
            m_IssueType = issuetype;
            m_Node = node;
            m_Addin = addin;
            m_AddinExtension = addin as PWBaseAddin.TopologyScan.Interfaces.IAddinTopologyExtension;
        }

        /// <summary>
        /// Drops the node and addin references, so Node and Addin return null afterwards and later
        /// state changes no longer reach a node.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            m_Node = null;
            m_Addin = null;
            return base.Dispose(disposing);
        }


        public PWBaseAddin.BaseClasses.clsPWBaseAddin Addin
        {
            get
            {
                return m_Addin;
            }
        }

        public string Title
        {
            get
            {
                string txt = "";
                if (m_AddinExtension != null)
                {
                    switch (m_IssueType)
                    {
                        case enumIssueType.ScanNotSupported:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeScanNotSupported);
                            break;
                        case enumIssueType.DTMConfiguration:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeDTMConfiguration);
                            break;
                        case enumIssueType.List:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeList);
                            break;
                        case enumIssueType.DeviceMatch:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeDeviceMatch);
                            break;
                        case enumIssueType.SetAddress:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeSetAddress);
                            break;
                        case enumIssueType.MessageBox:
                            txt = m_AddinExtension.GetString(PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeMessageBox);
                            break;
                        // Types without a case here, such as MasterConfiguration or ShowDtmUi,
                        // show their enum member name, e.g. "ShowDtmUi".
                        default:
                            txt = m_IssueType.ToString();
                            break;
                    }
                }
                else
                    txt = m_IssueType.ToString();

                return txt;
            }

        }

        public enumIssueType IssueType
        {
            get
            {
                return m_IssueType;
            }
        }

        public clsTopologyNode Node
        {
            get
            {
                return m_Node;
            }
        }

        public virtual string Reason
        {
            get
            {
                return "";
            }
        }

        public enumIssueState State
        {
            get
            {
                return m_State;
            }
            set
            {
                // The value is stored before notifying so that overrides reading State see the new
                // value; the hook runs even when the same value is assigned again.
                m_State = value;
                OnStateChange();
            }
        }

        protected virtual void OnStateChange()
        {
            if (m_Node != null)
                m_Node.OnIssueStateChange(this);
        }

    }

}
