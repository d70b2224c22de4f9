/*
 * Message results; Ok 1 through No 7 carry the same values as the Win32 IDOK to IDNO return codes.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumMessageReturn
    {
        None = 0,
        Ok = 1,
        Cancel = 2,
        Abort = 3,
        Retry = 4,
        Ignore = 5,
        Yes = 6,
        No = 7
    }
}
