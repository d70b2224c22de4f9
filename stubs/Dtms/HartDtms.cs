// Stand-in DTMs (devices) for the stand-in OEMFDTContainer runtime: a HART gateway with one channel that scans
// its bus and carries commands, and a HART device with a few parameters and a parameter window; each as an
// FDT 1.2 DTM (Jigfdt.Fdt100.IDtm) and as an FDT 2 DTM (Fdt.Dtm.IDtm). Diagnosis paths: HartDiagnosis.cs.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Fdt;
using Fdt.Communication;
using Fdt.Dtm;
using Fdt.Dtm.Channels;
using Fdt.Dtm.Ui;
using Fdt.Dtm.Network;
using OEMFDTContainer.Runtime.Hosting;

namespace StandInDtms
{
    public abstract class HartDtmBase : IHostedDtm
    {
        public static readonly Guid HartProtocol = new Guid("036D1498-387B-11D4-86E1-00E0987270B9");
        protected IDtmSite Site;
        public Dictionary<string, string> Values = new Dictionary<string, string>();
        public abstract DtmDeviceType[] DeviceTypes { get; }
        public virtual void Init(IDtmSite site, int deviceType) { Site = site; }
        public string Tag { get { string t; Values.TryGetValue("Tag", out t); return t ?? ""; } set { Values["Tag"] = value; } }
        public string Address { get; set; }
        internal string DtmId { get { return Site?.DtmId; } }
        internal object Container { get { return Site?.Container; } }
        public byte[] Save() { return Encoding.UTF8.GetBytes(HartBus.Format(Values)); }
        public void Load(byte[] data) { Values = HartBus.Parse(Encoding.UTF8.GetString(data)); }
        public virtual bool Upload() { return false; }
        public virtual bool Download() { return false; }
        public virtual DeviceScanInfo[] Scan(string channelId) { return new DeviceScanInfo[0]; }
        public virtual string Transaction(string channelId, string address, string request) { throw new InvalidOperationException("no channel"); }
        public virtual void Connect(string channelId, string address) { }
        public Control CreateUi(string functionId, bool online) { return new ParameterControl(this, online); }
        public string Report(int reportId)
        {
            return "<html><body><h1>" + System.Security.SecurityElement.Escape(DeviceTypes[0].Name + " " + Tag) + "</h1><table>"
                + string.Concat(Values.Select(kv => "<tr><td>" + System.Security.SecurityElement.Escape(kv.Key) + "</td><td>" + System.Security.SecurityElement.Escape(kv.Value) + "</td></tr>")) + "</table></body></html>";
        }
        /// <summary>FDT 1.2 (IDtmDocumentation): the device's parameters as documentation XML, which the frame prints through its DTMSTYLE.XSL.</summary>
        public string GetDocumentation(string functionCall)
        {
            Func<string, string> esc = System.Security.SecurityElement.Escape;
            return "<FDT xmlns=\"x-schema:DTMDocumentationSchema.xml\"><DtmDocumentation deviceType=\"" + esc(DeviceTypes[0].Name) + "\" vendor=\"" + esc(DeviceTypes[0].Vendor) + "\" tag=\"" + esc(Tag) + "\">"
                + string.Concat(Values.Select(kv => "<Parameter name=\"" + esc(kv.Key) + "\" value=\"" + esc(kv.Value) + "\"/>")) + "</DtmDocumentation></FDT>";
        }
        /// <summary>An FDT 1.2 DTM tells its container (the frame's, which passes it on to its observers); an FDT 2 DTM its site.</summary>
        internal void Changed() { if (this is Jigfdt.Fdt100.IDtm) ((Jigfdt.Fdt100.IDtmEvents)Container).OnParameterChanged(DtmId, ""); else Site?.ParameterChanged(); }
        internal void CloseUi() { Site?.CloseUi(); }
        /// <summary>FDT 1.2: asks the frame to print the parameter report (function 1).</summary>
        internal void Print() { ((Jigfdt.Fdt100.IDtmEvents)Container).OnPrint(DtmId, "<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:func=\"x-schema:DTMFunctionsSchema.xml\"><FDTFunctionCall func:functionId=\"1\"/></FDT>"); }
        public void Dispose() { Site = null; }

