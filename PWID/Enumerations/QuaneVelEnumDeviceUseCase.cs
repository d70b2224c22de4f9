/*
 * Lists the device use cases. The values are implicit, so Online is 0 and each later member is one
 * higher, up to managed = 18; inserting a member shifts every value after it.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumDeviceUseCase
    {
        Online,
        Connect,
        Upload,
        Download,
        UploadDownload,
        UploadDownloadChanged,
        ParameterOnline,
        Local,
        Server,
        Clipboard,
        FrameCommunication,
        Aquisition,
        AutomaticModelDifferenceCheck,
        ScanCapableGateway,
        DEVICE_CHANGE,
        device_ExchaningDevice,
        DeviceUseCaseConfiguration,
        duGeneric,
        managed
    }
}
