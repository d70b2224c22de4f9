/*
 * Lists diagnosis states with explicit values. No member is 6, and Wait and Unknown sit at 254 and
 * 255.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumProjectNodeDiagnosisState
    {
        NotSupported = 0,
        FunctionCheck = 1,
        MaintenanceRequired = 2,
        OutOfService = 3,
        Failure = 4,
        Undefined = 5,
        OK = 7,
        Wait = 254,
        Unknown = 255
    }
}
