/*
 * Lists window display modes, numbered implicitly from Docked at zero up to AlwaysShowOnTop at
 * four.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumWindowDisplayTyp
    {
        Docked,
        Document,
        Normal,
        UserWindow,
        AlwaysShowOnTop
    }
}
