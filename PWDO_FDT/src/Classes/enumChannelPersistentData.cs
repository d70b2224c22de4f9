namespace PWDO_FDT.Classes
{
    /// <summary>Keys of a channel's persistent data (the names are stored).</summary>
    internal enum enumChannelPersistentData
    {
        Data,
        DataId,
        Name,
        SingleChannel,
        Visible,
        ChangeDate,
        CreationDate,
        Comment
    }
}
