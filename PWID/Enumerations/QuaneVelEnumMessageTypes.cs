/*
 * Message box style values meant to be ORed together, for example YesNo | Question gives 4 | 32 =
 * 36.
 */
namespace PWID.Enumerations
{
    [System.Flags]
    public enum QuaneVelEnumMessageTypes
    {
        Ok = 0,
        OkCancel = 1,
        AbortRetryIgnore = 2,
        YesNoCancel = 3,
        YesNo = 4,
        RetryCancel = 5,
        /// <summary>
        /// The icon values are multiples of 16 and sit above the button sets 0 to 5.
        /// </summary>
        vbCritical = 16,
        Question = 32,
        Warning = 48,
        Information = 64,
        Default2 = 256,
        Default3 = 512,
        /// <summary>
        /// These MB_ members carry the values of the Win32 flags of the same names.
        /// </summary>
        MB_SETFOREGROUND = 65536,
        MB_RIGHT = 524288,
        MB_RTLREADING = 1048576,
        MB_SERVICE_NOTIFICATION = 2097152
    }
}
