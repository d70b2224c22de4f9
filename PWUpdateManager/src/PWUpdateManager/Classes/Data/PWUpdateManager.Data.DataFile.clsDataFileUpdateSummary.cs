using PWID.Enumerations;
using PWUtil5;


namespace PWUpdateManager.Classes.Data
{
    /// <summary>
    /// Element names used in update data files. Renaming a value breaks reading of existing files.
    /// </summary>
    public static class clsDataFileConsts
    {
        public const string CELEMENT_MAIN = "PWUPDATEMANAGER";
        public const string CELEMENT_MAINDESCRIPTION = "PWUPDATEMANAGER_DESCRIPTION";
        public const string CELEMENT_COMPONENT = "COMPONENT";
        public const string CELEMENT_VERSION = "VERSION";

        public const string CELEMENT_DESCRIPTION = "DESCRIPTION";

        public const string CELEMENT_LOCALINSTALL = "LOCALINSTALL";
        public const string CELEMENT_INSTALL = "INSTALL";
        public const string CELEMENT_FILE = "FILE";
        public const string CELEMENT_TEXT = "TEXT";

        public const string CELEMENT_VERSIONINFO_VERSION = "VERSIONINFO_VERSION";
        public const string CELEMENT_VERSIONINFO_DATE = "VERSIONINFO_DATE";


        /// <summary>
        /// Names the element that holds the registry key used by the REGKEY check.
        /// </summary>
        public const string CELEMENT_REGKEY = "REGKEY";
    }
}
