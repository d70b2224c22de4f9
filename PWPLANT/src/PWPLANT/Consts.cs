using PWID;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;


namespace PWPLANT
{
	/// <summary>
	/// Fixed class ids and the registry value name used by this add-in; changing an id breaks the
	/// registration and messages that refer to it.
	/// </summary>
	public class Consts
	{
        // GUIDs for the class
        public const string CCLASSID_ADDIN = "{46D40014-EF62-42a1-82D9-83CEF704E978}";

        // Registry keys (HKCU)
        public const string CREGPLANTVIEW_COLWIDTH = "ColWidth";


        // per Nachricht gesendete GUIDs
        public const string CCLASSID_CTRL_PLANTVIEW = "{4220B2E1-129A-4759-B39E-A0AA2295C523}";

        // per Nachricht gesendete GUIDs
        public const string CCLASSID_CTRL_ABOUT = "{7A1A8D95-1877-44f6-9919-B60297198F1C}";
        
	}

} // end namespace PWPLANT
