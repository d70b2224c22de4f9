// Stands in for the FDT 2 .NET interface definitions (Fdt.Communication); written from this program's callers.
using System;
using Fdt.Dtm;
using Fdt.Dtm.Network;

namespace Fdt.Communication
{
    public interface ICommunicationChannel
    {
        IScanning Scanning { get; }
    }

    public interface IScanning
    {
        IAsyncResult BeginScanRequest(ScanRequest request, ProgressCallback<FdtList<DeviceScanInfo>> progressCallback, AsyncCallback callback, object asyncState);
        FdtList<DeviceScanInfo> EndScanRequest(IAsyncResult result);
        void CancelScanRequest(IAsyncResult result);
    }

    public enum ScanMode { AllAddresses }

    public class ScanRequest
    {
        public ScanRequest(Guid protocolId, ScanMode scanMode) { ProtocolId = protocolId; ScanMode = scanMode; }
        public Guid ProtocolId { get; private set; }
        public ScanMode ScanMode { get; private set; }
    }

    public class DeviceAddressInfo
    {
        public DeviceAddressInfo(Guid dtmSystemTag) { DtmSystemTag = dtmSystemTag; }
        public Guid DtmSystemTag { get; private set; }
        public DeviceAddress Address { get; set; }
        public Guid ProtocolId { get; set; }
    }

    public enum SetDeviceAddressMethod { Offline }

    public class CommunicationError
    {
    }
}
