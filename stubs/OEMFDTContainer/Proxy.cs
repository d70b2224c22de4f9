// Stands in for the OEMFDTContainer runtime: a DTM instance of the frame project (IDTMListItem) and the proxy
// through which the frame calls it (IDTMProxy, IFDT12xDTMProxy, IFDT2DTMProxy); each call is routed to the DTM.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using Fdt;
using Fdt.Communication;
using Fdt.Dtm;
using Fdt.Dtm.Functions;
using Fdt.Dtm.Network;
using Fdt.Dtm.Reporting;
using Fdt.Dtm.DataAccess;
using Fdt.Dtm.Ui;
using Fdt.ClrExtension;
using ApplicationId = Fdt.ApplicationId;
using OEMFDTContainer.Runtime.Callbacks;
using OEMFDTContainer.Runtime.Data;
using OEMFDTContainer.Runtime.Exceptions;
using OEMFDTContainer.Runtime.Hosting;

namespace OEMFDTContainer.Runtime
{
    /// <summary>
    /// Each DTMListItem creates its DTM object on first access to Dtm, handing it its stored data,
    /// tag and address, and Release saves those back and disposes it, so the next access builds a
    /// fresh one. OpenDTM picks DTMProxy2 or DTMProxy12 by the type's FDT version; both share
    /// DTMProxy, which reads and sets state on the item and reports every outcome through the
    /// project's DTMEvents. FdtContainer turns a DTM's FDT 1.2 callbacks into those same events.
    /// The UiStatus and CloseUi fields on the item are set when ExecuteFunction opens a window and
    /// cleared by CloseRequest. Uploads and downloads run on the thread pool after a 300 ms wait
    /// and are skipped once Cancelled is set.
    /// </summary>
    public class CommChannelInfo
    {
        public CommChannelInfo(string id, ReadOnlyCollection<BusCategory> protocols) { Id = id; SupportedProtocols = protocols; }
        public string Id { get; private set; }
        public ReadOnlyCollection<BusCategory> SupportedProtocols { get; private set; }
    }

    public class AddressInfo
    {
        public FdtList<DeviceAddress> DeviceAddresses { get; set; }
    }

    public interface IProxyBaseOnline
    {
        void GoOnline(ConnectMode mode);
        void GoOffline(bool force);
        void UploadParameters();
        void DownloadParameters();
        bool CancelOperation();
    }

    public interface IProxyBaseFunctions
    {
        FunctionInfo DTMFunctions { get; }
        string DefaultFunctionId { get; }
        bool ExecuteDefaultFunction();
        bool ExecuteFunction(FunctionItem functionItem);
    }

    public interface IDTMProxy : IProxyBaseOnline, IProxyBaseFunctions, IDisposable
    {
        string TAG { get; set; }
        ReadOnlyCollection<CommChannelInfo> CommChannelInfos { get; }
        ReportInfo AvailableReports { get; }
        string GetReport(int reportId, Uri folder);
        void SetChildBusAddresses(string[] childDtmIds);
    }

    public interface IFDT12xDTMProxy : IDTMProxy
    {
        object FDTDTM { get; }
        string FDTXmlFunctions { get; }
        BusAddress[] BusAddress { get; }
        bool GetFunctionStatusChecked(int functionId);
    }

    public interface IFDT2DTMProxy : IDTMProxy
    {
        IDtm FDTDTM { get; }
        AddressInfo GetAddressInfo(Guid protocolId);
        void SetChildBusAddresses(FdtList<DeviceAddressInfo> addresses, SetDeviceAddressMethod method);
    }

    internal class DTMListItem : IFdt2DTMListItem, IDtmSite
    {
        internal const string Fdt12Subset = "51CEA9DB-B5F5-4BE0-9B38-87E728EF7D88";
        private readonly FrameProject m_Project;
        private readonly TypeInfoProvider m_Type;
        private IHostedDtm m_Dtm;
        private byte[] m_Data;
        private string m_Tag, m_Address;
        private Jigfdt.Fdt100.IFdtContainer m_Container;
        internal DTMStateEnum State = DTMStateEnum.Offline;
        internal volatile bool Cancelled;
        internal UiStatus Status;      // an FDT 2 DTM's open window's status area
        internal Action CloseUi;       // closes the DTM's open window

