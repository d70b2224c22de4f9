/*
 * Shared identifiers for the add-in: its class id, catalogue ids, and the registry subkey and
 * value names under which per-user settings are written and read back.
 */
namespace PWTopologyScan
{
    public class  Consts
    {
      public const string CCLASSID_ADDIN = "{626AE439-775D-46E1-AC37-260AED5E0561}";
      public const string CCATALOG_CLASSID_ADDIN = "{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}";
      public const string CCATALOG_UIADDDEVICETOPOLOGYSCAN = "####ADDDEVICETOPOLOGYSCAN####";
      /// <summary>
      /// CREG_SETTINGS is the subkey name; the CREG_ constants below it are value names.
      /// </summary>
      public const string CREG_SETTINGS  = "Settings";
      public const string CREG_COLWIDTH = "ColWidth";
      public const string CREG_COLSORT = "ColSort";
      public const string CREG_SPLITPOS = "SplitPosition";
      public const string CREG_USEGENERICDTM  = "UseGenericDTM";
      public const string CREG_MASTERCONFIGURATION  = "MasterConfiguration";

    }
}
