/*
 * Lists the add-in types, implicitly numbered from NoGUI = 0 to Eclipse3x = 3.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumAddinTyp
    {
        NoGUI,
        CLIENT,
        Pro,
        Eclipse3x
    }
}
