/*
 * Runs a topology scan over FDT communication channels, one protocol of m_ProtocolCol after
 * another, and collects the devices found into m_ScanList. StateMachine_Scan picks the channel
 * named by m_ChannelName and starts an asynchronous scan request for the current protocol. It
 * stores the IAsyncResult in m_ResultScan under a lock so that CancelAction can take it and cancel
 * it. The completion callback ends the request, merges the reported devices and calls
 * StartNextScan, which runs StateMachine_Scan again until every protocol is done and then switches
 * to HardwareIdent. The progress callback spreads each protocol's percentage over the whole scan.
 */
#region Using directives

using PWID.Interfaces;
using PWUtil5;

#endregion


namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    /// <summary>
    /// Scan Version 2.0
    /// </summary>
    public class clsActionScanFDT20 :  clsActionScanBase
    {
        #region Declaration Section

        /// <summary>
        /// Result of BeginScanRequest
        /// </summary>
        private System.IAsyncResult m_ResultScan;

        /// <summary>
        /// Root function object for module object's root collection object.
        /// </summary>
        private Fdt.Dtm.Channels.IChannels m_Channels;

        #endregion


        #region Delegates

        private delegate void DelegateStartNextAction();

        #endregion


        #region Constructors for this instance

        /// <summary>
        /// Initializes a new instance of the <see cref="clsActionScanFDT20"/> class.
        /// </summary>
        /// <param name="addin">The addin.</param>
        /// <param name="node">The node.</param>
        /// <param name="scanprojnode">Scan project node</param>
        /// <param name="channels">Channels</param>
        public clsActionScanFDT20(PWBaseAddin.BaseClasses.clsPWBaseAddin addin, clsTopologyNode node, IQuaneVelProjectNode scanprojnode, Fdt.Dtm.Channels.IChannels channels)
            : base(addin, node, scanprojnode)
        {
            // The channels are read in StateMachine_Scan. Whether they are set also decides in
            // Dispose whether an object pointer is released.
            m_Channels = channels;
        }

        #endregion


        #region Dispose

        /// <summary>
        /// When disposing with channels held, an object pointer release is requested without
        /// waiting for it. The channels are cleared in every case.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
	        {
                if (m_ScanProjectNode != null)
                {
                    if (m_Channels != null)
                    {
                        m_ScanProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                    }
                }
            }

            m_Channels = null;

            return base.Dispose(disposing);
        }

        #endregion


        #region Scan action

        /// <summary>
        /// Starting next scan or do HardwareIdent...
        /// </summary>
        private void StartNextScan()
        {
            // The next protocol is started by calling StateMachine_Scan directly, on the thread
            // that delivered the completion or failure.
            m_CurrentProtocolIndex++;
            if (m_CurrentProtocolIndex < m_ProtocolCol.Count)
            {
                StateMachine_Scan();
            }
            else
            {
                InterpretScanIdentification();
                SetScanState(enumScanState.HardwareIdent);
                StateMachine();
            }
        }
        
        /// <summary>
        /// Cancel the scan.
        /// </summary>
        /// <returns>True if accepted otherwise false.</returns>
        public override bool CancelAction()
        {
            System.IAsyncResult result = null;

            // Taking and clearing m_ResultScan under the lock means that concurrent cancels cannot
            // both cancel the same request.
            lock (this)
            {
                result = m_ResultScan;
                m_ResultScan = null;
            }

            if (result != null)
            {
                // The communication channel travels as the request's AsyncState, set when the
                // request was started, and is needed to cancel it.
                Fdt.Communication.ICommunicationChannel comm = result.AsyncState as Fdt.Communication.ICommunicationChannel;

                if (comm != null)
                {
                    try
                    {
                        comm.Scanning.CancelScanRequest(result);
                    }
                    catch (System.Exception ex)
                    { 
                        // A failed cancel is only logged, and the base cancel still runs.
                        PWDebug.ShowData(1, "Scanning.CancelScanRequest failed: " + ex.Message);
                    }
                }
            }

            return base.CancelAction();
        }

        /// <summary>
        /// Check state machine...
        /// </summary>
        protected override void StateMachine_Scan()
        {
            bool bOk = false;
            bool bFail = false;
            Fdt.Communication.ICommunicationChannel scancomm = null;

            #region Start scan request async
            
            // Start scan request async
            bOk = false;

            // The first enumerated channel is used when m_ChannelName is empty, otherwise the
            // channel whose key equals it.
            foreach (System.Collections.Generic.KeyValuePair<string, Fdt.Communication.ICommunicationChannel> channel in m_Channels.CommunicationChannels)
            {
                if (m_ChannelName == "" || m_ChannelName == channel.Key)
                {
                    bOk = true;
                    scancomm = channel.Value;
                    break;
                }
            }
            if (bOk)
            {
                lock (this)
                {
                    // The protocol Id must be in a form System.Guid accepts, or this constructor
                    // throws.
                    Fdt.Communication.ScanRequest scanrequest = new Fdt.Communication.ScanRequest(new System.Guid(m_ProtocolCol[m_CurrentProtocolIndex].Id), Fdt.Communication.ScanMode.AllAddresses);

                    // The result is stored under the same lock that CancelAction uses. The channel
                    // is passed as state for the completion callback and for cancelling.
                    m_ResultScan = scancomm.Scanning.BeginScanRequest(scanrequest, FdtScanning_ScanRequestProgressCallback, new System.AsyncCallback(FdtScanning_ScanRequestCallback), scancomm);
                }
                if (m_ResultScan == null)
                {
                    m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartFailed)));
                    bOk = false;
                    bFail = true;
                }
            }
            // The object pointer release is requested after every start attempt, whether or not a
            // channel was found.
            m_ScanProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
            #endregion

            if (!bOk)
            {
                if (this.State != PWBaseAddin.BaseClasses.enumActionState.DONEERROR && !bFail)
                {
                    m_Node.AddIssue(new Issues.clsIssueScanNotSupported(m_Node));
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanStartNotSupportedDeviceType));
                }
                // A failed protocol does not end the scan if later protocols remain or an earlier
                // request started. Example with two protocols: a failure at index 0 continues,
                // while a failure at index 1 with no earlier success ends in DONEERROR.
                if (m_CurrentProtocolIndex < (m_ProtocolCol.Count - 1) || m_ScanSuccess)
                {
                    StartNextScan();
                }
                else
                {
                    if (this.State != PWBaseAddin.BaseClasses.enumActionState.DONEERROR)
                    {
                        SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                    }
                }
            }
            else
            {
                // Records that at least one request started, which lets later failures still
                // finish through StartNextScan.
                m_ScanSuccess = true;
            }
        }

        #endregion


        #region For primary scan action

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


        #region Scanning for FDT2.0

        /// <summary>
        /// Event of type ProgressCallback when the owner object have received 
        /// information related to the progress of an ongoing asynchronous operation.
        /// </summary>
        /// <param name="progressInfo">A structure containing progress information.</param>
        /// <param name="asyncState"></param>
        private void FdtScanning_ScanRequestProgressCallback(Fdt.ProgressInfo progressInfo, object asyncState)
        {
            clsTopologyNode progressNode = m_Node;

            if (progressNode != null)
            {
                // The progress is spread over all protocols. Example: with 3 protocols, index 1 at
                // 50 percent gives (100 + 50) / 3 = 50 overall.
                OnScanProgress(this, m_Node, (int)((((float)(m_CurrentProtocolIndex * 100 + progressInfo.PercentComplete) / m_ProtocolCol.Count))), m_ProgressText);
                progressNode.TriggerScanActive();
            }
        }

        private void FdtScanning_ScanRequestCallback(System.IAsyncResult result)
        {
            Fdt.Communication.ICommunicationChannel comm = result.AsyncState as Fdt.Communication.ICommunicationChannel;

            // StateDone and TriggerScanActive run before the outcome is known, so they happen for
            // both success and failure.
            StateDone();
            if (m_Node != null)
            {
                m_Node.TriggerScanActive();
            }

            if (comm != null)
            {
                try
                {
                    Fdt.FdtList<Fdt.Dtm.DeviceScanInfo> list = comm.Scanning.EndScanRequest(result);
                    if (list != null)
                    {
                        // Success is recorded for any non-null list, even an empty one. A null
                        // list adds no devices but the scan still moves to the next protocol.
                        m_ScanResponseSuccess = true;
                        foreach (Fdt.Dtm.DeviceScanInfo info in list)
                        {
                            clsSemanticIdList semlist = new clsSemanticIdList(m_ProtocolCol[m_CurrentProtocolIndex]);
                            clsSemanticId remote = semlist.GetItem(enumSemanticId.IdAddress);
                            bool bNew = true;

                            semlist.SetData(enumSemanticId.Protocol, m_ProtocolCol[m_CurrentProtocolIndex].Name);
                            semlist.FillByScanIdentification(info);

                            // A device that matches an existing list by IdAddress and
                            // IsEqualDevice gives that list the current protocol instead of adding
                            // a new entry.
                            foreach (clsSemanticIdList curlist in m_ScanList)
                            {
                                clsSemanticId new_item = curlist.GetItem(enumSemanticId.IdAddress);
                                bool equal = false;

                                if (new_item == null && remote == null)
                                {
                                    equal = true;
                                }
                                else if (new_item != null && remote != null)
                                {
                                    equal = remote.Value == new_item.Value;
                                }

                                if (equal)
                                {
                                    if (curlist.IsEqualDevice(semlist, false))
                                    {
                                        curlist.SetData(enumSemanticId.Protocol, m_ProtocolCol[m_CurrentProtocolIndex].Name);
                                        curlist.AddProtocol(m_ProtocolCol[m_CurrentProtocolIndex]);
                                        bNew = false;
                                        break;
                                    }
                                }
                            }

                            if (bNew)
                            {
                                m_ScanList.Add(semlist);
                            }
                        }
                    }
                    // StartNextScan is inside the try, so an exception from starting the next
                    // protocol also ends the action in DONEERROR.
                    StartNextScan();
                }
                catch (System.Exception ex)
                {
                    m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, "ScanRequest Exception: " + ex.Message);
                    m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, "ScanRequest Exception: " + ex.Message));
                    SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
                }
            }
            else
            {
                // A result whose AsyncState is not a communication channel cannot be ended, so it
                // is reported as an invalid response.
                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid));
                m_Node.AddIssue(new Issues.clsIssueDTMConfiguration(m_Node, clsHelper.GetString(m_Addin, Interfaces.enumLanguageId.ScanResponseInvalid)));
                SetState(PWBaseAddin.BaseClasses.enumActionState.DONEERROR);
            }
        }

        #endregion
    }
}
