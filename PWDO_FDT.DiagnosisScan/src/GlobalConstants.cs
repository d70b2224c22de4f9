/*
 * Holds the shared constants of the diagnosis scan: identifiers, XPath expressions and attribute
 * names for FDT response XML, registry paths, a log file path and message texts. Two static
 * properties read the HKLM DiagnosisScan registry subkey lazily and cache what they get for later
 * calls.
 */
namespace PWDO_FDT.DiagnosisScan
{
  using System;
  using Microsoft.Win32;


  public class GlobalConstants
  {
    // constant values
    public const int ONE_BASED_INDEX = 1;

    public const string FDT_OBJECT_ID = "{000B4E73-6DAD-463d-83C2-5E9F886A113E}"; // FDT-DTMItem

    public const string HART_OBJECT_ID = "{AE54421D-842D-4d50-9DF6-E1CBA1AA5D8C}"; // HART-DeviceDTM
    public const string HART_PROTOCOL_ID = "036D1498-387B-11D4-86E1-00E0987270B9";

    public const string PROFIBUS_OBJECT_ID = "{508EA11E-D921-48c9-8B96-C71921E88A18}"; // PROFIBUS Device
    public const string PROFIBUS_PROTOCOL_ID = "036D1499-387B-11D4-86E1-00E0987270B9";

    public const string SLAVE_ADDRESS_XPATH = "x:FDT/x:DtmDevice/x:BusInformation/x:SlaveAddress"; //Version 2 & 1
    public const string SLAVE_ADDRESS_ATTRIBUTE_NAME = "slaveAddress";
    public const string SLAVE_ADDRESS_MASTERSLAVEBUS_XPATH = "x:FDT/x:DtmDevice/x:BusInformation/x:MasterSlaveBus"; //Version 1
    public const string SLAVE_ADDRESS_MASTERSLAVEBUS_ATTR_NAME = "busAddress";
    public const string FDT_TAG_XPATH = "x:FDT/x:DtmDevice"; //Version 1 & 2
    public const string FDT_TAG_ATTRIBUTE_NAME = "fdt:tag";
    public const string COMMUNICATION_REF_XPATH = "x:FDT/x:ConnectResponse"; //Version 1 & 2
    public const string COMMUNICATION_REF_ATTRIBUTE_NAME = "communicationReference";
    public const string HART_STATUS_XPATH = "x:FDT/x:DataExchangeResponse/x:Status"; //Version 1 & 2
    public const string DEVICE_STATUS_ATTRIBUTE_NAME = "deviceStatus";

    public const string CQUANEVEL_PATH_PLACEHOLDER = "$(QuaneVelPath)";
    /// <summary>
    /// Constant concatenation happens at compile time, so the value still holds the placeholder
    /// literally: "$(QuaneVelPath)\ScanComponents.log".
    /// </summary>
    public const string CLOGGING_FILE = GlobalConstants.CQUANEVEL_PATH_PLACEHOLDER + "\\ScanComponents.log";
    /// <summary>
    /// Unlike CREG_DIAGNOSIS_SCAN, this path includes the hive name.
    /// </summary>
    public const string CREG_KEYNAME_IsLogEnabled = "HKEY_LOCAL_MACHINE\\SOFTWARE\\QuaneVel\\QuaneVel 4.0\\DiagnosisScan"; //Version 1 & 2

    /// <summary>
    /// Relative to Registry.LocalMachine, as both properties below open it.
    /// </summary>
    public const string CREG_DIAGNOSIS_SCAN = "SOFTWARE\\QuaneVel\\QuaneVel 4.0\\DiagnosisScan"; // Registry information
    public const string CREG_VALUENAME_ISLOGENABLED = "IsLogEnabled";

    public const string MESSAGE_CheckResponseLog = @"Check response xml in above RESPONSE log entry.";
    public const string MESSAGE_CommunicationAlreadyCancelled = @"The communication has been already cancelled! This response will not be processed any further!";
    public const string DiagnosisScanErrorMessage = @"An error occurred during diagnosis scan for a device! The device state for this device is regarded as not supported.";
    /// <summary>
    /// Composite format string with one slot, {0}, for the DTM name.
    /// </summary>
    public const string DiagnosisScanErrorMessageDTM = @"An error occurred during diagnosis scan of DTM '{0}'! The device state for this DTM is regarded as not supported.";

    // private static variables
    private static RegistryKey mCREGKEY_DIAGNOSIS_SCAN = null; //Version 1 & 2

    /// <summary>
    /// CREGKEY_DIAGNOSIS_SCAN
    /// </summary>
    //Version 1 & 2
    public static RegistryKey CREGKEY_DIAGNOSIS_SCAN
    {
      get
      {
        // If the subkey does not exist, OpenSubKey returns null, the field stays null and the next
        // access tries again.
        if (mCREGKEY_DIAGNOSIS_SCAN == null)
        {
          RegistryKey rootKey = Registry.LocalMachine;
          // The single-argument OpenSubKey opens the key read-only, and the open key is kept in
          // the field.
          mCREGKEY_DIAGNOSIS_SCAN = rootKey.OpenSubKey(CREG_DIAGNOSIS_SCAN);
        }
        return mCREGKEY_DIAGNOSIS_SCAN;
      }
    }

    /// <summary>
    /// Three states: null means not read yet; true or false is the cached result.
    /// </summary>
    private static Nullable<bool> mIsLogEnabled = null; // ==> means: not yet initialized !!

    /// <summary>
    /// Flag is true if logging of send and response messages is enabled
    /// </summary>
    //Version 1 & 2
    public static bool IsLogEnabled
    {
      get
      {
        if (!mIsLogEnabled.HasValue)
        {
          try
          {
            RegistryKey rootKey = Microsoft.Win32.Registry.LocalMachine;
            RegistryKey regKey = rootKey.OpenSubKey(GlobalConstants.CREG_DIAGNOSIS_SCAN, false);

            // Only a string value counts; a value of another type gives null through "as" and
            // means disabled. A missing subkey makes regKey null, so this call throws and the
            // catch below applies.
            string isLogEnabled = regKey.GetValue(GlobalConstants.CREG_VALUENAME_ISLOGENABLED) as string;
            if (String.IsNullOrEmpty(isLogEnabled))
            {
              mIsLogEnabled = false; //not present ==> not enabled
            }
            else
            {
              // Only the exact text "1" enables logging; "true" or " 1" leave it disabled.
              mIsLogEnabled = (isLogEnabled == "1") ? true : false;
            }
          }
          catch
          {
            // A failed read is cached too, so the registry is not read again.
            mIsLogEnabled = false; //in case of an error ==> not enabled
          }
        }
        return mIsLogEnabled.Value;
      }
    }
  }
}
