/*
 * Declares the project node state enum, whose only member, HasNone, is zero.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumProjectNodeState
    {
        HasNone
    }
}