        protected static DtmDeviceType Type(string id, string name, bool comm, string description)
        {
            return new DtmDeviceType { Id = new Guid(id), Name = name, Vendor = "Stand-in Devices", Version = "1.0", Description = description, Protocol = HartProtocol, ProtocolName = "HART", IsCommunication = comm, Channels = comm ? new[] { "HART Channel 1" } : new string[0] };
        }
    }

    /// <summary>HART gateway: one channel; scans the bus and carries the devices' commands.</summary>
    public abstract class HartGatewayBase : HartDtmBase
    {
        public override void Init(IDtmSite site, int deviceType) { base.Init(site, deviceType); if (!Values.ContainsKey("Tag")) Tag = ""; }

        public override DeviceScanInfo[] Scan(string channelId)
        {
            return HartBus.Addresses.Select(a => HartBus.Parse(HartBus.Execute(a, "READ"))).Zip(HartBus.Addresses, (v, a) => new DeviceScanInfo
            {
                ProtocolId = HartProtocol, Address = new DeviceAddress { Address = a },
                Tag = new DeviceScanValue { ProtocolSpecificName = "Tag", Value = v["Tag"] },
                DeviceTypeId = new DeviceScanValue { ProtocolSpecificName = "DeviceType", Value = HartBus.DeviceType(a) },
                ManufacturerId = new DeviceScanValue { ProtocolSpecificName = "Manufacturer", Value = "Stand-in Devices" },
            }).ToArray();
        }

        public override string Transaction(string channelId, string address, string request) { return HartBus.Execute(address, request); }

        /// <summary>HART command 0 to the address: an error answer means no device is there.</summary>
        public override void Connect(string channelId, string address)
        {
            string answer = HartBus.Execute(address, "CMD0");
            if (answer.StartsWith("ERROR")) throw new InvalidOperationException(answer);
        }
    }

    /// <summary>HART device: Tag, Unit, LowerRange, UpperRange, Damping; upload reads them from the device, download writes them.</summary>
    public abstract class HartDeviceBase : HartDtmBase
    {
        public override void Init(IDtmSite site, int deviceType)
        {
            base.Init(site, deviceType);
            Values = HartBus.Values("", "bar", "0", "100", "0");
            Address = "0";   // a HART device's polling address as delivered
        }

        public override bool Upload() { Values = ReadDevice(); return true; }

        public override bool Download() { WriteDevice(Values); return true; }

        /// <summary>The device's values, read over the bus.</summary>
        internal Dictionary<string, string> ReadDevice()
        {
            string answer = Site.Transaction("READ");
            if (answer.StartsWith("ERROR")) throw new InvalidOperationException(answer);
            return HartBus.Parse(answer);
        }

        internal void WriteDevice(Dictionary<string, string> values)
        {
            string answer = Site.Transaction("WRITE " + HartBus.Format(values));
            if (answer != "OK") throw new InvalidOperationException(answer);
        }

        /// <summary>The status byte (command 0) read from the device as NE 107 state: bit 7 failure, bit 0 out of service, bit 4 function check.</summary>
        protected StatusFlag ReadStatus()
        {
            string answer = Site.Transaction("CMD0");
            int s;
            if (!int.TryParse(answer, out s)) throw new InvalidOperationException(answer);
            return (s & 0x80) != 0 ? StatusFlag.Failure : (s & 0x01) != 0 ? StatusFlag.OutOfService : (s & 0x10) != 0 ? StatusFlag.FunctionCheck : StatusFlag.Ok;
        }
    }

    public class HartGatewayFdt12 : HartGatewayBase, Jigfdt.Fdt100.IDtm, Jigfdt.Fdt100.IDtmChannel, Jigfdt.Fdt100.IDtmDocumentation
    {
        private HartFdtChannel m_Channel;
        public Jigfdt.Fdt100.IFdtChannelCollection GetChannels() { return new FdtChannels { m_Channel ?? (m_Channel = new HartFdtChannel(this)) }; }
        public override DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0001-4D4E-9A51-3C0A7E1B2001", "HART Gateway", true, "HART gateway with one channel (FDT 1.2)") }; } }
    }

