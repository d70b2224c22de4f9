// Stands in for the OEMFDTContainer runtime (the FDT container PWDO_FDT drives): the contract
// through which this stand-in runtime drives an installed stand-in DTM (stubs/Dtms).
using System;
using System.Windows.Forms;
using Fdt.Dtm;

namespace OEMFDTContainer.Runtime.Hosting
{
    /// <summary>A device type a DTM class offers; protocols as id and name.</summary>
    public class DtmDeviceType
    {
        public Guid Id; public string Name, Vendor, Version, Description;
        public string DeviceTypeId;    // the device type its devices report in a scan (FDT 2 identification), when it is not Name
        public Guid Protocol; public string ProtocolName;
        public bool IsCommunication;   // true: its channels offer Protocol, false: it requires Protocol
        public string[] Channels = new string[0];
    }

    /// <summary>What the runtime offers a DTM instance: its id and its parent's channel.</summary>
    public interface IDtmSite
    {
        string DtmId { get; }
        string Transaction(string request);   // sent over the parent's channel to this DTM's bus address
        void ParameterChanged();
        object Container { get; }              // FDT 1.2: the container for the DTM's callbacks (the frame's, when it intercepts)
        void CloseUi();                        // the DTM closes its open window (FDT 2: on its Cancel action)
    }

    /// <summary>Implemented by every installed stand-in DTM class (public, parameterless constructor).</summary>
    public interface IHostedDtm : IDisposable
    {
        DtmDeviceType[] DeviceTypes { get; }
        void Init(IDtmSite site, int deviceType);
        string Tag { get; set; }
        string Address { get; set; }
        byte[] Save();
        void Load(byte[] data);
        bool Upload();
        bool Download();
        DeviceScanInfo[] Scan(string channelId);
        string Transaction(string channelId, string address, string request);
        /// <summary>Connects to the device at the address on the channel (a child's connect); throws when no device answers there.</summary>
        void Connect(string channelId, string address);
        Control CreateUi(string functionId, bool online);   // online: the window of the device's values
        /// <summary>The DTM's report (HTML) of its device data.</summary>
        string Report(int reportId);
    }
}
