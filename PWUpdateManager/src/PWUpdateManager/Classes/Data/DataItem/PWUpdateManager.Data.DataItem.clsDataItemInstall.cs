namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// INSTALL element: Stub is the program started from the unpacked package, RequiresAdminRights Yes or No.
    /// </summary>
    public class clsDataItemInstall : clsDataItemBase
    {
        public string Stub
        {
            get { return GetAttribute("Stub"); }
        }

        public enumYesNo RequiresAdminRights
        {
            get { return GetYesNo("RequiresAdminRights"); }
        }
    }
}
