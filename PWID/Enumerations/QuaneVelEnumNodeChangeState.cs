/*
 * Lists the change states a node can report, numbered from NOCHANGE at zero to ChangedWriteBack at
 * four.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumNodeChangeState
    {
        NOCHANGE = 0,
        CHANGED = 1,
        ADDED = 2,
        ChangedDownload = 3,
        ChangedWriteBack = 4
    }
}
