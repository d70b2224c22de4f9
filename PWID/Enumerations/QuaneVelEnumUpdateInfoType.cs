/*
 * Lists update info kinds: None is zero, the default, and Download is one.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumUpdateInfoType
    {
        None,
        Download
    }
}