        internal DTMListItem(FrameProject project, string id, TypeInfoProvider type, byte[] data, string tag, string address)
        {
            m_Project = project; DTMID = id; m_Type = type; m_Data = data; m_Tag = tag; m_Address = address;
        }
        public string DTMID { get; private set; }
        public TypeInfoProvider DTMTypeInfo { get { return m_Type; } }
        public System.Drawing.Icon DeviceIcon { get { return m_Type.Entry.DeviceIcon; } }
        internal DtmDeviceType Type { get { return m_Type.Entry.Source; } }
        internal bool Is2 { get { return m_Type.SupportedFDTVersion >= FDTVersion.FdtVersion2; } }
        internal FrameProject Project { get { return m_Project; } }

        /// <summary>The DTM object, created and given its data on first use.</summary>
        internal IHostedDtm Dtm
        {
            get
            {
                if (m_Dtm == null)
                {
                    var dtm = (IHostedDtm)Activator.CreateInstance(DTMCatalog.GetDtmClass(m_Type.Entry.DTM));
                    m_Container = new FdtContainer(this);
                    if (!Is2 && m_Project.Env?.CallbackInterceptor != null)
                        m_Container = m_Project.Env.CallbackInterceptor.GetEnvironment(DTMID, (FdtContainer)m_Container);
                    dtm.Init(this, m_Type.Entry.Index);
                    if (m_Data != null && m_Data.Length > 0) dtm.Load(m_Data);
                    if (m_Tag != null) dtm.Tag = m_Tag;
                    if (m_Address != null) dtm.Address = m_Address;
                    m_Dtm = dtm;
                }
                return m_Dtm;
            }
        }

        internal void Release()
        {
            if (m_Dtm == null) return;
            m_Data = m_Dtm.Save(); m_Tag = m_Dtm.Tag; m_Address = m_Dtm.Address;
            m_Dtm.Dispose(); m_Dtm = null;
        }

        public IDTMProxy OpenDTM() { return Is2 ? (IDTMProxy)new DTMProxy2(this) : new DTMProxy12(this); }

        // IDtmSite
        string IDtmSite.DtmId { get { return DTMID; } }
        string IDtmSite.Transaction(string request)
        {
            DTMListItem parent = m_Project.Topo.ParentOf(DTMID);
            if (parent == null) throw new DTMOnlineRequestException("DTM " + DTMID + " has no communication channel");
            return parent.Dtm.Transaction(m_Project.Topo.ChannelOf(DTMID), Dtm.Address, request);
        }
        void IDtmSite.ParameterChanged() { Status?.Changed(true); m_Project.List.Events.ParameterChanged(DTMID); }
        void IDtmSite.CloseUi() { CloseUi?.Invoke(); }
        object IDtmSite.Container { get { return m_Container; } }
    }

