/*
 * Dark or light display scheme; Dark is zero, so it is the default.
 */
namespace PWDC.Classes
{
    public enum enumRepresentation
    {
        Dark,
        Light
    }
}
