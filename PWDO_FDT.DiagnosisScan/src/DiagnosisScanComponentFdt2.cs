/*
 * Reads a device's status through its FDT DTM and reports it as a diagnosis item via the base
 * class's pending request. DoStartDiagnosisUpdate gets the DTM object pointer from the project
 * node, starts BeginReadDeviceStatus and keeps the handle in m_ArGetDeviceStatus.
 * DeviceData_GetDeviceStatus then ends that read, maps the status flag to a diagnosis state and
 * calls FinishDiagnosisUpdate. Cancelling clears the stored handle, so a late callback is ignored.
 * The XML helpers build item read requests and parse the diagnosis state and timestamp out of DTM
 * item documents.
 */
using System;
using System.Text;
using System.Xml;
using Fdt.Dtm;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.Interfaces;
using PWUtil5;

namespace PWDO_FDT.DiagnosisScan
{
    public class DiagnosisScanComponentFdt2 : DiagnosisScanComponentBase
    {
        /// <summary>
        /// Guards m_ArGetDeviceStatus, which is shared by the starting thread, the read callback
        /// and cancellation.
        /// </summary>
        object m_LockObj = new object();
        /// <summary>
        /// Handle of the read in flight. It is null when no read is running and after a cancel.
        /// </summary>
        IAsyncResult m_ArGetDeviceStatus;
        /// <summary>
        /// True only when the node accepted this object as a callback observer. It stays false if
        /// the begin call returns null or the end call throws.
        /// </summary>
        bool m_Initialized;

        /// <summary>
        /// Registration is made synchronous by ending the begin call at once. A failure is logged
        /// and does not stop construction.
        /// </summary>
        public DiagnosisScanComponentFdt2(IQuaneVelProjectNode node)
            : base(node)
        {
            // update of diag when dtm sends scan request

            IAsyncResult result = ProjectNode.BeginAddObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);

            if (result != null)
            {
                try
                {
                    m_Initialized = ProjectNode.EndAddObjectCallbackObserver(result);
                }
                catch (Exception ex)
                {
                    m_Initialized = false;
                    PWDebug.ShowData(this, 1, "Init Exception: " + ex.Message);
                }
            }
        }