    /// <summary>The FDT 1.2 container the runtime offers a DTM before the frame's interceptor wraps it.</summary>
    internal class FdtContainer : Jigfdt.Fdt100.IFdtContainer, Jigfdt.Fdt100.IDtmSingleDeviceDataAccessEvents, Jigfdt.Fdt100.IDtmEvents, Jigfdt.Fdt100.IDtmScanEvents, Jigfdt.Fdt100.IFdtTopology
    {
        private readonly DTMListItem m_Item;
        internal FdtContainer(DTMListItem item) { m_Item = item; }
        public string GetXmlSchemaPath() { string p; m_Item.Project.Frame.Directories.TryGetValue("FDTXMLSchemas", out p); return p; }
        public bool LockDataSet(string systemTag) { return true; }
        public bool SaveRequest(string systemTag) { return true; }
        public bool UnlockDataSet(string systemTag) { return true; }
        // the runtime itself does nothing with a DTM's item answers; the frame's interceptor passes them on
        public void OnDeviceItemListChanged(string systemTag) { }
        public void OnItemListResponse(string invokeId, string response) { }
        public void OnReadResponse(string invokeId, string response) { }
        public void OnWriteResponse(string invokeId, string response) { }
        public void OnScanResponse(string invokeId, string response) { }
        public void OnScanHardwareResponse(string invokeId, string response) { }
        public void OnNavigation(string systemTag) { }
        public void OnPreparedToRelease(string systemTag) { }
        public void OnPreparedToReleaseCommunication(string systemTag) { }
        // the DTM's own events become the runtime's DTM events
        private DTMEvents Ev { get { return m_Item.Project.List.Events; } }
        public void OnApplicationClosed(string invokeId) { Ev.UiClosed(m_Item.DTMID, invokeId); }
        public void OnChannelFunctionChanged(string systemTag, string channelPath) { Ev.FunctionChanged(m_Item.DTMID); }
        public void OnFunctionChanged(string systemTag) { Ev.FunctionChanged(m_Item.DTMID); }
        public void OnDownloadFinished(string invokeId, bool success) { Ev.Download(m_Item.DTMID, success); }
        public void OnUploadFinished(string invokeId, bool success) { Ev.Upload(m_Item.DTMID, success); }
        public void OnErrorMessage(string systemTag, string errorMessage) { Ev.Error(m_Item.DTMID, errorMessage); }
        public void OnInvokedFunctionFinished(string invokeId, bool success) { Ev.FunctionFinished(m_Item.DTMID, invokeId, success); }
        public void OnOnlineStateChanged(string systemTag, bool onlineState) { Ev.State(m_Item.DTMID, onlineState ? DTMStateEnum.Online : DTMStateEnum.Offline); }
        public void OnParameterChanged(string systemTag, string parameter) { Ev.ParameterChanged(m_Item.DTMID); }
        public void OnPrint(string systemTag, string functionCall)   // the function call XML names the report's function id
        {
            Ev.Print(m_Item.DTMID, System.Xml.Linq.XDocument.Parse(functionCall).Descendants().SelectMany(e => e.Attributes()).First(a => a.Name.LocalName == "functionId").Value);
        }
        public void OnProgress(string systemTag, string title, short percent, bool show) { Ev.Progress(m_Item.DTMID, percent, title, show); }
        // IFdtTopology: a DTM moves a child DTM to the channel "<parent DTM id>/<channel>"; the project tells the frame (NodeMoved).
        public bool MoveChild(string systemTag, string destinationchannelPath)
        {
            string[] to = destinationchannelPath.Split(new[] { '/' }, 2);
            return to.Length == 2 && m_Item.Project.Topo.Move(systemTag, to[0], to[1]);
        }
        // the runtime offers its DTMs no other topology calls
        public string CreateChild(string deviceType, string channelPath) { throw new NotSupportedException(); }
        public bool DeleteChild(string systemTag, string channelPath) { throw new NotSupportedException(); }
        public string GetChildNodes(string systemTag, string channelPath) { throw new NotSupportedException(); }
        public Jigfdt.Fdt100.IDtm GetDtmForSystemTag(string systemTag) { throw new NotSupportedException(); }
        public string GetDtmInfoList() { throw new NotSupportedException(); }
        public string GetParentNodes(string systemTag) { throw new NotSupportedException(); }
        public bool ReleaseDtmForSystemTag(string systemTag) { throw new NotSupportedException(); }
    }

    internal class DTMProxy : IDTMProxy, IEnvironmentWindowCallback
    {
        private const int ParameterFunction = 1;
        protected readonly DTMListItem m_Item;
        private IEnvironmentWindow m_Window;
        private System.Windows.Forms.Control m_Ui;
        internal DTMProxy(DTMListItem item) { m_Item = item; }
        private DTMEvents Events { get { return m_Item.Project.List.Events; } }

        public string TAG { get { return m_Item.Dtm.Tag ?? ""; } set { m_Item.Dtm.Tag = value; } }

        public ReadOnlyCollection<CommChannelInfo> CommChannelInfos
        {
            get
            {
                DtmDeviceType t = m_Item.Type;
                return t.Channels.Select(c => new CommChannelInfo(c, new List<BusCategory> { new BusCategory(t.Protocol, t.ProtocolName, BusCategory.CategoryType.WellKnown) }.AsReadOnly())).ToList().AsReadOnly();
            }
        }

        /// <summary>Offline and online parameterisation (online only while connected), also grouped under Parameterization for the menu.</summary>
        public FunctionInfo DTMFunctions
        {
            get
            {
                var offline = new UiFunction { FunctionId = ParameterFunction, Label = "&Parameter offline", Enabled = true, ApplicationId = ApplicationId.OfflineParameterize };
                var online = new UiFunction { FunctionId = ParameterFunction + 1, Label = "Parameter &online", Enabled = m_Item.State == DTMStateEnum.Online, ApplicationId = ApplicationId.OnlineParameterize };
                return new FunctionInfo { FunctionItems = new FdtList<FunctionItem> { offline, online, new FunctionGroup { Label = "Parameter", Enabled = true, ApplicationId = ApplicationId.Parameterization, FunctionItems = new FdtList<FunctionItem> { offline, online } } } };
            }
        }
        public string DefaultFunctionId { get { return ParameterFunction.ToString(); } }
        public string FDTXmlFunctions { get { return "<FDT xmlns=\"x-schema:DTMFunctionsSchema.xml\" defaultFunctionId=\"" + ParameterFunction + "\"/>"; } }
        public bool GetFunctionStatusChecked(int functionId) { return false; }
        public bool ExecuteDefaultFunction() { return ExecuteFunction(null); }

