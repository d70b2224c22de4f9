namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// Kind of installer file. Unknown covers any file type not listed.
    /// </summary>
    public enum enumInstallFileType
    {
        Unknown,
        Zip,
        Exe
    }
}
