using System;
using System.Xml;
using System.Resources;

using PWID.Enumerations;
using PWID.Interfaces;
using PWID.Classes;
using PWID.Exceptions;

using PWUtil5;

using Jigfdt.Fdt100;

using PWDO_FDT.DiagnosisScan.Util;

namespace PWDO_FDT.DiagnosisScan
{
    /// <summary>
    /// Base class for diagnosis scan components that talk to a device through
    /// the FDT communication channel of their parent node.
    /// </summary>
    public abstract class DiagnosisScanComponentProtocolBase : DiagnosisScanComponentBase,
        IFdtCommunicationEvents
    {
        #region Private and Protected Members

        #region Called by Base class virtual Methods

        /// <summary>
        /// Gets the unique identifier of the protocol.
        /// </summary>
        protected abstract string ProtocolId
        {
            get;
        }

        /// <summary>
        /// Creates the protocol specific part of the Abort service request message.
        /// </summary>
        /// <param name="communicationReference">The communication reference returned
        ///     from the ConnectResponse message.</param>
        /// <returns>The Abort service request message.</returns>
        protected abstract string CreateProtocolSpecificAbort(string communicationReference);

        /// <summary>
        /// Creates the protocol specific part of the Connect service request message.
        /// </summary>
        /// <param name="fdtTag">The tag attribute of the DtmDevice child element of the
        ///     FDT element of the Connect service.</param>
        /// <param name="slaveAddress">The slaveaddress in the bus > subnode of communication description.</param>
        /// <returns>The Connect service request message.</returns>
        protected abstract string CreateProtocolSpecificConnectRequest(string fdtTag, int slaveAddress);

        /// <summary>
        /// Creates the protocol specific part of the Disconnect service request message.
        /// </summary>
        /// <param name="communicationReference">The communication reference returned
        ///     from the ConnectResponse message.</param>
        /// <returns>The Disconnect service request message.</returns>
        protected abstract string CreateProtocolSpecificDisconnectRequest(string communicationReference);

        /// <summary>
        /// Handles the response on a connect request.
        /// </summary>
        /// <param name="response">The response on the connect request.</param>
        /// <param name="communicationReference">The communication reference of the connection.</param>
        /// <returns>True if succesfull, or else false.</returns>
        protected abstract bool OnConnectResponse(string response, string communicationReference);

        /// <summary>
        /// Handles the response on a transaction request.
        /// </summary>
        /// <param name="response">The response on the transaction request.</param>
        /// <returns>True if succesfull, or else false.</returns>
        protected abstract bool OnTransactionResponse(string response);

        #endregion Called by Base class virtual Methods

        #region Private and Protected Member Variables

        /// <summary>
        /// Lock object for use multiple threads.
        /// </summary>
        private Object m_LockObj = new Object();

        /// <summary>
        /// Reference to the parent communication node.
        /// </summary>
        private IQuaneVelProjectNode m_ParentCommNode = null;

        /// <summary>
        /// The communication reference.
        /// </summary>
        protected string m_CommunicationReference = "";

        /// <summary>
        /// Name of the IFdtChannel that is the parent of this communication node.
        /// Communication nodes usually have a IFdtChannel as the parent.
        /// </summary>
        private string m_ParentChannelName = "";

        /// <summary>
        /// The invoke id of the current request.
        /// </summary>
        private string m_InvokeId = "";

        #endregion Private and Protected Member Variables

        #endregion Private and Protected Members

        #region Constructor & Dispose

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="node">DiagnosisScanDtmNode related to this component</param>
        public DiagnosisScanComponentProtocolBase(IQuaneVelProjectNode node)
            : base(node)
        {
            // The parent list may be empty, which leaves m_ParentCommNode null and disables every
            // request; only Parents[0] is ever used.
            if (ProjectNode.Parents.Count > 0)
            {
                this.m_ParentCommNode = ProjectNode.Parents[0];
                // The direct parent must be a communication node; its caption is the channel name
                // to find later, and the node that owns the channels is one level further up. For
                // any other parent type no channel is used.
                if (m_ParentCommNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel)
                {
                    this.m_ParentChannelName = m_ParentCommNode.Caption;
                    // Assumes a communication node always has at least one parent of its own; an
                    // empty list here throws out of the constructor.
                    this.m_ParentCommNode = m_ParentCommNode.Parents[0];
                }
                else
                {
                    this.m_ParentCommNode = null;
                }
            }
        }

        /// <summary>
        /// Dispose.
        /// </summary>
        /// <param name="disposing"></param>
        /// <returns></returns>
        protected override bool Dispose(bool disposing)
        {
            m_ParentCommNode = null;

            return base.Dispose(disposing);
        }

        #endregion Constructor & Dispose

        #region Public and Private Member Functions

        #region Communication Stuff

        /// <summary>
        /// Gets the parent communication channel.
        /// </summary>
        /// <returns>The IFdtCommunication of the parent.</returns>
        private IFdtCommunication GetParentChannel()
        {
            IFdtCommunication parentChannel = null;

            // Returns null when there is no parent node, no object pointer, no IDtmChannel, or no
            // channel whose name matches m_ParentChannelName.
            if (m_ParentCommNode != null)
            {
                IAsyncResult asynResult;
                object parentObj = null;
                asynResult = m_ParentCommNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
                if (asynResult != null)
                {
                    parentObj = m_ParentCommNode.EndGetObjectPointer(asynResult);
                }
                if (parentObj != null)
                {
                    IDtmChannel dtmChannel = parentObj as IDtmChannel;
                    if (dtmChannel != null)
                    {
                        IFdtChannelCollection channelCollection = dtmChannel.GetChannels();
                        if (channelCollection != null && channelCollection.Count > 0)
                        {
                            foreach (IFdtChannel childChannel in channelCollection)
                            {
                                // The channel is matched by the path part that GetIFdtChannelName
                                // returns, compared case-sensitively with the caption of the
                                // communication node.
                                if (m_ParentChannelName == GetIFdtChannelName(childChannel))
                                {
                                    parentChannel = childChannel as IFdtCommunication;
                                    break;
                                }
                            }
                        }
                    }
                    // The object pointer is released here only on failure; on success the caller
                    // owns it and must release it after using the channel.
                    if (parentChannel == null)
                    {
                        m_ParentCommNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                    }
                }
            }

            return parentChannel;
        }

        /// <summary>
        /// Gets the IFdtChannel name.
        /// </summary>
        /// <param name="iFdtChannel">The IFdtChannel.</param>
        /// <returns>The IFdtChannel name.</returns>
        private string GetIFdtChannelName(IFdtChannel iFdtChannel)
        {
            string retValue = "";
            // The first "/"-separated segment is split off and the remainder of the path is taken
            // as the name. A null or empty path yields "", which matches an empty
            // m_ParentChannelName.
            string channelPath = iFdtChannel.GetChannelPath();
            if (!String.IsNullOrEmpty(channelPath))
            {
                string dtmIdPart = "";
                clsStringUtil.NextString(ref channelPath, "/", ref dtmIdPart, false);
                retValue = channelPath;
            }

            return retValue;
        }

        /// <summary>
        /// Reads the device tag and the slave address from the parameters of this component.
        /// </summary>
        /// <param name="parametersXml"></param>
        /// <param name="fdttag"></param>
        /// <param name="slaveaddress"></param>
        private void GetAddressData(string parametersXml, out string fdttag, out int slaveaddress)
        {
            clsXml xml = new clsXml();
            XmlElement node = null;
            // Defaults used when an element or attribute is missing: an empty tag and address 0.
            fdttag = "";
            slaveaddress = 0;

            xml.XmlStream = parametersXml;   //Caution: this will set the member Xml .
            node = xml.SelectSingleNode("x:FDT/x:DtmDevice") as XmlElement;
            if (node != null)
            {
                fdttag = clsXml.GetAttributeValue(node, "fdt:tag", "");
            }
            // SlaveAddress takes precedence; MasterSlaveBus/busAddress is only read when no
            // SlaveAddress element exists.
            node = xml.SelectSingleNode("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress") as XmlElement;
            if (node != null)
            {
                slaveaddress = clsXml.GetAttributeValue(node, "slaveAddress", 0);
                return;
            }
            node = xml.SelectSingleNode("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus") as XmlElement;
            if (node != null)
            {
                slaveaddress = clsXml.GetAttributeValue(node, "busAddress", 0);
            }
        }

        /// <summary>
        /// This method is used to send a request to the FDT masterproxy.
        /// </summary>
        /// <param name="request">The request in form of an xml stream.</param>
        protected bool TransactionRequest(string request)
        {
            bool retValue = false;
            Exception tmpEx = null;

            // The channel is requested before the invoke id is set, so a missing channel leaves
            // m_InvokeId unchanged and returns false without logging.
            IFdtCommunication parentChannel = GetParentChannel();
            if (parentChannel != null)
            {
                lock (m_LockObj)
                {
                    // A fresh upper-case GUID without braces identifies this request; the response
                    // handlers accept only a reply whose id equals it.
                    m_InvokeId = clsGuid.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                }
                try
                {
                    retValue = clsFdtCall.TransactionRequest(m_ParentCommNode, parentChannel, m_InvokeId, request);
                }
                catch (Exception ex)
                {
                    tmpEx = ex;
                    retValue = false;
                }
                if (!retValue)
                {
                    string message = "";
                    if (tmpEx != null)
                    {
                        message = tmpEx.Message;
                    }
                    else if (clsFdtCall.LastError != "")
                    {
                        message = clsFdtCall.LastError;
                    }
                    else
                    {
                        message = "TransactionRequest returned false";
                    }
                    PWDebug.ShowData(ProjectNode, PWEnumDebugFlags.ERROR, "TransactionRequest could not be started.\n\nError: " + message + "\n\n" + request);
                    // Clearing the id makes any late reply count as stale and lets
                    // DoCancelDiagnosisUpdate skip the abort.
                    lock (m_LockObj)
                    {
                        m_InvokeId = "";
                    }
                }
                // Releases the pointer GetParentChannel left held on success, whether or not the
                // request was sent.
                m_ParentCommNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
            }

            if (tmpEx != null)
            {
                // Rethrown only after logging and releasing the pointer, so callers still see the
                // original failure.
                throw tmpEx;
            }

            return retValue;
        }

        /// <summary>
        /// This method is used to send a disconnect request to the FDT masterproxy.
        /// </summary>
        protected bool DisconnectRequest()
        {
            bool retValue = false;
            Exception tmpEx = null;

            IFdtCommunication parentChannel = GetParentChannel();
            if (parentChannel != null)
            {
                string request = "";
                lock (m_LockObj)
                {
                    m_InvokeId = clsGuid.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                }
                try
                {
                    // Uses the reference stored by the last connect response; if none was stored
                    // the message carries an empty reference.
                    request = this.CreateProtocolSpecificDisconnectRequest(m_CommunicationReference);
                    retValue = clsFdtCall.DisconnectRequest(m_ParentCommNode, parentChannel, m_InvokeId, request);
                }
                catch (Exception ex)
                {
                    tmpEx = ex;
                    retValue = false;
                }
                if (!retValue)
                {
                    string message = "";
                    if (tmpEx != null)
                    {
                        message = tmpEx.Message;
                    }
                    else if (clsFdtCall.LastError != "")
                    {
                        message = clsFdtCall.LastError;
                    }
                    else
                    {
                        message = "DisconnectRequest returned false";
                    }
                    PWDebug.ShowData(ProjectNode, PWEnumDebugFlags.ERROR, "DisconnectRequest could not be started.\n\nError: " + message + "\n\n" + request);
                    lock (m_LockObj)
                    {
                        m_InvokeId = "";
                    }
                }
                // Releases the pointer held by GetParentChannel, as in TransactionRequest.
                m_ParentCommNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
            }

            if (tmpEx != null)
            {
                throw tmpEx;
            }

            return retValue;
        }

        /// <summary>
        /// The communication reference.
        /// </summary>
        protected string CommunicationReference
        {
            get { return m_CommunicationReference; }
        }

        #endregion Communication Stuff

        /// <summary>
        /// Starts the diagnosis of a device by sending a connect request over the
        /// parent communication channel. The method returns immediately; the result
        /// arrives asynchronously through the communication events. If the request
        /// cannot be started, the update is finished at once.
        /// </summary>
        protected override void DoStartDiagnosisUpdate()
        {
            Exception tmpEx = null;

            bool retValue = false;
            try
            {
                PWDebug.TraceIn();

                if (m_ParentCommNode != null)
                {
                    try
                    {
                        IAsyncResult asynResult;
                        object ProjectNodeObj = null;
                        // This node's own object pointer is needed to read its FDT parameters; it
                        // is released at the end of this block.
                        asynResult = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
                        if (asynResult != null)
                        {
                            ProjectNodeObj = ProjectNode.EndGetObjectPointer(asynResult);
                        }
                        if (ProjectNodeObj != null)
                        {
                            try
                            {
                                IDtmParameter dtmParameter = ProjectNodeObj as IDtmParameter;

                                IFdtCommunication parentChannel = null;

                                // Get parameters of this component and its 
                                // related devices and subdevices.
                                string param = "";
                                string fdttag = "";
                                int slaveaddress = 0;
                                if (dtmParameter != null)
                                {
                                    param = clsFdtCall.GetParameters(ProjectNode, dtmParameter, "FDT");
                                }
                                // Without parameters the connect request still goes out, with an
                                // empty tag and address 0.
                                if (param != "")
                                {
                                    //param contains the BranchData, no other parameters.
                                    GetAddressData(param, out fdttag, out slaveaddress);
                                }

                                parentChannel = GetParentChannel();
                                if (parentChannel != null)
                                {
                                    lock (m_LockObj)
                                    {
                                        m_InvokeId = clsGuid.RemoveBraces(clsGuid.GetGuid(false)).ToUpper();
                                    }
                                    try
                                    {
                                        retValue = clsFdtCall.ConnectRequest(m_ParentCommNode, parentChannel, this,
                                         m_InvokeId, ProtocolId, CreateProtocolSpecificConnectRequest(fdttag, slaveaddress));
                                    }
                                    catch (Exception ex)
                                    {
                                        tmpEx = ex;
                                        retValue = false;
                                    }
                                    // A failed start leaves no request pending, so no response is
                                    // expected for this id.
                                    if (!retValue)
                                    {
                                        lock (m_LockObj)
                                        {
                                            m_InvokeId = "";
                                        }
                                    }
                                    // Now we can release the parent node reference on Projecttree server
                                    m_ParentCommNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                                }
                            }
                            catch (Exception ex)
                            {
                                tmpEx = ex;
                            }
                            ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                        }
                    }
                    catch (Exception ex)
                    {
                        tmpEx = ex;
                    }
                }
                // When nothing was sent, because of an error, a missing parent node or a missing
                // channel, the update is finished here; otherwise one of the response events
                // finishes it.
                if (tmpEx != null || !retValue)
                {
                    this.FinishDiagnosisUpdate(null, tmpEx);
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Cancels a running diagnosis by sending an abort over the parent
        /// communication channel if a request is still pending.
        /// </summary>
        protected override void DoCancelDiagnosisUpdate()
        {
            try
            {
                PWDebug.TraceIn();

                if (this.m_ParentCommNode != null)
                {
                    string invokeId = "";
                    lock (m_LockObj)
                    {
                        // The id is read and cleared in one lock so that a response arriving at
                        // the same moment is treated as stale and cannot finish the update as
                        // well.
                        invokeId = this.m_InvokeId;
                        this.m_InvokeId = "";
                    }
                    // An abort is only sent while a request is pending; an empty id means nothing
                    // is outstanding.
                    if (invokeId != "")
                    {
                        IFdtCommunication parentChannel = GetParentChannel();
                        if (parentChannel != null)
                        {
                            clsFdtCall.Abort(this.m_ParentCommNode, parentChannel, this.CreateProtocolSpecificAbort(this.m_CommunicationReference));
                            m_ParentCommNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                        }
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Reads the communicationReference from the provided ConnectResponse.
        /// </summary>
        /// <param name="connectResponseXml">The ConnectResponse message.</param>
        /// <returns>Returns the communication reference.</returns>
        protected virtual string GetCommunicationReference(string connectResponseXml)
        {
            string retValue = "";
            clsXml xml = new clsXml();
            XmlElement node = null;

            xml.XmlStream = connectResponseXml;
            node = xml.SelectSingleNode("x:FDT/x:ConnectResponse") as XmlElement;
            retValue = clsXml.GetAttributeValue(node, "communicationReference", "");

            return retValue;
        }

        #endregion Public and Private Member Functions

        #region IFdtCommunicationEvents Members

        void IFdtCommunicationEvents.OnAbort(string communicationReference)
        {
            try
            {
                PWDebug.TraceIn();
                lock (m_LockObj)
                {
                    // Any pending request is dropped, so a reply that arrives after the abort is
                    // rejected by the id check.
                    m_InvokeId = "";
                }

                // Cancel this node.
                this.CancelDiagnosisUpdate(new QuaneVelExceptionActionCancelled("Abort from communication received."));

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        void IFdtCommunicationEvents.OnConnectResponse(string invokeId, string response)
        {
            try
            {
                PWDebug.TraceIn();

                bool invokeIdOK = false;
                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "INVOKEID=" + invokeId);
                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "RESPONSE=" + response);

                lock (m_LockObj)
                {
                    // Only the reply to the current request is handled; the id is cleared at once
                    // so that a duplicate reply is rejected.
                    if (m_InvokeId == invokeId)
                    {
                        invokeIdOK = true;
                        m_InvokeId = "";
                    }
                }
                if (!invokeIdOK)
                {
                    // m_InvokeId may already be empty here, so the logged current id can be blank.
                    PWDebug.ShowData(PWID.Enumerations.PWEnumDebugFlags.ERROR,
                        string.Format("Error in IFdtCommunicationEvents.OnConnectResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!", ProjectNode.Caption, m_InvokeId));
                }
                // If the action was already cancelled, do nothing.
                else if (Cancel)
                {
                    PWDebug.ShowData(PWID.Enumerations.PWEnumDebugFlags.ERROR,
                        string.Format("Error in IFdtCommunicationEvents.OnConnectResponse of DTM '{0}'. Action already cancelled)!", ProjectNode.Caption));
                }
                else
                {
                    // Handle the response.
                    bool finish = false;
                    Exception tmpEx = null;
                    try
                    {
                        // An empty response or a missing communicationReference leaves finish
                        // false and ends the update without data or exception.
                        if (!String.IsNullOrEmpty(response))
                        {
                            m_CommunicationReference = GetCommunicationReference(response);
                            if (!String.IsNullOrEmpty(m_CommunicationReference))
                            {
                                // The subclass returns true when it has started the next step;
                                // that step then becomes responsible for finishing the update.
                                finish = this.OnConnectResponse(response, m_CommunicationReference);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        tmpEx = ex;
                        finish = false;
                    }
                    if (!finish || tmpEx != null)
                    {
                        this.FinishDiagnosisUpdate(null, tmpEx);
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        void IFdtCommunicationEvents.OnDisconnectResponse(string invokeId, string response)
        {
            try
            {
                PWDebug.TraceIn();

                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "INVOKEID=" + invokeId);
                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "RESPONSE=" + response);

                lock (m_LockObj)
                {
                    // No state change beyond clearing the id; the update has already been finished
                    // when the disconnect was sent.
                    if (m_InvokeId == invokeId)
                    {
                        m_InvokeId = "";
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        void IFdtCommunicationEvents.OnTransactionResponse(string invokeId, string response)
        {
            try
            {
                PWDebug.TraceIn();

                bool invokeIdOK = false;
                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "INVOKEID=" + invokeId);
                PWDebug.ShowData(PWEnumDebugFlags.NORMAL, "RESPONSE=" + response);

                lock (m_LockObj)
                {
                    if (m_InvokeId == invokeId)
                    {
                        invokeIdOK = true;
                        m_InvokeId = "";
                    }
                }
                if (!invokeIdOK)
                {
                    PWDebug.ShowData(PWID.Enumerations.PWEnumDebugFlags.ERROR,
                        string.Format("Error in IFdtCommunicationEvents.OnTransactionResponse of DTM '{0}'. Response invoke id does not equal to current request id({1})!", ProjectNode.Caption, m_InvokeId));
                }
                // If the action was already cancelled, do nothing.
                else if (Cancel)
                {
                    PWDebug.ShowData(PWID.Enumerations.PWEnumDebugFlags.ERROR,
                        string.Format("Error in IFdtCommunicationEvents.OnTransactionResponse of DTM '{0}'. Action already cancelled)!", ProjectNode.Caption));
                }
                else
                {
                    // Handle the response.
                    bool finish = false;
                    Exception tmpEx = null;
                    try
                    {
                        // An empty response ends the update with no data.
                        if (!String.IsNullOrEmpty(response))
                        {
                            finish = this.OnTransactionResponse(response);
                        }
                    }
                    catch (Exception ex)
                    {
                        tmpEx = ex;
                        finish = false;
                    }
                    if (!finish || tmpEx != null)
                    {
                        this.FinishDiagnosisUpdate(null, tmpEx);
                    }
                }

                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        #endregion IFdtCommunicationEvents Members
    }
}
