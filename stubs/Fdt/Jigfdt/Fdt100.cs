// Stands in for the FDT 1.2 interface definitions (COM interop Jigfdt.Fdt100); written from this program's callers.
// The channel interfaces IDtmChannel, IFdtChannel, IFdtChannelCollection, IFdtChannelSubTopology(2) are the
// files in PWBaseAddin/src/Jigfdt/Fdt100, compiled into this assembly.
namespace Jigfdt.Fdt100
{
    public interface IFdtContainer
    {
        string GetXmlSchemaPath();
        bool LockDataSet(string systemTag);
        bool SaveRequest(string systemTag);
        bool UnlockDataSet(string systemTag);
    }

    public interface IFdtTopology
    {
        string CreateChild(string deviceType, string channelPath);
        bool DeleteChild(string systemTag, string channelPath);
        string GetChildNodes(string systemTag, string channelPath);
        IDtm GetDtmForSystemTag(string systemTag);
        string GetDtmInfoList();
        string GetParentNodes(string systemTag);
        bool MoveChild(string systemTag, string destinationchannelPath);
        bool ReleaseDtmForSystemTag(string systemTag);
    }

    public interface IFdtBtmTopology
    {
        string CreateChild(string deviceType, string channelPath);
        bool DeleteChild(string systemTag, string channelPath);
        string GetChildNodes(string systemTag, string channelPath);
        IBtm GetBtmForSystemTag(string systemTag);
        string GetBtmInfoList();
        string GetParentNodes(string systemTag);
        bool MoveChild(string systemTag, string destinationchannelPath);
        bool ReleaseBtmForSystemTag(string systemTag);
    }

    public interface IFdtActiveX
    {
        bool CloseActiveXControlRequest(string invokeId);
        bool OpenActiveXControlRequest(string systemTag, string functionCall);
    }

    public interface IFdtActiveX2
    {
        bool CloseChannelActiveXControlRequest(string invokeId);
        bool OpenChannelActiveXControlRequest(string channelPath, string functionCall);
        bool OpenDialogActiveXControlRequest(string systemTag, string functionCall);
        bool OpenDialogChannelActiveXControlRequest(string channelPath, string functionCall);
    }

    public interface IFdtDialog
    {
        string UserDialog(string systemTag, string userMessage);
    }

    public interface IFdtBulkData
    {
        string GetInstanceRelatedPath(string systemTag);
        string GetProjectRelatedPath(string systemTag);
    }

    public interface IFdtChannelScan
    {
        bool CancelAction(string invokeId);
        bool ScanRequest(string invokeId, string protocolId);
    }

    public interface IFdtCommunication
    {
        void Abort(string communicationReference);
        bool ConnectRequest(IFdtCommunicationEvents callBack, string invokeId, string protocolId, string xmlDocument);
        bool DisconnectRequest(string invokeId, string xmlDocument);
        bool TransactionRequest(string invokeId, string xmlDocument);
    }

    public interface IFdtCommunicationEvents
    {
        void OnAbort(string communicationReference);
        void OnConnectResponse(string invokeId, string response);
        void OnDisconnectResponse(string invokeId, string response);
        void OnTransactionResponse(string invokeId, string response);
    }

    /// <summary>
    /// IDtm is empty in this stub, while the FDT 1.2 IDtm interface declares the methods a frame
    /// calls on a DTM, so nothing can be called through it here.
    /// </summary>
    public interface IDtm
    {
    }

    public interface IDtm2
    {
    }

    public interface IBtm
    {
    }

    public interface IDtmEvents
    {
        void OnApplicationClosed(string invokeId);
        void OnChannelFunctionChanged(string systemTag, string channelPath);
        void OnDownloadFinished(string invokeId, bool success);
        void OnErrorMessage(string systemTag, string errorMessage);
        void OnFunctionChanged(string systemTag);
        void OnInvokedFunctionFinished(string invokeId, bool success);
        void OnNavigation(string systemTag);
        void OnOnlineStateChanged(string systemTag, bool onlineState);
        void OnParameterChanged(string systemTag, string parameter);
        void OnPreparedToRelease(string systemTag);
        void OnPreparedToReleaseCommunication(string systemTag);
        void OnPrint(string systemTag, string functionCall);
        void OnProgress(string systemTag, string title, short percent, bool show);
        void OnScanResponse(string invokeId, string response);
        void OnUploadFinished(string invokeId, bool success);
    }

    public interface IDtmEvents2
    {
        void OnStateChanged(string systemTag, string xmldoc);
    }

    public interface IDtmScanEvents
    {
        void OnScanHardwareResponse(string invokeId, string response);
        void OnScanResponse(string invokeId, string response);
    }

    public interface IDtmAuditTrailEvents
    {
        void OnAuditTrailEvent(string systemTag, string logEntry);
        bool OnEndTransaction(string systemTag);
        bool OnStartTransaction(string systemTag);
    }

    public interface IDtmRedundancyEvents
    {
        bool OnAddedRedundantChild(string systemTag, string channelPath);
        bool OnRemovedRedundantChild(string systemTag, string channelPath);
    }

    public interface IDtmSingleDeviceDataAccess
    {
        bool CancelRequest(string invokeId);
        bool ItemListRequest(string invokeId);
        bool ReadRequest(string invokeId, string itemSelectionList);
    }

    public interface IDtmSingleDeviceDataAccessEvents
    {
        void OnDeviceItemListChanged(string systemTag);
        void OnItemListResponse(string invokeId, string response);
        void OnReadResponse(string invokeId, string response);
        void OnWriteResponse(string invokeId, string response);
    }

    public interface IDtmSingleInstanceDataAccessEvents
    {
        void OnInstanceItemListChanged(string systemTag);
    }

    public interface IDtmDocumentation
    {
        string GetDocumentation(string functionCall);
    }

    public interface IDtmParameter
    {
        string GetParameters(string parameterPath);
        bool SetParameters(string parameterPath, string xmlDocument);
    }

    public interface IDtmHardwareIdentification
    {
        bool CancelAction(string invokeId);
        bool ScanHardwareRequest(string invokeId, string request);
    }
}