        /// <summary>
        /// The observer is removed before base.Dispose because the base nulls the node reference.
        /// Only the begin call is made, so the removal's result is not awaited.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing && (ProjectNode != null))
            {
                //Remove Scan arrived callback observer
                ProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(false), this, null, null);
            }

            m_Initialized = false;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Builds a request selecting a single item whose id comes from the info node's fdt:id
        /// attribute, with "" passed as the fallback value.
        /// </summary>
        private string CreateReadRequestXml(XmlNode infonode)
        {
            StringBuilder sb = new StringBuilder();
            string sId = clsXml.GetAttributeValue(infonode as XmlElement, "fdt:id", "");

            sb.Append("<?xml version=\"1.0\"?>");
            sb.Append("<FDT xmlns=\"x-schema:DTMItemListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">");
            sb.Append("<DtmItemSelectionList>");
            sb.Append(String.Format("<DtmItemSelection fdt:id=\"{0}\"/>", sId));
            sb.Append("</DtmItemSelectionList>");
            sb.Append("</FDT>");

            return sb.ToString();
        }

        /// <summary>
        /// Returns the first DtmItemInfo whose SemanticInformation has semanticId "DeviceState" and
        /// applicationDomain "QuaneVel", or null. The flags are only ever set true inside the loop,
        /// so callers must initialise them; a DeviceState item in another domain sets only the
        /// first flag.
        /// </summary>
        private XmlNode GetDiagnosisDtmItemInfoNode(clsXml quanevelXmlDoc, ref bool semanticIdEqualsDeviceState, ref bool applicationDomainEqualsQuanevel)
        {
            XmlNode DiagnosisDtmItemInfoNode = null;
            XmlNode DtmItemInfoList = quanevelXmlDoc.SelectSingleNode("x:FDT/x:DtmItemInfoList");
            if (DtmItemInfoList != null)
            {
                XmlNodeList lst = DtmItemInfoList.ChildNodes;
                foreach (XmlNode dtmItemInfoNode in lst)
                {
                    XmlElement semanticInformation = dtmItemInfoNode.SelectSingleNode("fdt:SemanticInformation", quanevelXmlDoc.NamespaceManager) as XmlElement;
                    string semanticId = clsXml.GetAttributeValue(semanticInformation, "semanticId", "");

                    if (semanticId == "DeviceState")
                    {
                        semanticIdEqualsDeviceState = true;
                        //Found a node with semanticId equals "DeviceState"
                        string applicationDomain = clsXml.GetAttributeValue(semanticInformation, "applicationDomain", "");

                        // A DeviceState item in another domain is skipped and the loop goes on, so
                        // a later item in the QuaneVel domain can still be returned.
                        if ((applicationDomain != null) && (applicationDomain == "QuaneVel"))
                        {
                            applicationDomainEqualsQuanevel = true;
                            //another node with applicationDomain equals QuaneVel
                            DiagnosisDtmItemInfoNode = dtmItemInfoNode;
                            break;
                        }
                    }
                }
            }
            else
            {
                // A missing list forces both flags false. When the list exists but holds no match,
                // the flags keep whatever the caller set.
                semanticIdEqualsDeviceState = false;
                applicationDomainEqualsQuanevel = false;
            }

            return DiagnosisDtmItemInfoNode;
        }

        /// <summary>
        /// Maps the item's fdt:Variant/fdt:NumberData number to a diagnosis state. Without a
        /// number, an fdt:CommunicationError under x:ItemError makes the call return Unknown and
        /// put the error text in communicationErrorText. Any other shape throws.
        /// </summary>
        private QuaneVelEnumProjectNodeDiagnosisState GetDiagnosisState(XmlNode dtmItemNode, XmlNamespaceManager namespaceManager, out string communicationErrorText)
        { 
            QuaneVelEnumProjectNodeDiagnosisState eState = QuaneVelEnumProjectNodeDiagnosisState.Unknown;
            communicationErrorText = "";

            XmlElement numberDataNode = dtmItemNode.SelectSingleNode("fdt:Variant/fdt:NumberData", namespaceManager) as XmlElement;
            if (numberDataNode != null)
            {
                //State of ProjectNode has changed
                int nDeviceStatus = clsXml.GetAttributeValue(numberDataNode, "number", 0);
                // Each case turns an integer equal to one enum member's value back into that
                // member. An integer that matches none of the listed members throws, naming the
                // DTM caption.
                switch (nDeviceStatus)
                {
                    case (int)QuaneVelEnumProjectNodeDiagnosisState.Failure:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.Failure;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.OK:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.OK;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.Unknown:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.Unknown;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.OutOfService:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.OutOfService;
                        break;

                    case (int)QuaneVelEnumProjectNodeDiagnosisState.Undefined:
                        eState = QuaneVelEnumProjectNodeDiagnosisState.Undefined;
                        break;

                    default:
                        string sError = String.Format("Response error in diagnosis read response of DTM '{0}': Received diagnosis state '{1}'is not valid!",
                            ProjectNode.Caption, nDeviceStatus.ToString());
                        throw new QuaneVelException(sError);
                }
            }
            else
            {
                //response error?
                string sError = String.Format("Error in response xml of OnReadResponse of DTM '{0}'.", ProjectNode.Caption);

                XmlNode itemErrorNode = dtmItemNode.SelectSingleNode("x:ItemError", namespaceManager);
                if (itemErrorNode != null)
                {
                    XmlElement communicationErrorNode = itemErrorNode.SelectSingleNode("fdt:CommunicationError", namespaceManager) as XmlElement;
                    if (communicationErrorNode != null)
                    {
                        // The text always starts with sError, so it is non-empty even when the
                        // communicationError attribute is empty, and the check below does not
                        // throw.
                        communicationErrorText = sError + " Communication error occurred: " + clsXml.GetAttributeValue(communicationErrorNode, "communicationError", "");
                    }
                }
                
                // if no communication error, throw exception
                eState = QuaneVelEnumProjectNodeDiagnosisState.Unknown;
                // The text is still empty here only when ItemError or its CommunicationError child
                // is missing.
                if (String.IsNullOrEmpty(communicationErrorText))
                {
                    throw new QuaneVelException(sError);
                }
            }

            return eState;
        }

        /// <summary>
        /// Reads x:TimeStamp's fdt:time using the current culture's date format. A missing node
        /// throws QuaneVelException. An empty or unparsable time string makes DateTime.Parse throw
        /// FormatException.
        /// </summary>
        private System.DateTime GetUpdateTimeStamp(System.Xml.XmlNode dtmItemNode, System.Xml.XmlNamespaceManager xmlNamespaceManager)
        {
            DateTime dDateTime = DateTime.MinValue;
            XmlElement timeStamp = dtmItemNode.SelectSingleNode("x:TimeStamp", xmlNamespaceManager) as XmlElement;
            if (timeStamp != null)
            {
                string timeBuffer = clsXml.GetAttributeValue(timeStamp, "fdt:time", "");
                dDateTime = DateTime.Parse(timeBuffer, System.Globalization.DateTimeFormatInfo.CurrentInfo);
            }
            else
            {
                string sError = String.Format("Node 'TimeStamp' not found in OnReadResponse xml of '{0}' of DTM '{1}'", GetType().FullName, ProjectNode.Caption);
                throw new QuaneVelException(sError);
            }

            return dDateTime;
        }
 
        /// <summary>
        /// Called by StartDiagnosisUpdate once the request slot is claimed. It completes the
        /// request itself only when the read could not be started; otherwise
        /// DeviceData_GetDeviceStatus completes it. Anything escaping the outer try is logged and
        /// not rethrown.
        /// </summary>
        protected override void DoStartDiagnosisUpdate()
        {
            try
            {
                PWDebug.TraceIn();
                Exception exception = null;
                bool bExecute = false;

                object objectPointer = null;
                try
                {
                    IAsyncResult result = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
                    if(result != null)
                    {
                        objectPointer = ProjectNode.EndGetObjectPointer(result);
                    }

                    if (objectPointer != null)
                    {
                        try
                        {
                            // A pointer that is not an IDtm, or a DTM without online operations,
                            // is only logged. bExecute then stays false and the request is
                            // completed below with neither item nor exception.
                            Fdt.Dtm.IDtm dtm = objectPointer as Fdt.Dtm.IDtm;
                            if (dtm != null)
                            {
                                IOnlineOperation onlineOperation = dtm.OnlineOperations;
                                if (onlineOperation != null)
                                {
                                    lock (m_LockObj)
                                    {
                                        // The handle is stored under m_LockObj. The callback
                                        // compares the handle it receives against this field and
                                        // goes on only when they match.
                                        m_ArGetDeviceStatus = onlineOperation.BeginReadDeviceStatus(null, new AsyncCallback(DeviceData_GetDeviceStatus), null);
                                        bExecute = (m_ArGetDeviceStatus != null);
                                    }
                                }
                                else
                                {
                                    PWDebug.ShowData(this.ProjectNode, 1, "Dtm does not support IOnlineOperation");
                                }
                            }
                            else
                            {
                                PWDebug.ShowData(this.ProjectNode, 1, "Dtm does not support IDtm");
                            }
                        }
                        catch (Exception exc)
                        {
                            exception = exc;
                        }
                        //ReleaseObjectPointer() will be called below
                    }
                }
                catch (Exception ex)
                {
                    exception = ex;
                }

                // The pointer is released whenever one was obtained, whether or not the read
                // started. Only the begin call is made.
                if (objectPointer != null)
                {
                    try
                    {
                        ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                    }
                    catch (Exception exc)
                    {
                        PWDebug.ShowData(this, 1, "ReleaseObjectPointer Error: " + exc.Message);
                    }
                }

                // Example: the IDtm cast fails, so exception is null and bExecute is false.
                // FinishDiagnosisUpdate(null, null) then completes the pending result with a null
                // item.
                if ((exception != null) || (bExecute == false))
                {
                    if (exception != null)
                    {
                        PWDebug.ShowData(this.ProjectNode, 1, "DiagnosisScanComponentFdt2 Exception: " + exception.Message);
                    }

                    this.FinishDiagnosisUpdate(null, exception);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Only clears the handle and does not end the read. When the read's callback arrives, the
        /// reference check fails and the callback returns without touching the request. The base
        /// class then completes the request as cancelled.
        /// </summary>
        protected override void DoCancelDiagnosisUpdate()
        {
            try
            {
                PWDebug.TraceIn() ;
                lock (m_LockObj)
                {   
                    m_ArGetDeviceStatus = null;
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        /// <summary>
        /// Runs when the DTM finishes the read. It goes on only if the handle is still the stored
        /// one, and clears it under the lock so a cancel and a repeated callback cannot both
        /// proceed.
        /// </summary>
        private void DeviceData_GetDeviceStatus(IAsyncResult result)
        {
            try
            {
                PWDebug.TraceIn();

                IAsyncResult arTemp = null;
                lock (this.m_LockObj)
                {
                    if (object.ReferenceEquals(this.m_ArGetDeviceStatus, result))
                    {
                        arTemp = result;
                        this.m_ArGetDeviceStatus = null;
                    }
                }

                if (arTemp != null)
                {
                    Exception ex = null;
                    QuaneVelDiagnosisDataItem item = null;

                    object objectPointer = null;
                    try
                    {
                        // The pointer obtained at start has already been released, so it is
                        // fetched again to reach EndReadDeviceStatus.
                        IAsyncResult res = ProjectNode.BeginGetObjectPointer(clsGuid.GetGuid(false), null, null);
                        if (res != null)
                        {
                            objectPointer = ProjectNode.EndGetObjectPointer(res);
                        }

                        if (objectPointer != null)
                        {
                            IDtm dtm = objectPointer as IDtm;

                            if (dtm != null)
                            {
                                try
                                {
                                    IOnlineOperation onlineOperation = dtm.OnlineOperations;
                                    if (onlineOperation != null)
                                    {
                                        // If the status is null or the DTM has no online
                                        // operations, item and ex both stay null and the request
                                        // completes with a null item.
                                        DeviceStatus deviceStatus = onlineOperation.EndReadDeviceStatus(arTemp);

                                        if (deviceStatus != null)
                                        {
                                            // A status flag that none of the cases covers leaves
                                            // the state Undefined.
                                            QuaneVelEnumProjectNodeDiagnosisState state = QuaneVelEnumProjectNodeDiagnosisState.Undefined;

                                            switch (deviceStatus.StatusFlag)
                                            {
                                                case StatusFlag.Failure:
                                                    state = QuaneVelEnumProjectNodeDiagnosisState.Failure;
                                                    break;
                                                case StatusFlag.FunctionCheck:
                                                    state = QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck;
                                                    break;
                                                case StatusFlag.MaintenanceRequired:
                                                    state = QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired;
                                                    break;
                                                case StatusFlag.Ok:
                                                    state = QuaneVelEnumProjectNodeDiagnosisState.OK;
                                                    break;
                                                case StatusFlag.OutOfService:
                                                    state = QuaneVelEnumProjectNodeDiagnosisState.OutOfService;
                                                    break;
                                            }

                                            // The timestamp is the local time at which this
                                            // callback runs, not a time reported by the device.
                                            item = new QuaneVelDiagnosisDataItem(ProjectNode, state, System.DateTime.Now);
                                        }
                                    }
                                }
                                catch (Exception exc)
                                {
                                    ex = exc;
                                }
                            }
                        }
                    }
                    catch (Exception exc)
                    {
                        ex = exc;
                    }

                    if (objectPointer != null)
                    {
                        try
                        {
                            ProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                        }
                        catch (Exception exc)
                        {
                            PWDebug.ShowData(this, 1, "ReleaseObjectPointer Error: " + exc.Message);
                        }
                    }

                    if (ex != null)
                    {
                        PWDebug.ShowData(this.ProjectNode, 1, "DeviceData_GetDataInfoCallback Exception: " + ex.Message);
                    }

                    // If a cancel cleared the request after the handle check, the base class finds
                    // nothing pending and drops this outcome.
                    this.FinishDiagnosisUpdate(item, ex);
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                // Errors are logged only and never propagate back into the DTM's callback
                // invocation.
                PWDebug.ShowException(ex);
            }
        }
    }
}
