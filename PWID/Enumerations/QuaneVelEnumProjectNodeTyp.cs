/*
 * Lists project node kinds, numbered implicitly from Device at zero to DeviceCollection at seven.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumProjectNodeTyp
    {
        Device,
        Gateway,
        Channel,
        Module,
        Folder,
        HOST_PC,
        DeviceAgent,
        DeviceCollection
    }
}
