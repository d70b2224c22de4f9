/*
 * Lists node connection states with fixed values, so each name keeps its number; Undefined is
 * zero, the default value.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumNodeOnlineState
    {
        Undefined = 0,
        Offline = 1,
        Connecting = 2,
        Connected = 3,
        Online = 4,
        Partial = 5,
        Closing = 6,
        NotConnectable = 7,
        OnlineWithQuickScan = 8,
        OnlineWithFullScan = 9
    }
}
