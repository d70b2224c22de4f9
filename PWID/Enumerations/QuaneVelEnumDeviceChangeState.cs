/*
 * Device change states with the explicit values NotConnected 0, Changed 1 and Unknown 2.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumDeviceChangeState
    {
        NotConnected = 0,
        Changed = 1,
        Unknown = 2
    }
}
