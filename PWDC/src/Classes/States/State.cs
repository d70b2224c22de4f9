/*
 * State identifiers for the UI and outcomes of initializing. Each enumState member carries a
 * Description with its display text, which can differ from the name, as PrepareDeviceExchange
 * shows as Exchange Device. Numbers are explicit and leave gaps after 8 and 27, so stored or
 * compared values stay fixed if members are moved.
 */
using System.ComponentModel;
namespace PWDC.Classes.States
{
	public enum enumState
	{
		[Description("Start")]
		Start = 0,
		[Description("Select connection")]
		SelectCommunication = 1,
		[Description("Connection Parameter")]
		CommunicationParameter = 2,
		[Description("Search")]
		Search = 3,
		[Description("Search Bridge")]
		SearchBridge = 4,
		[Description("Select Bridge")]
		SelectBridgeDevice = 5,
		[Description("Select Device")]
		SelectDevice = 6,
		[Description("Select DTM")]
		SelectDtm = 7,
		[Description("Device Parameter")]
		DeviceParameter = 8,
		[Description("Error")]
		Error = 20,
		[Description("DTM window")]
		DTMWindow = 21,
		[Description("Dashboard")]
		Dashboard = 22,
		[Description("Favorites")]
		Favorites = 23,
		[Description("Edit favorites")]
		EditFavorites = 24,
		[Description("Import favorites")]
		ImportFavorites = 25,
		[Description("Settings")]
		Settings = 26,
		[Description("Refresh device catalogue")]
		RefreshDeviceCatalogue = 27,
		[Description("Exchange Device")]
		PrepareDeviceExchange = 30,
	}

	public enum enumInitializeSuccess
	{
		Failed,
		SuccessStateChanged,
		Success
	}

}
