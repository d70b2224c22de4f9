namespace PWPROJECT3
{
    /// <summary>
    /// PWPROJECT Consts
    /// </summary>
    /// <remarks>
    /// </remarks>
    public class Consts
    {
		// Class-Ids for Addin and Controls
		public const string CCLASSID_ADDIN                = "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}";

	    //Registry Path
        //ProjectView
        public const string CREGPROJECTVIEW_COLWIDTH      = "ColWidth";
        /// <summary>
        /// Value names for the project view column settings stored under the current user path.
        /// </summary>
        public const string CREGPROJECTVIEW_COLSORT       = "ColSort";
        public const string CREGPATH_CURRENTUSER          = "Software\\QuaneVel\\QuaneVel 4.0\\Settings";
		public const string CREGPATH_HKEYLOCALMACHINE     = "Software\\QuaneVel\\QuaneVel 4.0\\PWADDIN";

        //Control in ProjectView meets DTM
        public const string CCLASSID_CTRL_PROJECTVIEW     = "{938C697A-8182-452e-9B52-FCC9D404F7F1}";
        //Control in ProjectView meets About
        public const string CCLASSID_CTRL_ABOUT           = "{748BADF8-1203-4945-92D1-FBFA1B0D3DEC}";
    }
}