    public class HartDeviceFdt12 : HartDeviceBase, Jigfdt.Fdt100.IDtm, Jigfdt.Fdt100.IDtmParameter, Jigfdt.Fdt100.IDtmDocumentation
    {
        /// <summary>The device's tag and bus address, as the frame's HART scan reads them.</summary>
        public string GetParameters(string parameterPath)
        {
            return "<FDT xmlns=\"x-schema:DTMParameterSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\"><DtmDevice fdt:tag=\"" + System.Security.SecurityElement.Escape(Tag)
                + "\"><BusInformation><SlaveAddress slaveAddress=\"" + (Address ?? "0") + "\"/></BusInformation></DtmDevice></FDT>";
        }
        /// <summary>Takes the bus address the frame writes into the parameters (SlaveAddress slaveAddress).</summary>
        public bool SetParameters(string parameterPath, string xmlDocument)
        {
            string address = System.Xml.Linq.XDocument.Parse(xmlDocument).Descendants().Select(e => (string)e.Attribute("slaveAddress")).FirstOrDefault(v => v != null);
            if (address == null) return false;
            Address = address;
            Changed();
            return true;
        }
        public override DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0002-4D4E-9A51-3C0A7E1B2001", "HART Device", false, "HART pressure/temperature device (FDT 1.2)") }; } }
    }

    public class HartGatewayFdt2 : HartGatewayBase, IDtm, IChannels
    {
        public override DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0003-4D4E-9A51-3C0A7E1B2001", "HART Gateway 2", true, "HART gateway with one channel (FDT 2)") }; } }
        public IChannels Channels { get { return this; } }
        public IHardwareInformation HardwareInformation { get { return null; } }
        public IOnlineOperation OnlineOperations { get { return null; } }
        public IDictionary<string, ICommunicationChannel> CommunicationChannels { get { return new Dictionary<string, ICommunicationChannel> { { "HART Channel 1", new HartChannel(this) } }; } }
    }

    public class HartDeviceFdt2 : HartDeviceBase, IDtm, IOnlineOperation
    {
        public override DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0004-4D4E-9A51-3C0A7E1B2001", "HART Device 2", false, "HART pressure/temperature device (FDT 2)") }; } }
        public IChannels Channels { get { return null; } }
        public IHardwareInformation HardwareInformation { get { return null; } }
        public IOnlineOperation OnlineOperations { get { return this; } }

        /// <summary>Reads the device status over the gateway (command 0) as NE 107 state.</summary>
        public IAsyncResult BeginReadDeviceStatus(ProgressCallback<DeviceStatus> progressCallback, AsyncCallback callback, object asyncState)
        {
            Func<DeviceStatus> read = () => new DeviceStatus { StatusFlag = ReadStatus() };
            return read.BeginInvoke(callback, asyncState);
        }

        public DeviceStatus EndReadDeviceStatus(IAsyncResult result)
        {
            return ((Func<DeviceStatus>)((System.Runtime.Remoting.Messaging.AsyncResult)result).AsyncDelegate).EndInvoke(result);
        }
    }

    /// <summary>The temperature device at bus address 1, with two DTMs that fit it: FDT 1.2 and FDT 2.</summary>
    public class HartTemperatureDeviceFdt12 : HartDeviceFdt12
    {
        public override DtmDeviceType[] DeviceTypes { get { return new[] { Type("6F1C2A10-0006-4D4E-9A51-3C0A7E1B2001", "HART Temperature Device", false, "HART temperature device (FDT 1.2)") }; } }
    }

    public class HartTemperatureDeviceFdt2 : HartDeviceFdt2
    {
        public override DtmDeviceType[] DeviceTypes
        {
            get
            {
                DtmDeviceType t = Type("6F1C2A10-0007-4D4E-9A51-3C0A7E1B2001", "HART Temperature Device 2", false, "HART temperature device (FDT 2)");
                t.DeviceTypeId = HartBus.DeviceType("1");
                return new[] { t };
            }
        }
    }

    /// <summary>The FDT 2 gateway's channel: a bus scan as an FDT 2 asynchronous call.</summary>
    internal class HartChannel : ICommunicationChannel, IScanning
    {
        private readonly HartGatewayBase m_Gateway;
        internal HartChannel(HartGatewayBase gateway) { m_Gateway = gateway; }
        public IScanning Scanning { get { return this; } }

        public IAsyncResult BeginScanRequest(ScanRequest request, ProgressCallback<FdtList<DeviceScanInfo>> progressCallback, AsyncCallback callback, object asyncState)
        {
            Func<FdtList<DeviceScanInfo>> scan = () => new FdtList<DeviceScanInfo>(m_Gateway.Scan("HART Channel 1"));
            return scan.BeginInvoke(callback, asyncState);
        }

