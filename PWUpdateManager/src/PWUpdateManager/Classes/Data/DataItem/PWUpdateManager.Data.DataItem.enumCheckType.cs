namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// How an installed component is detected. With NONE, no check is made.
    /// </summary>
    public enum enumCheckType
    {
        NONE,
        REGKEY
    }
}
