// Stands in for the FDT 2 .NET interface definitions (Fdt.Dtm, Fdt.Dtm.Channels, Fdt.Dtm.Network,
// Fdt.Dtm.DataAccess); written from this program's callers.
using System;
using System.Collections.Generic;
using Fdt.Communication;
using Fdt.Dtm.Network;

namespace Fdt.Dtm
{
    public interface IDtm
    {
        Channels.IChannels Channels { get; }
        IHardwareInformation HardwareInformation { get; }
        IOnlineOperation OnlineOperations { get; }
    }

    public interface IHardwareInformation
    {
        IAsyncResult BeginHardwareScan(Guid protocolId, ProgressCallback<DeviceScanInfo> progressCallback, AsyncCallback callback, object asyncState);
        DeviceScanInfo EndHardwareScan(IAsyncResult result);
        void CancelHardwareScan(IAsyncResult result);
    }

    public interface IOnlineOperation
    {
        IAsyncResult BeginReadDeviceStatus(ProgressCallback<DeviceStatus> progressCallback, AsyncCallback callback, object asyncState);
        DeviceStatus EndReadDeviceStatus(IAsyncResult result);
    }

    public enum StatusFlag { Ok, Failure, FunctionCheck, MaintenanceRequired, OutOfService }

    public class DeviceStatus
    {
        public StatusFlag StatusFlag { get; set; }
    }

    public enum DeviceSupportLevel { GenericSupport, ProfileSupport, BlockSpecificProfileSupport, SpecificSupport, IdentSupport }

    public enum OnlineState { Inactive, NotConnectedStandby, Connecting, ConnectedCheckingDevice, ConnectedOnline, Disconnecting, NotConnectedDisturbed }

    public delegate void OnlineStateChangedEventHandler(Guid dtmSystemTag, OnlineState onlineState, CommunicationError error);
    public delegate void CommunicationInProgressChangedEventHandler(Guid dtmSystemTag, bool isCommunicating);

    public class DeviceScanValue
    {
        public string ProtocolSpecificName { get; set; }
        public string Value { get; set; }
    }

    public class DeviceIdentValue<T>
    {
        public string ProtocolSpecificName { get; set; }
        public T Value { get; set; }
        public FdtList<RegularExpression> RegularExpressions { get; set; }
    }

    public class RegularExpression
    {
        public string Text { get; set; }
    }

    public enum ConnectMode { Full }

    public class DeviceScanInfo
    {
        public Guid ProtocolId { get; set; }
        public DeviceAddress Address { get; set; }
        public DeviceScanValue Tag { get; set; }
        public DeviceScanValue DeviceTypeId { get; set; }
        public DeviceScanValue ManufacturerId { get; set; }
        public DeviceScanValue SerialNumber { get; set; }
        public DeviceScanValue HardwareRevision { get; set; }
        public DeviceScanValue SoftwareRevision { get; set; }
        public FdtList<DeviceScanValue> ProtocolSpecificProperties { get; set; }
        public FdtList<DeviceScanValue> DeviceSpecificProperties { get; set; }
    }

    public class DeviceIdentInfo
    {
        public DeviceSupportLevel SupportLevel { get; set; }
        public DeviceIdentValue<string> DeviceTypeId { get; set; }
        public DeviceIdentValue<string> ManufacturerId { get; set; }
        public DeviceIdentValue<string> HardwareRevision { get; set; }
        public DeviceIdentValue<string> SoftwareRevision { get; set; }
        public FdtList<DeviceIdentValue<string>> ProtocolSpecificProperties { get; set; }
        public FdtList<DeviceIdentValue<string>> DeviceSpecificProperties { get; set; }
    }
}

namespace Fdt.Dtm.Channels
{
    public interface IChannels
    {
        IDictionary<string, ICommunicationChannel> CommunicationChannels { get; }
    }
}

namespace Fdt.Dtm.Network
{
    public class DeviceAddress
    {
        public string Address { get; set; }
    }
}

namespace Fdt.Dtm.DataAccess
{
    public enum ModificationInDtm { Equal, Different, NotAvaliable }
    public enum ModificationInDevice { Equal, Different }

    public delegate void ModifiedInDtmChangedEventHandler(Guid dtmSystemTag, bool modifiedInDtm);
    public delegate void ModifiedInDeviceChangedEventHandler(Guid dtmSystemTag, bool modifiedOnline);
}
