using System.Text;

namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    /// <summary>
    /// Holds a message box raised during the scan and, once answered, passes the answer to the node
    /// and optionally to nodes of the same device type.
    /// </summary>
    public class clsIssueMessageBox : clsIssueBase
    {
        private clsMsgBoxData m_MsgBoxData;
        /// <summary>
        /// When true, an answer is also copied to matching message box issues on other nodes of the
        /// same device type.
        /// </summary>
        private bool m_ApplySameDeviceType = false;

        public clsIssueMessageBox(clsTopologyNode node, clsMsgBoxData msgboxdata)
            : base(enumIssueType.MessageBox, node.Addin, node)
        {
            m_MsgBoxData = msgboxdata;
        }


        public clsMsgBoxData MsgBoxData
        {
            get
            {
                return m_MsgBoxData;
            }

        }


        public bool ApplySameDeviceType
        {
            get
            {
                return m_ApplySameDeviceType;
            }
            set
            {
                m_ApplySameDeviceType = value;
            }
        }

        /// <summary>
        /// Fixed localized text; does not depend on the message box content.
        /// </summary>
        public override string Reason
        {
            get
            {
                return clsHelper.GetString(this.Addin, PWBaseAddin.TopologyScan.Interfaces.enumLanguageId.IssueTypeReasonMessageBox);
            }

        }


        /// <summary>
        /// Order matters: the base notifies the node first, then the answer is stored and this
        /// issue removed from its own node.
        /// </summary>
        protected override void OnStateChange()
        {
            base.OnStateChange();
            if (State == enumIssueState.Changed)
            {
                if (Node != null)
                {
                    // Auf dem Node zwischenspeichern
                    Node.AddMessage(m_MsgBoxData);
                    //--- OnStateChange wird aufgerufen, wenn der User in der OnScanEnded einen MessageBox Wert ändert
                    // ==> In dem Fall muss das Issue hier aufgelöst werden
                    Node.RemoveIssue(this);


                    // Handling ApplySameDeviceType:
                    // 1. Fall: Node ist ein GatewayType-Node, dann muss der gleiche Gatewaytype in anderen Nodes auch gesucht werden
                    // 2. Fall: Node ist kein Gatewaytype-nNode, dann muss der gleiche Gatewaytype des übergeordneten Nodes gesucht werden.
                    //
                    // Besonders ist, dass ich auch über alle Nodes laufen muss und nicht nur über die, bei denen hier auch MsgBoxen vorhanden sind.
                    // Das liegt einfach daran, dass durch die Mehrfachblindung auch in Nodes Issues vorkommen, die normalerweise gar keine Issues haben
                    //==> Daher muss ich auch diese Nodes schon vor dem ScanEnded anpassen!!!

                    if (m_ApplySameDeviceType == true)
                    {
                        // Device type comes from the node itself when it is a device, else from
                        // its parent's catalogue entry; with neither, nothing spreads.
                        PWID.Interfaces.IQuaneVelDescriptor CatDesc = null;

                        if (Node.ProjectNode != null && Node.ProjectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
                        {
                            // Fall 1
                            CatDesc = Node.ProjectNode.CatalogueObject;
                        }
                        else if (Node.Parent != null && Node.Parent.ProjectNode!=null)
                        {
                            // Fall 2
                            CatDesc = Node.Parent.ProjectNode.CatalogueObject;
                        }


                        if (CatDesc != null)
                        {
                            string devicetype = CatDesc.Id;

                            //--- Durchsuchen aller Nodes mit geleichem DeviceType nach der gleichen MessageBox

                            foreach (clsTopologyNode node in Node.ScanEngine.NodeList)
                            {

                                // aktuellen Node nicht nochmals suchen
                                if (node != Node)
                                {
                                    // Reset per node, so a previous node's descriptor never counts
                                    // as a match.
                                    CatDesc = null;

                                    if (node.ProjectNode != null && node.ProjectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
                                    {
                                        // Fall 1
                                        CatDesc = node.ProjectNode.CatalogueObject;
                                    }
                                    else if (node.Parent != null && node.Parent.ProjectNode != null)
                                    {
                                        // Fall 2
                                        CatDesc = node.Parent.ProjectNode.CatalogueObject;
                                    }


                                    // Wenn alle im gleichen DeviceType sind, dann muss jetzt im DeviceType noch der richtige MessageBox-Issue gesucht werden
                                    if (CatDesc!=null && CatDesc.Id == devicetype)
                                    {
                                        // The answer is stored even on nodes that have no matching
                                        // issue, since multiple bindings can raise issues there
                                        // later.
                                        node.AddMessage(m_MsgBoxData);

                                        // Setting State on another issue removes it from that
                                        // node's IssueList while this loop enumerates it; this
                                        // depends on how RemoveIssue changes the list.
                                        foreach (clsIssueBase issue in node.IssueList)
                                        {
                                            clsIssueMessageBox msgboxissue = issue as clsIssueMessageBox;
                                            if (msgboxissue != null)
                                            {
                                                if (m_MsgBoxData.Compare(msgboxissue.MsgBoxData))
                                                {
                                                    msgboxissue.MsgBoxData.MessageReturn = m_MsgBoxData.MessageReturn;
                                                    if (msgboxissue.State != enumIssueState.Changed)
                                                    {
                                                        // Cleared before setting State so the spread does
                                                        // not start again from each reached issue.
                                                        msgboxissue.ApplySameDeviceType = false;
                                                        msgboxissue.State = enumIssueState.Changed;
                                                    }
                                                }
                                            }
                                        }

                                    }
                                }
                            }
                        }
                    }

                }
            }
        }


    }


}
