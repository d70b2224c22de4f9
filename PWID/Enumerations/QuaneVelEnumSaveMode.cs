/*
 * Defines a flag set of save modes; AskForSave combined with ConfirmOpenRtfm gives 17, and noSave
 * sets no flags.
 */
namespace PWID.Enumerations
{
    [System.Flags]
    public enum QuaneVelEnumSaveMode
    {
        noSave = 0,
        AskForSave = 1,
        ConfirmOpenRtfm = 16
    }
}
