namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// Yes/No flag used in update data.
    /// </summary>
    public enum enumYesNo
    {
        Yes,
        No
    }
}