        /// <summary>Opens the DTM's parameter window in a window the frame provides.</summary>
        public bool ExecuteFunction(FunctionItem functionItem)
        {
            string fid = ((functionItem as ExecutableFunction)?.FunctionId ?? ParameterFunction).ToString();
            ApplicationId app = (functionItem as ExecutableFunction)?.ApplicationId ?? ApplicationId.OfflineParameterize;
            IEnvironmentGui gui = m_Item.Project.Env?.EnvironmentGui;
            if (gui == null) return false;
            m_Window = gui.OpenWindow(m_Item.DTMID, app.ToString(), fid, true, false, true, true, this);
            if (m_Window == null) return false;
            m_Ui = m_Item.Dtm.CreateUi(fid, app == ApplicationId.OnlineParameterize);
            if (m_Item.Is2) m_Item.Status = new UiStatus(m_Item, app == ApplicationId.OnlineParameterize);
            m_Item.CloseUi = () => ((IEnvironmentWindowCallback)this).CloseRequest(true);
            m_Window.AddWinFormsControl(m_Ui);
            Events.UiOpened(m_Item.DTMID, fid);
            return true;
        }

        public ReportInfo AvailableReports { get { return new ReportInfo { AvailableReports = new FdtList<ReportItem> { new ExecutableReport { ReportId = ParameterFunction, Label = "Parameter", LinkedFunctionId = ParameterFunction } } }; } }

        /// <summary>Writes the DTM's report into the folder; the answer is the file name in it.</summary>
        public string GetReport(int reportId, Uri folder)
        {
            string name = m_Item.DTMID.Trim('{', '}') + "_" + reportId + ".html";
            File.WriteAllText(Path.Combine(folder.LocalPath, name), m_Item.Dtm.Report(reportId));
            return name;
        }

        /// <summary>A DTM under a channel connects over its parent's bus, which fails when no device answers at its address.</summary>
        public void GoOnline(ConnectMode mode)
        {
            m_Item.Project.Topo.ParentOf(m_Item.DTMID)?.Dtm.Connect(m_Item.Project.Topo.ChannelOf(m_Item.DTMID), m_Item.Dtm.Address);
            SetState(DTMStateEnum.Online);
        }
        public void GoOffline(bool force) { SetState(DTMStateEnum.Offline); }
        private void SetState(DTMStateEnum s) { m_Item.State = s; Events.State(m_Item.DTMID, s); Events.FunctionChanged(m_Item.DTMID); m_Item.Status?.Online(); }
        public bool CancelOperation() { m_Item.Cancelled = true; return true; }

        /// <summary>Up- and download run in the background (the bus transfer takes a moment, in which CancelOperation stops them) and end with their event.</summary>
        public void UploadParameters()
        {
            Start(() => m_Item.Dtm.Upload(), ok => { Events.Upload(m_Item.DTMID, ok); if (ok) Events.ParameterChanged(m_Item.DTMID); });
        }
        public void DownloadParameters() { Start(() => m_Item.Dtm.Download(), ok => Events.Download(m_Item.DTMID, ok)); }
        private void Start(Func<bool> f, Action<bool> done)
        {
            m_Item.Cancelled = false;
            UiStatus status = m_Item.Status;
            status?.Communicating(true);
            System.Threading.ThreadPool.QueueUserWorkItem(_ =>
            {
                System.Threading.Thread.Sleep(300);
                bool ok = !m_Item.Cancelled && Run(f);
                status?.Communicating(false);
                if (ok) status?.Changed(false);   // data set and device now agree
                done(ok);
            });
        }
        private bool Run(Func<bool> f)
        {
            try { return f(); } catch (Exception e) { Events.Error(m_Item.DTMID, e.Message); return false; }
        }

        /// <summary>Gives each child under this DTM's channels the next free address.</summary>
        public void SetChildBusAddresses(string[] childDtmIds)
        {
            var topo = m_Item.Project.Topo;
            var used = new HashSet<string>(topo.Nodes.Values.Where(n => n.Parent == m_Item.DTMID && !childDtmIds.Contains(n.Id)).Select(n => ((DTMListItem)m_Item.Project.DTMs[n.Id]).Dtm.Address));
            int a = 0;
            foreach (string id in childDtmIds)
            {
                while (used.Contains(a.ToString())) a++;
                ((DTMListItem)m_Item.Project.DTMs[id]).Dtm.Address = a.ToString();
                used.Add(a.ToString());
                Events.ParameterChanged(id);
            }
        }

