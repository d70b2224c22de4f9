/*
 * Declares the settings and localized text an add-in extension supplies to the topology scan:
 * device assignments, the master configuration mode, generic DTM use and several scan flags, plus
 * enumerations keying those strings and modes.
 */
using PWBaseAddin.TopologyScan.Classes;

namespace PWBaseAddin.TopologyScan.Interfaces
{
  public interface IAddinTopologyExtension
  {
    string GetString(enumLanguageId langid);
    clsDeviceAssignmentList DeviceAssignmentList { get; }
    enumMasterConfiguration MasterConfiguration { get; }
    enumUseGenericDtm UseGenericDTM { get; }
    bool ShowAllDevices {get;}
    bool Add100PercentMatch{get;}
    bool DoHardwareIdent{get;}
    bool AutoDisconnectAfterScan { get; }
    bool DoSafeCopy { get; }
  }
  public enum enumLanguageId
  {
    /// <summary>
    /// Numbering starts at one, so no member has the value zero and each later member counts up
    /// consecutively.
    /// </summary>
    MenuScanChannel = 1,
    MenuScanDevice,
    MenuExchangeDevice,
    MenuMarkAsNotScanned,
    MenuDTMFunctions,
    MenuUploadDevice,
    MenuDownloadDevice,
    UnkownDevice,
    IssuePrefix,
    IssueTypeScanNotSupported,
    IssueTypeDTMConfiguration,
    IssueTypeList,
    IssueTypeDeviceMatch,
    IssueTypeSetAddress,
    IssueTypeMessageBox,
    IssueTypeReasonSetAddress,
    IssueTypeReasonMessageBox,

    ScanConnect,
    ScanScan,
    ScanHardwareIdent,
    ScanAddDevices,
    ScanDone,
    ScanConnectError,
    ScanStartFailed,
    ScanStartNotSupportedDeviceType,
    ScanNoTransformationAvailable,
    ScanTransformationError,
    ScanResponseInvalid,
    ScanDeviceTransformationError,
    ScanAddDeviceError,
    ScanHardwareIdentDeviceAddressError,
    ScanHardwareIdentError,

    MsgMarkNodeAsNotScanned
  }
  /// <summary>
  /// Members are unnumbered, so DoNotShow is zero and is the value of an unset field of this type.
  /// </summary>
  public enum enumUseGenericDtm
  {
    DoNotShow,
    Show,
    ShowAndUse
  }
  public enum enumMasterConfiguration
  {
    Plugged,
    Configured,
    Issue,
  }
}
