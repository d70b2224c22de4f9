namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// LOCALINSTALL element: LocalFile is the package file (a zip) in the "Files" folder beside the description.
    /// </summary>
    public class clsDataItemLocalInstall : clsDataItemBase
    {
        public string LocalFile
        {
            get { return GetAttribute("LocalFile"); }
        }
    }
}