        public void SetChildBusAddresses(FdtList<DeviceAddressInfo> addresses, SetDeviceAddressMethod method)
        {
            foreach (DeviceAddressInfo ai in addresses)
            {
                string id = "{" + ai.DtmSystemTag.ToString().ToUpper() + "}";
                if (!m_Item.Project.DTMs.Contains(id)) continue;
                ((DTMListItem)m_Item.Project.DTMs[id]).Dtm.Address = ai.Address?.Address;
                Events.ParameterChanged(id);
            }
        }

        public AddressInfo GetAddressInfo(Guid protocolId)
        {
            return new AddressInfo { DeviceAddresses = new FdtList<DeviceAddress> { new DeviceAddress { Address = m_Item.Dtm.Address } } };
        }

        public BusAddress[] BusAddress { get { return new[] { new BusAddress(m_Item.Dtm.Address ?? "", "") }; } }

        // IEnvironmentWindowCallback: an FDT 2 DTM's window has a status area (kept by the runtime) and the actions its UI offers.
        IUiStatusFacade IEnvironmentWindowCallback.UiStatus { get { return m_Item.Is2 ? m_Item.Status : null; } }
        IStandardActions IEnvironmentWindowCallback.StandardActions { get { return m_Item.Is2 ? m_Ui as IStandardActions : null; } }
        IApplicationSpecificActions IEnvironmentWindowCallback.CustomActions { get { return m_Item.Is2 ? m_Ui as IApplicationSpecificActions : null; } }
        void IEnvironmentWindowCallback.CloseRequest(bool force)
        {
            IEnvironmentWindow w = m_Window;
            m_Window = null;
            m_Item.Status = null; m_Item.CloseUi = null;
            w?.CloseWindow();
            Events.UiClosed(m_Item.DTMID, DefaultFunctionId);
        }

        public void Dispose() { }
    }

    /// <summary>The status area of an FDT 2 DTM's open window: online state, data source (device for the online window),
    /// modified flags and parameter summary (modified after an edit until an up/download), communication while one runs.</summary>
    internal class UiStatus : IUiStatusFacade
    {
        private readonly DTMListItem m_Item;
        private readonly bool m_Online;
        private bool m_Modified, m_Busy;
        internal UiStatus(DTMListItem item, bool online) { m_Item = item; m_Online = online; }
        private Guid Tag { get { return new Guid(m_Item.DTMID); } }
        public bool CommunicationInProgress { get { return m_Busy; } }
        public OnlineState OnlineState { get { return m_Item.State == DTMStateEnum.Online ? OnlineState.ConnectedOnline : OnlineState.NotConnectedStandby; } }
        public DataSource DataSource { get { return m_Online ? DataSource.Device : DataSource.DtmDataSet; } }
        public bool ServiceModeIsActive { get { return false; } }
        public string ServiceModeDescriptor { get { return ""; } }
        public ModificationInDtm ModifiedInDtm { get { return m_Modified ? ModificationInDtm.Different : ModificationInDtm.Equal; } }
        public ModificationInDevice? ModifiedInDevice { get { return null; } }
        public ParametersSummaryState ParameterSummaryState { get { return m_Modified ? ParametersSummaryState.Modified : ParametersSummaryState.Valid; } }
        public event CommunicationInProgressChangedEventHandler CommunicationInProgressChanged;
        public event DataSourceChangedHandler DataSourceChanged;
        public event ModifiedInDtmChangedEventHandler ModifiedInDtmChanged;
        public event ModifiedInDeviceChangedEventHandler ModifiedInDeviceChanged;
        public event ParametersSummaryStateChangedHandler ParametersSummaryStateChanged;
        public event OnlineStateChangedEventHandler OnlineStateChanged;
        public event ServiceModeActiveChangedHandler ServiceModeActiveChanged;
        internal void Online() { OnlineStateChanged?.Invoke(Tag, OnlineState, null); }
        internal void Communicating(bool busy) { m_Busy = busy; CommunicationInProgressChanged?.Invoke(Tag, busy); }
        internal void Changed(bool modified)
        {
            m_Modified = modified;
            ModifiedInDtmChanged?.Invoke(Tag, modified);
            ParametersSummaryStateChanged?.Invoke(ParameterSummaryState);
        }
    }

    /// <summary>The proxy of an FDT 1.2 DTM, resp. of an FDT 2 DTM: the frame tells them apart by type.</summary>
    internal class DTMProxy12 : DTMProxy, IFDT12xDTMProxy
    {
        internal DTMProxy12(DTMListItem item) : base(item) { }
        public object FDTDTM { get { return m_Item.Dtm; } }
    }

    internal class DTMProxy2 : DTMProxy, IFDT2DTMProxy
    {
        internal DTMProxy2(DTMListItem item) : base(item) { }
        public IDtm FDTDTM { get { return m_Item.Dtm as IDtm; } }
    }
}
