/*
 * Runs a topology scan over one FDT channel, one protocol of m_ProtocolCol after another, and
 * collects the devices found into m_ScanList. StateMachine_Scan registers this object as a
 * callback observer with the scan project node, and its completion callback calls StartScan for
 * the first protocol. StartScan finds the channel named by m_ChannelName and sends either an XML
 * scan request through IFdtChannelScan or a request through IFdtChannelSubTopology, remembering
 * the request id in m_RefId. The two OnScanResponse handlers accept only the response whose id
 * matches m_RefId, transform it with the protocol's XSL file and merge it through FillScanList.
 * StartNextScan then moves on, and after the last protocol the identifications are interpreted and
 * the scan state becomes HardwareIdent.
 */
#region Using directives

using PWID.Interfaces;
using PWUtil5;

#endregion


namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    /// <summary>
    /// Scan Version 1.21
    /// </summary>
    public class clsActionScanFDT121 : clsActionScanBase, Jigfdt.Fdt100.IDtmScanEvents, Jigfdt.Fdt100.IDtmEvents
    {
        #region Declaration Section

        /// <summary>
        /// Scan request
        /// </summary>
        private string CSCANREQUEST = "<?xml version=\"1.0\"?>\n<FDT xmlns=\"x-schema:FDTTopologyScanRequestSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">\n<ScanMode scanMode=\"allAddresses\" fdt:busCategory=\"%s\"/>\n</FDT>";

        /// <summary>
        /// Reference id for scan of IdentDevice interface
        /// </summary>
        private string m_RefId = "";

        /// <summary>
        /// Channel scan
        /// </summary>
        private Jigfdt.Fdt100.IFdtChannelScan m_ChannelScan;
        /// <summary>
        /// The base function object.
        /// </summary>
        private Jigfdt.Fdt100.IDtmChannel m_DtmChannel;

        #endregion


        #region Delegates

        private delegate void DelegateStartNextAction();

        #endregion


        #region Constructors for this instance

        /// <summary>
        /// Initializes a new instance of the <see cref="clsActionScanFDT121"/> class.
        /// </summary>
        /// <param name="addin">The addin.</param>
        /// <param name="node">The node.</param>
        /// <param name="scanprojnode">Scan project node</param>
        /// <param name="chobj">FDT channel object</param>
        public clsActionScanFDT121(PWBaseAddin.BaseClasses.clsPWBaseAddin addin, clsTopologyNode node, IQuaneVelProjectNode scanprojnode, Jigfdt.Fdt100.IDtmChannel chobj)
            : base(addin, node, scanprojnode)
        {
            // The channel is kept for StartScan, which reads its channel collection. Whether it is
            // set also decides in Dispose whether an object pointer is released.
            m_DtmChannel = chobj;
        }

        #endregion


        #region Dispose

        /// <summary>
        /// Only when disposing and holding a channel does this ask the project node to release its
        /// object pointer, and it waits for that call through EndReleaseObjectPointer. The two FDT
        /// references are cleared in every case before the base class disposes.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
	        {
                if (m_ScanProjectNode != null)
                {
                    if (m_DtmChannel != null)
                    {
                        System.IAsyncResult result;

                        result = m_ScanProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                        // A null result means no asynchronous call was started, so there is
                        // nothing to end.
                        if (result != null)
                        {
                            try
                            {
                                // Any exception from ending the release is discarded so disposal
                                // still reaches the base class.
                                m_ScanProjectNode.EndReleaseObjectPointer(result);
                            }
                            catch
                            {
                            }
                        }
                    }
                }
            }

            m_ChannelScan = null;
            m_DtmChannel = null;

            return base.Dispose(disposing);
        }

        #endregion


        #region Scan action

        /// <summary>
        /// Cancel the scan.
        /// </summary>
        /// <returns>True if accepted otherwise false.</returns>
        public override bool CancelAction()
        {
            // A cancel goes to the channel only when a scan interface exists and a request is
            // still pending, shown by a non-empty m_RefId. Clearing m_RefId afterwards means a
            // later response that carries the old non-empty id no longer matches in either
            // OnScanResponse handler.
            if (m_ChannelScan != null)
            {
                if (m_RefId != "")
                {
                    modFdtCall.CancelAction(m_ScanProjectNode, m_ChannelScan, m_RefId);
                }
            }

            m_RefId = "";

            return base.CancelAction();
        }

        /// <summary>
        /// Check state machine...
        /// </summary>
        protected override void StateMachine_Scan()
        {
            // Scanning always starts again at the first protocol. Registration is asynchronous and
            // continues in ProjectNode_AddObjectCallbackObserver. A null result means it could not
            // be started, so the node is marked as not supporting scan and the action ends in
            // DONEERROR.
            m_CurrentProtocolIndex = 0;
            if(m_ScanProjectNode.BeginAddObjectCallbackObserver(clsGuid.GetGuid(false), this, ProjectNode_AddObjectCallbackObserver, null) == null)
            {
                m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartNotSupportedDeviceType));
                SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
            }
        }

        /// <summary>
        /// Starting next scan or do HardwareIdent...
        /// </summary>
        private void StartNextScan()
        {
            // With protocols left, StartScan is handed to AsyncResultFactory.StartAction as a
            // WaitCallback instead of being called directly. Example with three protocols: index 1
            // becomes 2, which is below 3, so a scan starts. From index 2 it becomes 3, which is
            // not below 3, so the scan finishes.
            m_CurrentProtocolIndex++;
            if (m_CurrentProtocolIndex < m_ProtocolCol.Count)
            {
                AsyncResultFactory.StartAction(null, new System.Threading.WaitCallback(this.StartScan));
            }
            else
            {
                // The collected identifications are interpreted before the state changes, so
                // StateMachine runs the HardwareIdent step with a finished scan list.
                InterpretScanIdentification();
                SetScanState(enumScanState.HardwareIdent);
                StateMachine();
            }

        }

        /// <summary>
        /// Fill scan result
        /// </summary>
        /// <param name="response">XML response</param>
        private void FillScanList(string response)
        {
            // The prefix "x" is bound to the DTMScanIdentSchema namespace so the XPath below can
            // address the transformed document.
            clsXml scanresponse = new clsXml("x", "x-schema:DTMScanIdentSchema.xml");
            System.Xml.XmlElement scanIdentificationElem = null;

            // This is set as soon as any transformed response is parsed, even one with no devices.
            // Later transformation failures then still move on to the next protocol instead of
            // ending in error.
            m_ScanResponseSuccess = true;

            scanresponse.XmlStream = response;

            // Extract all single ScanIdentification nodes
            scanIdentificationElem = scanresponse.GetFirstElement("x:FDT/x:ScanIdentifications", null);
            // Without a ScanIdentifications element nothing is added, but the response still
            // counts as a success.
            if (scanIdentificationElem != null)
            {
                System.Xml.XmlElement childNode = null;

                for (int i = 0; i < scanIdentificationElem.ChildNodes.Count; i++)
                {
                    // Text, comment and other non-element children fail the cast and are skipped.
                    childNode = scanIdentificationElem.ChildNodes[i] as System.Xml.XmlElement;
                    if (childNode != null)
                    {
                        // Each entry gets its own semantic id list, bound to the protocol being
                        // scanned now.
                        clsSemanticIdList semlist = new clsSemanticIdList(m_ProtocolCol[m_CurrentProtocolIndex]);
                        enumConfiguredState state;
                        bool bNew;
                        bool bAccept;

                        // The default applies to children that are not ScanIdentification and to
                        // entries without a recognised configuredState. All of these are treated
                        // as configured and available, and so are accepted.
                        state = enumConfiguredState.ConfiguredAndAvailable;
                        bAccept = false;

                        semlist.SetData(enumSemanticId.Protocol, m_ProtocolCol[m_CurrentProtocolIndex].Name);

                        // If it is node, fill semantic id list
                        if (childNode.LocalName == "ScanIdentification")
                        {
                            semlist.FillByScanIdentification(childNode, false);

                            if (childNode.HasAttribute("configuredState"))
                            {
                                switch (childNode.Attributes["configuredState"].Value)
                                {
                                    case "configuredAndNotPhysicallyAvailable":
                                        state = enumConfiguredState.ConfiguredAndNotAvailable;
                                        break;
                                    case "availableButNotConfigured":
                                        state = enumConfiguredState.NotConfiguredAndAvailable;
                                        break;
                                    default:
                                        break;
                                }
                            }
                        }

                        // Configured-and-available entries are always accepted, and the node's
                        // MasterConfiguration decides the rest. Issue rejects the entry and adds
                        // at most one MasterConfiguration issue to the node. Configured accepts
                        // entries configured but not physically present, Plugged accepts entries
                        // present but not configured, and any other value rejects. Example: under
                        // Plugged, "configuredAndNotPhysicallyAvailable" gives
                        // ConfiguredAndNotAvailable, so the entry is dropped.
                        bAccept = state == enumConfiguredState.ConfiguredAndAvailable;

                        if (!bAccept)
                        {
                            switch (m_Node.MasterConfiguration)
                            {
                                case Interfaces.enumMasterConfiguration.Issue:
                                    {
                                        bNew = true;
                                        // The existing issues are checked first so that repeated
                                        // rejected entries do not stack duplicate
                                        // MasterConfiguration issues on the node.
                                        foreach (Issues.clsIssueBase issue in m_Node.IssueList)
                                        {
                                            if (issue.IssueType == Issues.enumIssueType.MasterConfiguration)
                                            {
                                                bNew = false;
                                                break;
                                            }
                                        }
                                        if (bNew)
                                        {
                                            m_Node.AddIssue(new Issues.clsIssueMasterConfiguration(m_Node));
                                        }
                                        break;
                                    }
                                case Interfaces.enumMasterConfiguration.Configured:
                                    bAccept = (state == enumConfiguredState.ConfiguredAndNotAvailable);
                                    break;
                                case Interfaces.enumMasterConfiguration.Plugged:
                                    bAccept = (state == enumConfiguredState.NotConfiguredAndAvailable);
                                    break;
                            }
                        }

                        if (bAccept)
                        {
                            // Two addresses count as equal when both are missing, or when both
                            // exist and their Values compare equal. When one is missing they count
                            // as different.
                            clsSemanticId remote = semlist.GetItem(enumSemanticId.IdAddress);

                            foreach (clsSemanticIdList curlist in m_ScanList)
                            {
                                clsSemanticId new_item = curlist.GetItem(enumSemanticId.IdAddress);
                                bool equal = false;

                                if (new_item == null && remote == null)
                                {
                                    equal = true;
                                }
                                else if(new_item != null && remote != null)
                                {
                                    equal =  remote.Value == new_item.Value;
                                }

                                if (equal)
                                {
                                    // The same device reported again under another protocol is not
                                    // added twice. The existing list takes the current protocol
                                    // name and gains the protocol, and the new list is dropped.
                                    if (curlist.IsEqualDevice(semlist, false))
                                    {
                                        curlist.SetData(enumSemanticId.Protocol, m_ProtocolCol[m_CurrentProtocolIndex].Name);
                                        curlist.AddProtocol(m_ProtocolCol[m_CurrentProtocolIndex]);
                                        bAccept = false;
                                        break;
                                    }
                                }
                            }
                        
                            if (bAccept)
                            {
                                // Only entries that matched no existing device are appended.
                                m_ScanList.Add(semlist);
                            }
                        }
                    }
                }
            }
        }

        #endregion


        #region FDT device interface calls
 
        /// <summary>
        /// Start scanning.
        /// </summary>
        /// <param name="state">Object for function call.</param>
        private void StartScan(object state)
        {
            // bScanRequestStarted first means a usable channel was found, and later that a request
            // was actually sent. bFail marks failures already reported, so the generic
            // not-supported message below is not added on top of them.
            bool bScanRequestStarted = false;
            bool bFail = false;
            string trace = "";

            try
            {
                Jigfdt.Fdt100.IFdtChannelCollection collection;
                Jigfdt.Fdt100.IFdtChannel channel = null;

                collection = modFdtCall.GetChannels(m_ScanProjectNode, m_DtmChannel);
                if (collection != null)
                {
                    // The collection is walked with indexes 1 through Count.
                    for (int i = 1; i <= collection.Count; i++)
                    {
                        channel = modFdtCall.get_Item(m_ScanProjectNode, collection, i);
                        if (channel != null)
                        {
                            // An empty channel name selects the first non-null channel.
                            if (m_ChannelName == "")
	                        {
                                bScanRequestStarted = true;
                                break;
	                        }
                            string channelpath = modFdtCall.GetChannelPath(m_ScanProjectNode, channel);
                            string sub = "";

                            clsStringUtil.NextString(ref channelpath, "/", ref sub, true);

                            if (channelpath == m_ChannelName)
                            {
                                bScanRequestStarted = true;
                                break;
                            }
                        }
                    }
                }

                if (bScanRequestStarted)
                {
                    // The channel-scan interface is tried first. Only when the channel lacks it is
                    // the sub-topology interface used, and each path pairs with its own XSL file
                    // and its own response handler.
                    m_ChannelScan = channel as Jigfdt.Fdt100.IFdtChannelScan;
                    if (m_ChannelScan != null)
                    {  
                        // Without a transformation the response could not be read, so no request
                        // is sent. bFail stays false here, so the generic not-supported issue is
                        // added below as well.
                        if (GetFDT121XslTransformationFile(m_ProtocolCol[m_CurrentProtocolIndex].Id) == "")
                        {
                            m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanNoTransformationAvailable));
                            bScanRequestStarted = false;
                        }
                        else
                        {
                            // The protocol id, with braces removed, fills the %s placeholder of
                            // CSCANREQUEST as the bus category.
                            string request = clsStringUtil.FillString(CSCANREQUEST, clsStringUtil.RemoveBraces(m_ProtocolCol[m_CurrentProtocolIndex].Id));

                            // A fresh request id is stored before sending so that the response in
                            // IDtmScanEvents.OnScanResponse can be matched to this request.
                            m_RefId = clsGuid.GetGuid(true);
                            if (!modFdtCall.ScanRequest(m_ScanProjectNode, m_ChannelScan, m_RefId, request))
                            {
                                m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartFailed)));
                                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartFailed));
                                bFail = true;
                                bScanRequestStarted = false;
                            }
                        }
                    }
                    else
                    {
                        Jigfdt.Fdt100.IFdtChannelSubTopology subTopology = channel as Jigfdt.Fdt100.IFdtChannelSubTopology;
                        if (subTopology != null)
                        {
                            if (GetFDT12XslTransformationFile(m_ProtocolCol[m_CurrentProtocolIndex].Id) == "")
                            {
                                m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanNoTransformationAvailable));
                                bScanRequestStarted = false;
                                bFail = true;
                            }
                            else
                            {
                                // This id is brace-free and upper case because
                                // IDtmEvents.OnScanResponse compares the upper-cased invokeId
                                // against m_RefId.
                                m_RefId = clsStringUtil.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                                bScanRequestStarted = modFdtCall.ScanRequest(m_ScanProjectNode, subTopology, m_RefId);
                                if (!bScanRequestStarted)
                                {
                                    m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartFailed)));
                                    bFail = true;
                                }
                            }
                        }
                        else
                        {
                            bScanRequestStarted = false;
                        }
                    }
                }

                if (m_ScanProjectNode != null)
                {
                    // The object pointer release is requested after every attempt that did not
                    // throw, without waiting for it to finish.
                    m_ScanProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                }
            }
            catch (System.Exception ex)
            {
                // The exception text becomes the log entry. Resetting bFail makes sure the
                // not-supported issue is added for it below.
                trace = "StartScan Exception: " + ex.Message;
                bFail = false;
                bScanRequestStarted = false;
            }

            if (!bScanRequestStarted)
            {
                if (this.State != PWBaseAddin.BaseClasses.enumActionState.DONEERROR && !bFail)
                {
                    m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                    if (trace == "")
                    {
                        trace = clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartNotSupportedDeviceType);
                    }
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, trace);
                }

                // A failed protocol does not end the scan if later protocols remain or an earlier
                // request started. Example with two protocols: a failure at index 0 passes 0 < 1
                // and continues. A failure at index 1 with no earlier success fails both tests, so
                // the observer is removed and the action ends in DONEERROR.
                if (m_CurrentProtocolIndex < (m_ProtocolCol.Count - 1) || m_ScanSuccess)
                {
                    StartNextScan();
                }
                else
                {
                    if (m_ScanProjectNode != null)
                    {
                        m_ScanProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
                        m_ScanProjectNode = null;
                    }

                    if (this.State != PWBaseAddin.BaseClasses.enumActionState.DONEERROR)
                    {
                        SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                    }
                }
            }
            else
            {
                // Records that at least one protocol's request was sent, which lets later failures
                // still finish through StartNextScan.
                m_ScanSuccess = true;
            }
        }

        /// <summary>
        /// Callback for add async callobserver.
        /// </summary>
        /// <param name="result"></param>
        private void ProjectNode_AddObjectCallbackObserver(System.IAsyncResult result)
        {
            // This completes the registration begun in StateMachine_Scan, and only a true result
            // starts scanning, directly on this callback's thread. On false or an exception the
            // observer is removed and the project node dropped. The error is reported only if the
            // action is not already in DONEERROR.
            bool bNodeScan = false;
            string trace = "";

            try
            {
                bNodeScan = m_ScanProjectNode.EndAddObjectCallbackObserver(result);
                if (!bNodeScan)
                {
                    trace = "AddObjectCallbackObserver returned false";
                }
            }
            catch (System.Exception ex)
            {
                trace = "AddObjectCallbackObserver Exception: " + ex.Message;
            }
            if (bNodeScan)
            {
                StartScan(null);
            }
            else
            {
                m_ScanProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
                m_ScanProjectNode = null;

                if (this.State != PWBaseAddin.BaseClasses.enumActionState.DONEERROR)
                {
                    m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, trace);
                    SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                }
            }
        }

        #endregion 

 
        #region For primary scan action

        /// <summary>
        /// A project node created for a scanned device becomes a child of m_Node one tree level
        /// deeper. When no node was created but an assignment exists, a placeholder node is built
        /// from the assignment's scan semantic ids and given a match issue with its catalogue list.
        /// </summary>
        private void AddDeviceListAction_OnDeviceAdded(object source, clsDeviceAssignment devassign, IQuaneVelProjectNode newnode, Issues.clsIssueBase newissue)
        {
            // Create node from scan...
            if (newnode != null)
            {
                m_Node.ScanEngine.AddNode(m_Node, new clsTopologyNode(m_Addin, m_Node.ScanEngine, newnode, m_Node, m_Node.TreeLevel + 1, newissue));
            }
            else
            {
                // Add place holder if node will not be created (e.g. no adaper installed).
                if (devassign != null)
                {
                    clsTopologyNode node = new clsTopologyNode(Addin, m_Node.ScanEngine, enumTopologyNodeType.ScanPlaceholder, m_Node, m_Node.TreeLevel + 1, devassign.ScanSemanticIdList);

                    AddMatchIssue(node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanAddDeviceError), devassign.CatalogueList, devassign.ScanSemanticIdList);
                }
            }
        }

        #endregion


        #region IDtmScanEvents Members - V1.2.1

        /// <summary>
        /// Scan response.
        /// </summary>
        /// <param name="invokeId">Reference id.</param>
        /// <param name="response">Response string including ident data.</param>
        void Jigfdt.Fdt100.IDtmScanEvents.OnScanResponse(string invokeId, string response)
        {
            // StateDone and TriggerScanActive run for every response, including ones whose id does
            // not match the pending request.
            PWDebug.ShowData(0, "IDtmScanEvents->OnScanResponse: " + invokeId + " <" + response + ">");

            StateDone();
            if (m_Node != null)
            {
                m_Node.TriggerScanActive();
            }

            // The incoming id is upper-cased before the comparison, and responses for other
            // requests fall through without any effect.
            if (invokeId.ToUpper() == m_RefId)
            {
                if (response != "")
                {
                    bool bOk = true;
                    clsXml resobject = new clsXml();
                    System.Xml.XmlElement scanIdentificationElem = null;
                    System.Xml.XmlElement element = null;
                    System.Xml.XmlDocument doc = null;

                    resobject.XmlStream = response;
                    doc = resobject;
                    scanIdentificationElem = doc.DocumentElement;
                    // The first child element that has a resultState attribute decides.
                    // "provisional" means the response is ignored and m_RefId kept, so the final
                    // response still matches. Any other value, or no such attribute, means the
                    // response is processed.
                    foreach (System.Xml.XmlNode i in scanIdentificationElem.ChildNodes)
                    {
                        element = i as System.Xml.XmlElement;
                        if (element != null)
                        {
                            if (element.HasAttribute("resultState"))
                            {
                                if (element.Attributes["resultState"].Value != "provisional")
                                {
                                    break;
                                }
                                bOk = false;
                                break;
                            }
                        }
                    }

                    if (bOk)
                    {
                        // The id is cleared before processing so that a repeated final response
                        // for this request is ignored.
                        m_RefId = "";

                        if (response != "")
                        {
                            string XMLToscan = "";
                            string resultresponse = "";

                            // An empty result means the transformation failed, and resultresponse
                            // then holds the text added to the error log.
                            XMLToscan = TransformXml(GetFDT121XslTransformationFile(m_ProtocolCol[m_CurrentProtocolIndex].Id), response, ref resultresponse);
                            if (XMLToscan != "")
                            {
                                FillScanList(XMLToscan);

                                StartNextScan();
                                return;
                            }
                            else
                            {
                                // A failed transformation is tolerated while protocols remain or
                                // once an earlier response was parsed. Only on the last protocol
                                // with nothing parsed does the action end in DONEERROR.
                                if (m_CurrentProtocolIndex < (m_ProtocolCol.Count - 1) || m_ScanResponseSuccess)
                                {
                                    StartNextScan();
                                    return;
                                }
                                else
                                {
                                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid) + " (" + resultresponse + ")");
                                    m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid)));
                                    SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                                    return;
                                }
                            }
                        }
                    }
                    else
                    {
                        // Ignore provisional scan reponses...
                        return;
                    }
                }
                else
                {
                    // An empty response to the pending request ends the action in DONEERROR.
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid));
                    m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid)));
                    SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                }
            }
        }

        /// <summary>
        /// Scan hardware response.
        /// </summary>
        /// <param name="invokeId">Reference id.</param>
        /// <param name="response">Response string including ident data.</param>
        void Jigfdt.Fdt100.IDtmScanEvents.OnScanHardwareResponse(string invokeId, string response)
        {
        }

        #endregion


        #region IDtmEvents Members - V1.2.1

        /// <summary>
        /// Receives the responses to sub-topology requests, which are matched through the
        /// upper-cased id and have no provisional check. It uses the sub-topology XSL file, and a
        /// matched response always clears m_RefId first.
        /// </summary>
        void Jigfdt.Fdt100.IDtmEvents.OnScanResponse(string invokeId, string response)
        {
            PWDebug.ShowData(0, "IDtmEvents->OnScanResponse: " + invokeId + " <" + response + ">");

            StateDone();

            if (invokeId.ToUpper() == m_RefId)
            {
                m_RefId = "";

                // Without a transformation the response cannot be read, so the action ends at once
                // in DONEERROR.
                if (GetFDT12XslTransformationFile(m_ProtocolCol[m_CurrentProtocolIndex].Id) == "")
                {
                    m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanNoTransformationAvailable));
                    SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                    return;
                }
                else
                {
                    string XMLToscan = "";
                    string resultresponse = "";
                    bool bError = false;

                    XMLToscan = TransformXml(GetFDT12XslTransformationFile(m_ProtocolCol[m_CurrentProtocolIndex].Id), response, ref resultresponse);
                    if (XMLToscan != "")
                    {
                        FillScanList(XMLToscan);

                        // The protocol index is advanced here the same way StartNextScan does it.
                        m_CurrentProtocolIndex++;
                        if (m_CurrentProtocolIndex < m_ProtocolCol.Count)
                        {
                            AsyncResultFactory.StartAction(null, new System.Threading.WaitCallback(this.StartScan));
                        }
                        else
                        {
                            InterpretScanIdentification();

                            SetScanState(enumScanState.HardwareIdent);
                            StateMachine();
                        }
                    }
                    else
                    {
                        // As in the other handler, a failed transformation is skipped while
                        // protocols remain or once an earlier response was parsed. bError is set
                        // only when neither holds.
                        if (m_CurrentProtocolIndex < (m_ProtocolCol.Count - 1)  || m_ScanResponseSuccess)
                        {
                            StartNextScan();
                        }
                        else
                        {
                            m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanTransformationError)));
                            m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanTransformationError) + " (" + resultresponse + ")");
                            bError = true;
                        }
                    }
                    if (bError)
                    {
                        SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                        return;
                    }
                }
            }
            else
            {
                // A response for another request is only logged and changes no state.
                PWDebug.ShowData(0, "IDtmEvents->OnScanResponse: " + invokeId + " -> Invalid scan response");
            }
        }

        void Jigfdt.Fdt100.IDtmEvents.OnProgress(string systemTag, string title, short percent, bool show)
        {
            clsTopologyNode progressNode = m_Node;
            if (progressNode != null)
            {
                // percent is divided by 10 in integer arithmetic, so 75 becomes 7. The title
                // parameter is ignored and m_ProgressText is shown.
                OnScanProgress(this, progressNode, percent/10, m_ProgressText);
                progressNode.TriggerScanActive();
            }
        }

        /// <summary>
        /// The remaining IDtmEvents notifications are accepted and ignored. Only scan responses and
        /// progress affect the scan.
        /// </summary>
        void Jigfdt.Fdt100.IDtmEvents.OnApplicationClosed(string invokeId)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnChannelFunctionChanged(string systemTag, string channelPath)
        {
            
        }

        void Jigfdt.Fdt100.IDtmEvents.OnDownloadFinished(string invokeId, bool success)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnErrorMessage(string systemTag, string errorMessage)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnFunctionChanged(string systemTag)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnInvokedFunctionFinished(string invokeId, bool success)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnNavigation(string systemTag)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnOnlineStateChanged(string systemTag, bool onlineState)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnParameterChanged(string systemTag, string parameter)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnPreparedToRelease(string systemTag)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnPreparedToReleaseCommunication(string systemTag)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnPrint(string systemTag, string functionCall)
        {
        }

        void Jigfdt.Fdt100.IDtmEvents.OnUploadFinished(string invokeId, bool success)
        {
        }

        #endregion
    }
}
