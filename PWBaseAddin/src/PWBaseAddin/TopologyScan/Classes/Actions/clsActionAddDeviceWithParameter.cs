/*
 * Adds one catalogue device under a parent project node, then applies scanned identity data to it
 * through the steps Add, SetData and Upload. Add runs clsActionAddDevice and resumes in
 * AddDevice_StateChanged. SetData writes the tag name and bus address synchronously. Upload runs
 * clsActionUploadNodeWithConnect only for managed devices and only without hardware
 * identification. From start until a terminal state, the UI kernel's show-window events are
 * handled so DTM windows are cancelled. hardwareident decides whether an address that cannot be
 * written ends the action with DONEERROR, or with DONESUCCESS plus a clsIssueSetAddress issue.
 */
using System;
using System.Linq;
using System.Text;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.ActionClasses;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWUtil5;
using PWID.Interfaces;
using PWID.Exceptions;
using PWID.EventArgs;
using PWID.Enumerations;
using Jigfdt.Fdt100;

using PWBaseAddin.TopologyScan.Interfaces;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    public class clsActionAddDeviceWithParameter : clsBaseAction
    {
        /// <summary>
        /// Steps in the order StateMachine walks them; each finished step sets m_State and calls
        /// StateMachine again.
        /// </summary>
        private enum enumAddState
        {
            Add,
            SetData,
            Upload,
            Done
        }

        private enumAddState m_State;
        private clsTopologyNode m_Node;
        /// <summary>
        /// Node the device is added under; for address writes, a Gateway parent passes the work to
        /// its first parent, while any other node type handles it itself.
        /// </summary>
        private IQuaneVelProjectNode m_ParentProjectNode;
        /// <summary>
        /// Set only when clsActionAddDevice succeeds, so NewDevice stays null after a failed add.
        /// </summary>
        private IQuaneVelProjectNode m_NewProjectNode;
        private IQuaneVelCatalogueNode m_CatalogueNode;
        /// <summary>
        /// Created only when the address could not be written and m_HardwareIdent is false.
        /// </summary>
        private clsIssueBase m_NewNodeIssue;
        private clsSemanticIdList m_SemanticIdList;
        /// <summary>
        /// True for hardware identification: an address failure then fails the action, and the
        /// upload step is always skipped.
        /// </summary>
        private bool m_HardwareIdent;
        /// <summary>
        /// Whether the show-window handlers are attached, so that SetState and Dispose detach them
        /// at most once.
        /// </summary>
        private bool m_UIEventsSet;

        /// <summary>
        /// Passed to clsActionAddDevice; the shorter constructor sets it to true.
        /// </summary>
        private bool m_AddDeviceVerbose = true;
        public clsActionAddDeviceWithParameter(clsPWBaseAddin addin,
                                                clsTopologyNode node,
                                                IQuaneVelProjectNode parentprjnode,
                                                IQuaneVelCatalogueNode catnode,
                                                clsSemanticIdList idlist,
                                                bool hardwareident,
                                                bool adddeviceverbose)
            : base (addin)
        {
            m_Node = node;

            m_ParentProjectNode = parentprjnode;
            m_CatalogueNode = catnode;
            m_SemanticIdList = idlist;
            m_HardwareIdent = hardwareident;
            m_AddDeviceVerbose = adddeviceverbose;
        }

        public clsActionAddDeviceWithParameter(clsPWBaseAddin addin,
                                                clsTopologyNode node,
                                                IQuaneVelProjectNode parentprjnode,
                                                IQuaneVelCatalogueNode catnode,
                                                clsSemanticIdList idlist,
                                                bool hardwareident)
            : this (addin, node, parentprjnode, catnode, idlist, hardwareident, true)
        {
        }

        protected override bool Dispose(bool disposing)
        {
            // Detaches the UI handlers if no terminal state has done so.
            if (disposing) {
                ResetUIEvents();
            }
            m_Node = null;
            m_NewProjectNode = null;
            m_NewNodeIssue = null;
            m_ParentProjectNode = null;
            m_CatalogueNode = null;
            m_SemanticIdList = null;


            return base.Dispose(disposing);
        }

        protected override void DoStartAction ()
        {
            IQuaneVelUIKernel uikernel;

            uikernel = Addin.UIKernel;
            // Without a UI kernel no handlers are attached and m_UIEventsSet stays false, making
            // ResetUIEvents do nothing.
            if (uikernel != null) {
                uikernel.ShowWindowValidEvent += UI_ShowWindowValidEvent;
                // Modal and modeless show requests share one handler.
                uikernel.ShowModalWindowValidEvent += UI_ShowWindowValidEvent;
                m_UIEventsSet = true;
            }

            m_State = enumAddState.Add;
            StateMachine ();
        }

        public IQuaneVelProjectNode NewDevice
        {
            get { return m_NewProjectNode; }
        }
        public clsIssueBase NewNodeIssue
        {
            get { return m_NewNodeIssue; }
        }

        public IQuaneVelCatalogueNode CatalogueNode
        {
            get { return m_CatalogueNode; }
        }
        
        protected override void SetState(enumActionState state)
        {
            // Any state ordered at or after DONESUCCESS counts as finished, so window suppression
            // ends before base.SetState runs.
            if (state >= enumActionState.DONESUCCESS
                && m_UIEventsSet)
            {
                ResetUIEvents();
            }

            base.SetState (state);
        }

        private void ResetUIEvents()
        {
            IQuaneVelUIKernel uikernel;

            if (m_UIEventsSet) {
                // Cleared first so a later call from Dispose does nothing.
                m_UIEventsSet = false;
                if (Addin != null) {
                    uikernel = Addin.UIKernel;
                    if (uikernel != null) {
                        uikernel.ShowWindowValidEvent -= UI_ShowWindowValidEvent;
                        uikernel.ShowModalWindowValidEvent -= UI_ShowWindowValidEvent;
                    }
                }
            }
        }


        private void StateMachine ()
        {
            switch (m_State) {
                case enumAddState.Add:
                    {
                        clsActionAddDevice actionadd;

         

                        // Its result arrives in AddDevice_StateChanged, which moves on to SetData
                        // or fails this action.
                        actionadd = new clsActionAddDevice(Addin, m_ParentProjectNode, m_CatalogueNode, false, m_AddDeviceVerbose);

                        // Subscribed before StartAction, since the child may finish inside that
                        // call.
                        actionadd.StateChanged += AddDevice_StateChanged;
                        actionadd.StartAction();

                        break;
                    }
               case enumAddState.SetData:
                    StateMachine_SetData();
                    break;
                case enumAddState.Upload:
                    // Upload runs only for catalogue devices that support the managed use case and
                    // only without hardware identification; any other device ends successfully
                    // here.
                    if (!m_HardwareIdent && m_CatalogueNode.UseCaseSupported(QuaneVelEnumDeviceUseCase.managed)) {
                        clsActionUploadNodeWithConnect action = new clsActionUploadNodeWithConnect(Addin, m_NewProjectNode);
                        action.StateChanged += UploadNodeWithConnect_StateChanged;
                        action.StartAction();
                    } else {
                        SetState (enumActionState.DONESUCCESS);
                    }

                    break;
            }
        }
        /// <summary>
        /// Writes the tag name, then the bus address, leaving ret to say whether the address was
        /// written; ret is true when the list has no address entry or an empty one. With
        /// DeviceAddress set, the address goes to the parent's SetChildAddress; otherwise it goes
        /// through the master channel's sub-topology as an FDT device list. Only the sub-topology
        /// route sets finished, so in every other case, including after SetChildAddress, the
        /// address is also written into the new device's own FDT parameters. Every Begin call here
        /// is directly followed by its End call, so the step completes before the state decision at
        /// the end.
        /// </summary>
        private void StateMachine_SetData()
        {
            clsSemanticId semid = null;

            bool ret = false;
            // Holds the address text only on the sub-topology route, where it fills the %s of the
            // hardware-ident error message; on other routes it stays empty.
            string str = "";

            // An empty tag value is not written, and a null IAsyncResult skips EndSetTagname.
            semid = m_SemanticIdList.GetItem(enumSemanticId.IdDeviceTag);
            if (semid != null) {
                if (semid.Value != "") {
                    IAsyncResult result = m_NewProjectNode.BeginSetTagname (clsGuid.GetGuid (false), semid.Value, null, null);
                    if (result != null) {
                        m_NewProjectNode.EndSetTagname (result);
                    }
                }
            }

            semid = m_SemanticIdList.GetItem(enumSemanticId.IdAddress);
            if (semid != null) {
                if (semid.Value != "") {
                    bool finished = false;

                    if (m_ParentProjectNode != null) {
                        if (m_SemanticIdList.DeviceAddress != null) {
                            IQuaneVelProjectNode parent = null;
                            string masterName = "";

                            // A Gateway parent names the master with its own caption and forwards
                            // the call to its first parent; any other parent names it with its
                            // first child's caption. Parents or Children must therefore hold at
                            // least one entry.
                            if (m_ParentProjectNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway) {
                                masterName = m_ParentProjectNode.Caption;
                                parent = m_ParentProjectNode.Parents[0];
                            } else {
                                masterName = m_ParentProjectNode.Children[0].Caption;
                                parent = m_ParentProjectNode;
                            }

                            Fdt.FdtList<Fdt.Communication.DeviceAddressInfo> list;

                            list = new Fdt.FdtList<Fdt.Communication.DeviceAddressInfo>();
                        
                            // The new node's Id must parse as a Guid; the Guid constructor throws
                            // a FormatException otherwise, outside the try below.
                            Fdt.Communication.DeviceAddressInfo info = new Fdt.Communication.DeviceAddressInfo (new Guid (m_NewProjectNode.Id));
                            info.Address = m_SemanticIdList.DeviceAddress;
                            info.ProtocolId = m_SemanticIdList.DeviceAddressProtocolId;
                            list.Add (info);

                            IAsyncResult resultadr;
                            resultadr = parent.BeginSetChildAddress (m_NewProjectNode.Id, list,  null, null);
                            if (resultadr != null) {
                                try {
                                    ret = parent.EndSetChildAddress (resultadr);
                                    // A false result records a user-cancel exception unless one is
                                    // already set, and leaves ret false for the decision at the
                                    // end.
                                    if (!ret) {
                                        if (Exception == null) {
                                            SetException(new QuaneVelExceptionUserCancel("Error set device address: SetChildAddress returned false"));
                                        }
                                    }
                                } catch (Exception ex) {
                                    SetException (ex);
                                    // Failed ends the action here; the parameter step and the
                                    // final state decision below do not run.
                                    SetState (enumActionState.DONEERROR);
                                    return;
                                }
                            }
                        } else {
                            str = semid.Value;

                            IQuaneVelProjectNode deviceparent = null;
                            string masterName = "";
                            object obj = null;

                            if (m_ParentProjectNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway) {
                                masterName = m_ParentProjectNode.Caption;
                                deviceparent = m_ParentProjectNode.Parents[0];
                            } else {
                                masterName = m_ParentProjectNode.Children[0].Caption;
                                deviceparent = m_ParentProjectNode;
                            }

                            string guid;
                            IAsyncResult result;

                            guid = clsGuid.GetGuid(false);
                            // The parent's DTM object is used only if it is an IDtmChannel, acting
                            // as the master channel.
                            result = deviceparent.BeginGetObjectPointer(guid, null, null);
                            if (result != null) {
                                obj = deviceparent.EndGetObjectPointer(result);
                            }

                            if (obj != null) {
                                IDtmChannel masterchannel = obj as IDtmChannel;

                                if (masterchannel != null) {

                                    IFdtChannelCollection childarchannels = modFdtCall.GetChannels(m_ParentProjectNode, masterchannel);

                                    if (childarchannels != null) {
                                        IFdtChannelSubTopology2 subtopo = null;
                                        IFdtChannel archannel = null;

                                        // The channel collection is indexed from 1 to Count. Each
                                        // path is run through clsStringUtil.NextString with '/'
                                        // and then compared with masterName. The first match stops
                                        // the search; if that channel is not an
                                        // IFdtChannelSubTopology2, subtopo stays null and only the
                                        // parameter route runs.
                                        for (int i = 1; i <= childarchannels.Count; i++) {
                                            archannel = modFdtCall.get_Item (m_ParentProjectNode, childarchannels, i);
                                            if (archannel != null) {
                                                string path = modFdtCall.GetChannelPath(m_ParentProjectNode, archannel);
                                                string tmp = "";
                                                
                                                clsStringUtil.NextString(ref path, "/", ref tmp, true);
                                                if (path == masterName) {
                                                    subtopo = archannel as IFdtChannelSubTopology2;

                                                    break;
                                                }
                                            }
                                        }

                                        if (subtopo != null) {
                                            System.Xml.XmlElement xml = null;

                                            string list = "";

                                            // Set before the call, so the parameter route is
                                            // skipped even when SetChildrenAddresses fails or
                                            // returns an empty reply.
                                            finished = true;

                                            // Device list with the new node's Id as system tag and
                                            // one bus address, HTML-encoded so it can sit inside
                                            // the attribute value.
                                            list = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" +
                                                   "<FDT xmlns=\"x-schema:DTMDeviceListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">\n" +
                                                   "<DeviceList>\n" +
                                                   "<Device fdt:systemTag=\"" + m_NewProjectNode.Id + "\">\n" +
                                                   "<BusAddressList>\n" +
                                                   "<BusAddress fdt:busAddress=\"" + System.Web.HttpUtility.HtmlEncode(semid.Value) + "\"/>\n" +
                                                   "</BusAddressList>\n" +
                                                   "</Device>\n" +
                                                   "</DeviceList>\n" +
                                                   "</FDT>\n";

                                            list = modFdtCall.SetChildrenAddresses(m_ParentProjectNode, subtopo, list);

                                            // The reply is judged by errorInfo on DeviceList if
                                            // present, otherwise on its first Device, where a
                                            // missing attribute counts as success; an empty reply
                                            // or no DeviceList leaves ret false.
                                            if (list != "") {
                                                clsXml devxml;
                                                devxml = new clsXml("devList", "x-schema:DTMDeviceListSchema.xml");
                                                devxml.XmlStream = list;

                                                xml = devxml.GetFirstElement("devList:FDT/devList:DeviceList", null);
                                                if (xml != null) {
                                                    if (xml.HasAttribute("errorInfo")) {
                                                        ret = (xml.Attributes["errorInfo"].Value == "ok");
                                                    } else {
                                                        xml = devxml.GetFirstElement("devList:FDT/devList:DeviceList/devList:Device", null);
                                                        if (xml.HasAttribute("errorInfo")) {
                                                            ret = (xml.Attributes["errorInfo"].Value == "ok");
                                                        } else {
                                                            ret = true;
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }

                            deviceparent.BeginReleaseObjectPointer(clsGuid.GetGuid(false ), null, null);
                        }
                    }
 
                    if (!finished) {
                        string guid;
                        IAsyncResult result;
                        object obj;

                        guid = clsGuid.GetGuid(false);
                        result = m_NewProjectNode.BeginGetObjectPointer(guid, null, null);
                        obj = null;
                        if (result != null) {
                            obj = m_NewProjectNode.EndGetObjectPointer(result);
                        }

                        if (obj != null) {
                            IDtmParameter parameter = obj as IDtmParameter;

                            if (parameter != null) {
                                string xmlpar;
                                xmlpar = modFdtCall.GetParameters(m_NewProjectNode, parameter, "FDT");
                                if (xmlpar != "") {
                                    clsXml xml = new clsXml();
                                    System.Xml.XmlElement element = null;

                                    xml.XmlStream = xmlpar;

                                    // busAddress on MasterSlaveBus is tried first, then
                                    // slaveAddress on SlaveAddress; an element without its
                                    // attribute counts as not found. Parameters are written back
                                    // only if one was changed, and SetParameters' result becomes
                                    // ret.
                                    element = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus", null);
                                    if (element != null) {
                                        if (element.HasAttribute("busAddress")) {
                                            element.Attributes["busAddress"].Value = semid.Value;
                                        } else {
                                            element = null;
                                        }
                                    }
                                    if (element == null) {
                                        element = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress", null);
                                        if (element != null) {
                                            if (element.HasAttribute("slaveAddress")) {
                                                element.Attributes["slaveAddress"].Value = semid.Value;
                                            } else {
                                                element = null;
                                            }
                                        }
                                    }
                                    if (element != null) {
                                        ret = modFdtCall.SetParameters(m_NewProjectNode, parameter, "FDT", xml.OuterXml);
                                    }
                                }
                            }
                        }

                        m_NewProjectNode.BeginReleaseObjectPointer(clsGuid.GetGuid(false), null, null);
                    }
                } else {
                    ret = true;
                }
            } else {
                ret = true;
            }

            // With hardwareident, a failed address write fails the action with a localized message
            // built from str; without it, the failure becomes a clsIssueSetAddress issue and the
            // action ends successfully, skipping the upload.
            if (m_HardwareIdent) {
                if (!ret) {
                    SetException(new QuaneVelExceptionUserMessage(clsHelper.GetString(Addin, enumLanguageId.ScanHardwareIdentDeviceAddressError).Replace("%s", str)));
                    SetState (enumActionState.DONEERROR);
                } else {
                    m_State = enumAddState.Upload;
                    StateMachine();
                }
            } else {
                if (!ret) {
                    m_NewNodeIssue = new clsIssueSetAddress(m_Node);
                    SetState (enumActionState.DONESUCCESS);
                } else {
                    m_State = enumAddState.Upload;
                    StateMachine ();
                }
            }
        }

        // Event from AddDevice
        private void AddDevice_StateChanged (object sender,
                                             enumActionState newstate)
        {
            clsActionAddDevice action;

            action = sender as clsActionAddDevice;

            switch (newstate) {
                case enumActionState.DONESUCCESS:
                    // NewDevice is read before the child is disposed.
                    m_NewProjectNode = action.NewDevice;
                    action.StateChanged -= AddDevice_StateChanged;
                    action.Dispose ();

                    m_State = enumAddState.SetData;
                    StateMachine ();
                    break;

                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    // Cancel and error both end this action with DONEERROR, keeping the child's
                    // exception or, if it has none, a generic internal error.
                    if (action.Exception == null) {
                        SetException(new QuaneVelExceptionInternalError("Error adding device"));
                    } else {
                        SetException(action.Exception);
                    }
                    action.StateChanged -= AddDevice_StateChanged;
                    action.Dispose ();

                    SetState (enumActionState.DONEERROR);
                    break;

            }
        }

        private void UploadNodeWithConnect_StateChanged(object sender, enumActionState newstate)
        {
            clsActionUploadNodeWithConnect action;

            action = sender as clsActionUploadNodeWithConnect;

            switch (newstate) {
                case enumActionState.DONESUCCESS:
                    action.StateChanged -= UploadNodeWithConnect_StateChanged;
                    action.Dispose ();

                    SetState (enumActionState.DONESUCCESS);
                    break;

                // A failed or cancelled upload records its exception, yet this action still ends
                // with DONESUCCESS.
                case enumActionState.DONECANCEL:
                case enumActionState.DONEERROR:
                    action.StateChanged -= UploadNodeWithConnect_StateChanged;
                    if (action.Exception == null) {
                        SetException(new QuaneVelExceptionInternalError("Error uploading device data"));
                    } else {
                        SetException(action.Exception);
                    }
                    action.Dispose ();

                    SetState (enumActionState.DONESUCCESS);
                    break;
            }
        }

       


        private void UI_ShowWindowValidEvent(object sender, QuaneVelEventShowWindowValidArgs e)
        {
            // While the action runs, every show-window request whose source is a DTM is cancelled,
            // so adding and configuring the device opens no DTM window.
            if (e.Source.ObjectTyp == QuaneVelEnumObjectTyp.DTM) {
                e.Cancel = true;
            }
        }
    }


}
