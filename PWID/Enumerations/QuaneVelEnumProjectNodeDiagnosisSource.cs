/*
 * Lists the sources of a project node diagnosis; Undefined comes first and is zero.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumProjectNodeDiagnosisSource
    {
        Undefined,
        FDT,
        Protocol,
        DeviceUpdate
    }
}