        public FdtList<DeviceScanInfo> EndScanRequest(IAsyncResult result)
        {
            return ((Func<FdtList<DeviceScanInfo>>)((System.Runtime.Remoting.Messaging.AsyncResult)result).AsyncDelegate).EndInvoke(result);
        }

        public void CancelScanRequest(IAsyncResult result) { }
    }

    /// <summary>Parameter window: one text box per parameter. An FDT 1.2 DTM's window has a Print button, and its edits go to the
    /// DTM's data set at once. An FDT 2 DTM's window shows the data set, or the device's values in its online window, and offers the
    /// actions Ok (Apply: writes the edits to the data set, resp. the device), Cancel (takes the edits since then back and closes
    /// the window) and "Delivery values" (the values the device came with).</summary>
    public class ParameterControl : UserControl, IStandardActions, IApplicationSpecificActions
    {
        private readonly HartDtmBase m_Dtm;
        private readonly HartDeviceBase m_Device;   // the FDT 2 online window's device
        private readonly Dictionary<string, TextBox> m_Boxes = new Dictionary<string, TextBox>();
        private Dictionary<string, string> m_Kept;

        public ParameterControl(HartDtmBase dtm, bool online)
        {
            m_Dtm = dtm;
            bool fdt12 = dtm is Jigfdt.Fdt100.IDtm;
            m_Device = online && !fdt12 ? dtm as HartDeviceBase : null;
            m_Kept = m_Device != null ? m_Device.ReadDevice() : new Dictionary<string, string>(dtm.Values);
            var table = new TableLayoutPanel { Dock = DockStyle.Fill, ColumnCount = 2, AutoScroll = true };
            foreach (string name in m_Kept.Keys.ToList())
            {
                var box = new TextBox { Text = m_Kept[name], Width = 160, Name = name };
                if (fdt12) box.TextChanged += (s, e) => { dtm.Values[name] = box.Text; dtm.Changed(); };
                m_Boxes[name] = box;
                table.Controls.Add(new Label { Text = name, AutoSize = true });
                table.Controls.Add(box);
            }
            Controls.Add(table);
            if (fdt12)
            {
                var print = new Button { Text = "Print", Name = "Print" };
                print.Click += (s, e) => dtm.Print();
                table.Controls.Add(print);
            }
            Size = new System.Drawing.Size(300, 30 * m_Kept.Count + 20);
        }

        public FdtList<StandardActionItem> ActionItemSet
        {
            get { return new FdtList<StandardActionItem> { new StandardActionItem { ActionId = StandardActionId.Ok, Enabled = true }, new StandardActionItem { ActionId = StandardActionId.Cancel, Enabled = true } }; }
        }
        public FdtList<ApplicationSpecificActionItem> ApplicationSpecificActionItemSet
        {
            get { return new FdtList<ApplicationSpecificActionItem> { new ApplicationSpecificActionItem { ActionId = 1, Label = "Delivery values", Enabled = true } }; }
        }
#pragma warning disable 67   // the action sets do not change
        public event StandardActionItemSetChangedHandler StandardActionItemSetChanged;
        public event ApplicationSpecificActionHandler ApplicationSpecificActionItemSetChanged;
#pragma warning restore 67

        public void InvokeStandardAction(StandardActionId actionId)
        {
            if (actionId == StandardActionId.Ok) Apply();
            if (actionId != StandardActionId.Cancel) return;
            Show(m_Kept);
            m_Dtm.CloseUi();
        }

        public void InvokeApplicationSpecificAction(int actionId) { Show(HartBus.Values(m_Dtm.Tag, "bar", "0", "100", "0")); }

        private void Apply()
        {
            m_Kept = m_Boxes.ToDictionary(kv => kv.Key, kv => kv.Value.Text);
            if (m_Device != null) { m_Device.WriteDevice(m_Kept); return; }
            foreach (var kv in m_Kept) m_Dtm.Values[kv.Key] = kv.Value;
            m_Dtm.Changed();
        }

        private void Show(Dictionary<string, string> values)
        {
            TextBox box;
            foreach (var kv in values) if (m_Boxes.TryGetValue(kv.Key, out box)) box.Text = kv.Value;
        }
    }
}
