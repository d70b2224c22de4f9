/*
 * Error modes; @continue needs the @ prefix because continue is a C# keyword.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumErrorMode
    {
        @continue = 0,
        stop = 1
    }
}
