/*
 * Node functions that IQuaneVelProjectNodeInt.FunctionAvailable can be asked about.
 */
namespace PWID.Intern.Enumerations
{
    public enum QuaneVelEnumNodeFunction
    {
        DOWNLOAD,
        HARDWARE_ORDERING,
        QuaneVelProject,
        QuaneVelPlugIn
    }
}
