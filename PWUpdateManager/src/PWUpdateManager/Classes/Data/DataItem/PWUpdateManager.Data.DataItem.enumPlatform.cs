namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// Target platform of an update package. X86 is the only value.
    /// </summary>
    public enum enumPlatform
    {
        X86
    }
}
