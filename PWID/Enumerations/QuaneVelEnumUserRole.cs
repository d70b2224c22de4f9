/*
 * Lists user roles with explicit values, from None at zero up to ProjectImport at eight.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumUserRole
    {
        None = 0,
        Observer = 1,
        Operator = 2,
        Maintenance = 3,
        Engineer = 4,
        Administrator = 5,
        ProjectmanagerExtend = 6,
        Service = 7,
        ProjectImport = 8
    }
}
