/*
 * Lists window kinds: Workspace is zero, the default, and Progress is one.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumWindowTyp
    {
        Workspace,
        Progress
    }
}
