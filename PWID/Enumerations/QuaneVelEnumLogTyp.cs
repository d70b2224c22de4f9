/*
 * Log categories, implicitly numbered from Ignore = 0 to COMMUNICATION_LOG = 5.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumLogTyp
    {
        Ignore,
        CONSOLE_LOG,
        TRACE_LOG,
        USER_ERROR_LOG,
        SYSTEM_ERROR_LOG,
        COMMUNICATION_LOG
    }
}
