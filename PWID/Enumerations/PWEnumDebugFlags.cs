/*
 * Debug flag bits; NORMAL and ERROR can be combined, for example 1 | 2 = 3.
 */
namespace PWID.Enumerations
{
    [System.Flags]
    public enum PWEnumDebugFlags
    {
        NORMAL = 1,
        ERROR = 2
    }
}
