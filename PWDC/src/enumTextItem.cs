/*
 * Keys for user-facing texts, each with its English wording in a Description attribute;
 * frmSaveMyScan, for example, passes TemplateAlreadyExists to Addin.GetText for its overwrite
 * question. Values are explicit and run from 0 to 50 without gaps, so a new entry takes the next
 * free number instead of shifting others. Some wordings contain %s1 and %s2 placeholders for
 * inserted values.
 */
using System.ComponentModel;

namespace PWDC
{
	public enum enumTextItem
	{
		/// <summary>
		/// None is zero, the enum's default, and its text is empty.
		/// </summary>
		[Description("")]
		None = 0,
		[Description("Add device")]
		AddDevice = 1,
		/// <summary>
		/// The \n escape splits this question over two lines.
		/// </summary>
		[Description("Are you sure to cancel the rebuild of the device catalog?\nIf you cancel the rebuild no new devices will be available.")]
		CancelScanDtms = 2,
		[Description("Connect device")]
		ConnectDevice = 3,
		[Description("Download device")]
		DownloadDevice = 4,
		[Description("Create new QuaneVel device catalog?")]
		CreateDeviceCatalog = 5,
		[Description("Disconnect device")]
		DisconnectDevice = 6,
		[Description("Download")]
		Download = 7,
		[Description("One moment please")]
		OneMoment = 8,
		[Description("Remove device")]
		RemoveDevice = 9,
		[Description("Dark (Std)")]
		RepresentationDark = 10,
		[Description("Light")]
		RepresentationLight = 11,
		[Description("Scan %s1")]
		ScanChannel = 12,
		[Description("Scan active one moment please")]
		ScanActive = 13,
		[Description("Refresh device catalogue")]
		ScanDeviceCatalogue = 14,
		/// <summary>
		/// frmSaveMyScan.btOK_Click shows this as a Yes/No/Cancel question, where Yes overwrites,
		/// No closes without OK and Cancel keeps the dialog open.
		/// </summary>
		[Description("Template already exists. Overwrite template?")]
		TemplateAlreadyExists = 15,
		[Description("Close user interface")]
		UnloadWindow = 16,
		[Description("Upload")]
		Upload = 17,
		[Description("Upload device")]
		UploadDevice = 18,
		[Description("Internal Error no matching device found.")]
		NoMatchFound = 19,
		[Description("Start Scan failed")]
		StartScanFailed = 20,
		[Description("No communication topology node available")]
		NoTopologyNode = 21,
		[Description("Scan is not possible for communication dtm. Child dtms found.")]
		ScanEngineInvalidState = 22,
		[Description("Scan did not find a matching dtm")]
		ScanEngineNothingFound = 23,
		[Description("Reset PWDC project data")]
		ResetProjectData = 24,
		[Description("Load PWDC project data")]
		LoadProjectData = 25,
		[Description("Initialize communication")]
		InitializeCommunication = 26,
		[Description("No device found")]
		NoDeviceFound = 27,
		[Description("No dtm selected")]
		NoDtmSelected = 28,
		[Description("Upload not possible")]
		UploadFailed = 29,
		[Description("Shutdown PWDC")]
		Shutdown = 30,
		/// <summary>
		/// The angle brackets around %s1 are literal text.
		/// </summary>
		[Description("Last scan <%s1>")]
		LastScan = 31,
		[Description("Empty template project not supported.")]
		EmptyTemplateNotSupported = 32,
		[Description("Communication dtm not found (%s1)")]
		CommunicationDtmNotFound = 33,
		[Description("Device Error")]
		DeviceError = 34,
		[Description("Prepare device exchange")]
		PrepareDeviceExchange = 35,
		/// <summary>
		/// From here to the end every name starts with Msg, and several insert a value at %s1.
		/// </summary>
		[Description("Add DTM %s1 failed")]
		MsgErrorAddDevice = 36,
		[Description("Load project failed")]
		MsgErrorLoadProject = 37,
		[Description("Connect %s1 failed")]
		MsgErrorConnectNode = 38,
		[Description("Disconnect %s1 failed")]
		MsgErrorDisconnectNode = 39,
		[Description("Download for device %s1 failed.")]
		MsgErrorDownloadNode = 40,
		[Description("Upload for device %s1 failed.")]
		MsgErrorUploadNode = 41,
		/// <summary>
		/// Two placeholders: %s1 follows Action, and %s2 follows Error on a second line.
		/// </summary>
		[Description("Action %s1 failed.\nError: %s2")]
		MsgActionError = 42,
		[Description("Are you sure to download data to device?")]
		MsgStartDownload = 43,
		[Description("Delete selected favorites?")]
		MsgDeleteFavorites = 44,
		[Description("Import selected favorites?")]
		MsgImportFavorites = 45,
		[Description("Start device exchange?")]
		MsgStartExchangeDevice = 46,
		/// <summary>
		/// By the wording, %s1 is the new device and %s2 the one whose data would be reused.
		/// </summary>
		[Description("Device exchange is not possible. The new device <%s1> could not use device data of device <%s2>.")]
		MsgExchangeDevicesDoNotMatch = 47,
		[Description("Device exchange is not possible, there is no address infomation available for newly found device.")]
		MsgExchangeDevicesNotPossibleNoAddressInfo = 48,
		[Description("Device data was successfully exchanged. Please check device data of echanged device.")]
		MsgExchangeDeviceDone = 49,
		/// <summary>
		/// Last value; a new text takes 51.
		/// </summary>
		[Description("PWDC is now ready for device exchange, connect the new device with your PC. Press OK to complete the device exchange.")]
		MsgExchangeReady = 50
	}
}
