/*
 * Adds a device from a clipboard node under a parent project node, then writes the IdAddress value
 * from the semantic ID list into the new device, as a two-step state machine driven by events.
 * DoStartAction hooks the UI kernel's window events so that modal windows are cancelled, and
 * StateMachine then starts a clsActionAddDevice child action. The child's StateChanged callback
 * stores the new node and re-enters StateMachine in the SetData step. SetData tries the bus node's
 * SetChildAddress or a channel's SetChildrenAddresses, and can fall back to editing the new
 * device's FDT parameters. A failed address write still ends in DONESUCCESS with an issue in
 * NewNodeIssue, a failed add ends in DONEERROR, and reaching a finishing state unhooks the UI
 * events.
 */
using System;
using PWBaseAddin;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    public class clsActionAddClipboardNodeWithAddressInfo : clsBaseAction
    {
        #region private types

        /// <summary>
        /// Steps of the local state machine; Done has no case in StateMachine, so nothing runs for
        /// it.
        /// </summary>
        private enum enumAddState
        {
            Add, SetData, Done
        }
        #endregion
        #region private consts
        #endregion
        #region private vars
        /// <summary>
        /// Current step; DoStartAction sets it to Add, and it becomes SetData once the child
        /// add-device action succeeds.
        /// </summary>
        private enumAddState m_State;
        /// <summary>
        /// Topology node the action works for; it is only passed on to clsIssueSetAddress when the
        /// address cannot be written.
        /// </summary>
        private clsTopologyNode m_Node;
        private IQuaneVelProjectNode m_ParentProjectNode = null;
        /// <summary>
        /// Set from the child action's NewDevice on success, so it is null until the add step
        /// finishes.
        /// </summary>
        private IQuaneVelProjectNode m_NewProjectNode = null;
        private IQuaneVelClipboardNode m_ClipboardNode = null;
        /// <summary>
        /// Null unless writing the address failed; it also stays null when the add itself fails.
        /// </summary>
        private clsIssueBase m_NewNodeIssue = null;
        private clsSemanticIdList m_SemanticIdList = null;
        /// <summary>
        /// True while the two UI kernel handlers are attached, so that ResetUIEvents detaches them
        /// only once even though both Dispose and SetState call it.
        /// </summary>
        private bool m_UIEventsSet = false;
        /// <summary>
        /// Passed unchanged to clsActionAddDevice.
        /// </summary>
        private bool m_AddDeviceVerbose = true;
        #endregion
        #region private function

        #endregion
        #region constructor/destructor
        public clsActionAddClipboardNodeWithAddressInfo(clsPWBaseAddin addin, clsTopologyNode node, IQuaneVelProjectNode parentprjnode, IQuaneVelClipboardNode clipnode, clsSemanticIdList idlist, bool adddeviceverbose)
            : base(addin)
        {
            this.m_Node = node;
            this.m_ParentProjectNode = parentprjnode;
            this.m_ClipboardNode = clipnode;
            this.m_SemanticIdList = idlist;
            this.m_AddDeviceVerbose = adddeviceverbose;
        }
        /// <summary>
        /// UI handlers are detached only on an explicit dispose, while the references are dropped
        /// in both cases.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                ResetUIEvents();
            }
            this.m_Node = null;
            this.m_NewProjectNode = null;
            this.m_NewNodeIssue = null;
            this.m_ParentProjectNode = null;
            this.m_ClipboardNode = null;
            this.m_SemanticIdList = null;

            return base.Dispose(disposing);
        }
        /// <summary>
        /// The handlers are attached before the first step runs, so modal windows raised by the
        /// child add action are already cancelled; if UIKernel is null the action runs without
        /// them.
        /// </summary>
        protected override void DoStartAction()
        {
            IQuaneVelUIKernel uikernel = null;

            uikernel = this.Addin.UIKernel;
            if (uikernel != null)
            {
                uikernel.ShowWindowValidEvent += UI_ShowWindowValidEvent;
                uikernel.ShowModalWindowValidEvent += UI_ShowWindowValidEvent;
                this.m_UIEventsSet = true;
            }
            this.m_State = enumAddState.Add;
            this.StateMachine();
        }
        /// <summary>
        /// Every state at or beyond DONESUCCESS in the enum order counts as finished and detaches
        /// the UI handlers before the base class takes the state; the m_UIEventsSet check makes
        /// later finishing calls a no-op for the handlers.
        /// </summary>
        protected override void SetState(enumActionState state)
        {
            if (state >= enumActionState.DONESUCCESS && this.m_UIEventsSet)
            {
                ResetUIEvents();
            }
            base.SetState(state);
        }
        #region public properties
        /// <summary>
        /// Node created by the add step; null before it succeeds and after Dispose.
        /// </summary>
        public IQuaneVelProjectNode NewDevice
        {
            get { return m_NewProjectNode; }
        }
        public clsIssueBase NewNodeIssue
        {
            get { return this.m_NewNodeIssue; }
        }
        public IQuaneVelClipboardNode ClipbboardNode
        {
            get { return this.m_ClipboardNode; }
        }
        #endregion
        #endregion
        #region private methods
        /// <summary>
        /// Clears the flag before detaching, so repeated calls do nothing; if Addin or its UIKernel
        /// is null, the flag is still cleared and nothing is detached.
        /// </summary>
        private void ResetUIEvents()
        {
            IQuaneVelUIKernel uikernel = null;

            if (this.m_UIEventsSet)
            {
                this.m_UIEventsSet = false;
                if (this.Addin != null)
                {
                    uikernel = this.Addin.UIKernel;
                    if (uikernel != null)
                    {
                        uikernel.ShowWindowValidEvent -= UI_ShowWindowValidEvent;
                        uikernel.ShowModalWindowValidEvent -= UI_ShowWindowValidEvent;
                    }
                }
            }
        }
        /// <summary>
        /// Each call runs one step. Add only starts the child action and returns, and control comes
        /// back through AddDevice_StateChanged, which sets SetData and calls this method again.
        /// </summary>
        private void StateMachine()
        {
            switch (m_State)
            {
                case enumAddState.Add:
                    ActionClasses.clsActionAddDevice action = null;
                    action = new PWBaseAddin.ActionClasses.clsActionAddDevice(this.Addin, this.m_ParentProjectNode, this.m_ClipboardNode, this.m_AddDeviceVerbose);
                    action.StateChanged += AddDevice_StateChanged;
                    // The handler is attached before StartAction, so a child that finishes
                    // synchronously is still observed.
                    action.StartAction();
                    break;
                case enumAddState.SetData:
                    StateMachine_SetData();
                    break;
            }
        }
        /// <summary>
        /// Writes the IdAddress semantic value into the new device and sets the final state; a
        /// missing or empty IdAddress counts as success with nothing written.
        /// </summary>
        private void StateMachine_SetData()
        {
            clsSemanticId id = null;
            bool ret = false;

            id = this.m_SemanticIdList.GetItem(enumSemanticId.IdAddress);
            if (id != null && id.Value != "")
            {
                bool finished = false;
                // Without a parent node no bus path is tried, and only the parameter path below
                // runs.
                if (this.m_ParentProjectNode != null)
                {
                    // With a DeviceAddress in the list, the bus node's SetChildAddress is used;
                    // otherwise the parent's FDT channels are searched.
                    if (this.m_SemanticIdList.DeviceAddress != null)
                    {
                        IQuaneVelProjectNode busNode = null;
                        string masterName = "";

                        // For a gateway, the gateway is the master and its first parent is the
                        // bus; otherwise the parent is the bus and its first child's caption names
                        // the master. Both branches expect the indexed list to hold at least one
                        // node.
                        if (this.m_ParentProjectNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway)
                        {
                            masterName = this.m_ParentProjectNode.Caption;
                            busNode = this.m_ParentProjectNode.Parents[0];
                        }
                        else
                        {
                            masterName = this.m_ParentProjectNode.Children[0].Caption;
                            busNode = this.m_ParentProjectNode;
                        }
                        //address is set by fdt call
                        Fdt.FdtList<Fdt.Communication.DeviceAddressInfo> addrlist = new Fdt.FdtList<Fdt.Communication.DeviceAddressInfo>();
                        // new Guid throws FormatException unless the new node's Id is a GUID
                        // string, and this call sits outside the try below.
                        Fdt.Communication.DeviceAddressInfo addrinfo = new Fdt.Communication.DeviceAddressInfo(new Guid(this.m_NewProjectNode.Id));
                        addrinfo.Address = this.m_SemanticIdList.DeviceAddress;
                        addrinfo.ProtocolId = this.m_SemanticIdList.DeviceAddressProtocolId;
                        addrlist.Add(addrinfo);
                        // End is called right after Begin, so the call blocks until the bus node
                        // answers; a null IAsyncResult leaves ret false.
                        IAsyncResult result = busNode.BeginSetChildAddress(this.m_NewProjectNode.Id, addrlist, null, null);
                        if (result != null)
                        {
                            try
                            {
                                ret = busNode.EndSetChildAddress(result);
                                // A false result keeps any exception already set and otherwise
                                // records a cancel-type exception, and the method continues.
                                // finished stays false on this branch, so the parameter path below
                                // also runs and overwrites ret if it reaches SetParameters.
                                if(!ret && Exception == null)
                                {
                                    SetException(new PWID.Exceptions.QuaneVelExceptionUserCancel("Error set device address: SetChildAddress returned false"));
                                }
                            }
                            catch (Exception e)
                            {
                                SetException(e);
                                // An exception ends in ErrorFinished, and nothing below runs.
                                SetState(enumActionState.DONEERROR);
                                return;
                            }
                        }
                    }
                    else
                    {
                        //fdt call
                        IQuaneVelProjectNode busNode = null;
                        object objptr = null;
                        string masterName = "";

                        if (this.m_ParentProjectNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Gateway)
                        {
                            masterName = this.m_ParentProjectNode.Caption;
                            busNode = this.m_ParentProjectNode.Parents[0];
                        }
                        else
                        {
                            masterName = this.m_ParentProjectNode.Children[0].Caption;
                            busNode = this.m_ParentProjectNode;
                        }
                        string objguid = PWUtil5.clsGuid.GetGuid(false);

                        // The bus node's object pointer must be an IDtmChannel for the channel
                        // search; any other object skips the search and leaves finished false.
                        IAsyncResult objresult = busNode.BeginGetObjectPointer(objguid, null, null);
                        if (objresult != null)
                        {
                            objptr = busNode.EndGetObjectPointer(objresult);
                        }
                        if(objptr != null)
                        {
                            Jigfdt.Fdt100.IDtmChannel idtmchannel = null;
                            idtmchannel = objptr as Jigfdt.Fdt100.IDtmChannel;
                            if(idtmchannel != null)
                            {
                                Jigfdt.Fdt100.IFdtChannelCollection coll = modFdtCall.GetChannels(this.m_ParentProjectNode, idtmchannel);

                                if(coll != null)
                                {
                                    Jigfdt.Fdt100.IFdtChannelSubTopology2 subnet2 = null;
                                    Jigfdt.Fdt100.IFdtChannel ch = null;
                                    string path="";
                                    string rest = "";

                                    // Channels are read by 1-based index up to Count. After
                                    // NextString processes path at '/', path is compared with the
                                    // master's caption, and the first equal channel ends the loop.
                                    // If that channel is not IFdtChannelSubTopology2, subnet2
                                    // stays null and the parameter path runs.
                                    for (int i = 1; i <= coll.Count; i++)
                                    {
                                        ch = modFdtCall.get_Item(this.m_ParentProjectNode, coll, i);
                                        if (ch != null)
                                        {
                                            path = modFdtCall.GetChannelPath(this.m_ParentProjectNode, ch);
                                            PWUtil5.clsStringUtil.NextString(ref path, "/", ref rest, true);
                                            if (path == masterName)
                                            {
                                                subnet2 = ch as Jigfdt.Fdt100.IFdtChannelSubTopology2;
                                                break;
                                            }
                                        }
                                    }
                                    if (subnet2 != null)
                                    {
                                        PWUtil5.clsXml xml = null;
                                        System.Xml.XmlElement xmlelement = null;
                                        string xmlpars = "";
                                        // finished is set before the call, so once a matching
                                        // sub-topology channel exists the parameter fallback is
                                        // skipped, even if setting the address there fails.
                                        finished = true;

                                        // The request document holds one Device tagged with the
                                        // new node's Id and one BusAddress holding the
                                        // HTML-encoded IdAddress value.
                                        xmlpars = "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" +
                                                    "<FDT xmlns=\"x-schema:DTMDeviceListSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">\n" +
                                                    "<DeviceList>\n" +
                                                    "<Device fdt:systemTag=\"" + this.m_NewProjectNode.Id + "\">\n" +
                                                    "<BusAddressList>\n" +
                                                    "<BusAddress fdt:busAddress=\"" + System.Web.HttpUtility.HtmlEncode(id.Value) + "\"/>\n" +
                                                    "</BusAddressList>\n" +
                                                    "</Device>\n" +
                                                    "</DeviceList>\n" +
                                                    "</FDT>\n";
                                        xmlpars = modFdtCall.SetChildrenAddresses(this.m_ParentProjectNode, subnet2, xmlpars);
                                        // An empty reply leaves ret false. A DeviceList errorInfo
                                        // decides the result when present; otherwise the first
                                        // Device's errorInfo does, and a reply with neither
                                        // attribute counts as success.
                                        if (xmlpars != "")
                                        {
                                            xml = new PWUtil5.clsXml("devList", "x-schema:DTMDeviceListSchema.xml");
                                            xml.XmlStream = xmlpars;
                                            xmlelement = xml.GetFirstElement("devList:FDT/devList:DeviceList", null);
                                            if (xmlelement != null)
                                            {
                                                if (xmlelement.HasAttribute("errorInfo"))
                                                {
                                                    ret = xmlelement.Attributes["errorInfo"].Value == "ok";
                                                }
                                                else
                                                {
                                                    xmlelement = xml.GetFirstElement("devList:FDT/devList:DeviceList/devList:Device", null);
                                                    if (xmlelement.HasAttribute("errorInfo"))
                                                    {
                                                        ret = xmlelement.Attributes["errorInfo"].Value == "ok";
                                                    }
                                                    else
                                                    {
                                                        ret = true;
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                        busNode.BeginReleaseObjectPointer(PWUtil5.clsGuid.GetGuid(false), null, null);
                    }
                }
                // Parameter path: it runs when there is no parent, after the DeviceAddress branch,
                // or when no matching sub-topology channel was found.
                if (!finished)
                {
                    //address set over the parameter
                    string objguid = PWUtil5.clsGuid.GetGuid(false);

                    IAsyncResult objresult = this.m_NewProjectNode.BeginGetObjectPointer(objguid, null, null);
                    object objptr = null;
                    if (objresult != null)
                    {
                        objptr = this.m_NewProjectNode.EndGetObjectPointer(objresult);
                    }
                    if (objptr != null)
                    {
                        Jigfdt.Fdt100.IDtmParameter idtmparameter = null;
                        idtmparameter = objptr as Jigfdt.Fdt100.IDtmParameter;
                        if (idtmparameter != null)
                        {
                            // Reads the device's FDT parameter XML, replaces the address attribute
                            // in place and writes the whole document back.
                            string pars = modFdtCall.GetParameters(this.m_NewProjectNode, idtmparameter, "FDT");
                            if (pars != "")
                            {
                                PWUtil5.clsXml xml = new PWUtil5.clsXml();
                                System.Xml.XmlElement xmlelement = null;
                                xml.XmlStream = pars;
                                // MasterSlaveBus/busAddress is tried first; setting xmlelement to
                                // null when that attribute is missing makes the
                                // SlaveAddress/slaveAddress lookup run.
                                xmlelement = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus", null);
                                if (xmlelement != null)
                                {
                                    if (xmlelement.HasAttribute("busAddress"))
                                    {
                                        xmlelement.Attributes["busAddress"].Value = id.Value;
                                    }
                                    else
                                    {
                                        xmlelement = null;
                                    }
                                }
                                if (xmlelement == null)
                                {
                                    xmlelement = xml.GetFirstElement("x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress", null);
                                    if (xmlelement != null)
                                    {
                                        if (xmlelement.HasAttribute("slaveAddress"))
                                        {
                                            xmlelement.Attributes["slaveAddress"].Value = id.Value;
                                        }
                                        else
                                        {
                                            xmlelement = null;
                                        }
                                    }
                                }
                                // If neither attribute exists, nothing is written and ret keeps
                                // its earlier value.
                                if (xmlelement != null)
                                {
                                    ret = modFdtCall.SetParameters(this.m_NewProjectNode, idtmparameter, "FDT", xml.OuterXml);
                                }
                            }
                        }
                    }
                    this.m_NewProjectNode.BeginReleaseObjectPointer(PWUtil5.clsGuid.GetGuid(false), null, null);
                }
            }
            else
            {
                ret = true;
            }
            // An address that could not be written does not fail the action. It records a
            // clsIssueSetAddress for m_Node and still ends in DONESUCCESS, so callers must check
            // NewNodeIssue.
            if (!ret)
            {
                this.m_NewNodeIssue = new clsIssueSetAddress(this.m_Node);
                SetState(enumActionState.DONESUCCESS);
                return;
            }
            SetState(enumActionState.DONESUCCESS);
        }
        /// <summary>
        /// Handles only the child's finishing states. The child is unhooked and disposed in both
        /// branches, so it cannot call back again.
        /// </summary>
        private void AddDevice_StateChanged(object sender, enumActionState newstate)
        {
            ActionClasses.clsActionAddDevice action = null;

            action = sender as ActionClasses.clsActionAddDevice;
            switch (newstate)
            {
                case enumActionState.DONESUCCESS:
                    // NewDevice is read before Dispose, because the child is released right after.
                    this.m_NewProjectNode = action.NewDevice;
                    action.StateChanged -= AddDevice_StateChanged;
                    action.Dispose();
                    this.m_State = enumAddState.SetData;
                    this.StateMachine();
                    break;
                case enumActionState.DONEERROR:
                // A cancelled child is reported as DONEERROR too. The child's exception is kept,
                // or an internal error is created when it has none.
                case enumActionState.DONECANCEL:
                    if(action.Exception == null)
                    {
                        SetException(new PWID.Exceptions.QuaneVelExceptionInternalError("Error adding device"));
                    }
                    else
                    {
                        SetException(action.Exception);
                    }
                    action.StateChanged -= AddDevice_StateChanged;
                    action.Dispose();
                    SetState(enumActionState.DONEERROR);
                    break;
            }
        }
        /// <summary>
        /// Cancels the showing of modal windows while this action has the handler attached; other
        /// window types pass through.
        /// </summary>
        private void UI_ShowWindowValidEvent(object sender, PWID.EventArgs.QuaneVelEventShowWindowValidArgs e)
        {
            if (e.Source.ObjectTyp == PWID.Enumerations.QuaneVelEnumObjectTyp.ModalWindow)
            {
                e.Cancel = true;
            }
        }
        #endregion
    }
}
