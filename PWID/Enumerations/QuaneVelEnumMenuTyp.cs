/*
 * Lists the menu kinds. The values are implicit, from Main = 0 to Sub_DTM_Config_Communication =
 * 16, so reordering members changes their numbers.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumMenuTyp
    {
        Main,
        View,
        PROJECTVIEW,
        ProjectTree,
        ProjectNavigationTreeProject,
        ProjectNode,
        Device,
        DeviceAdditional,
        DeviceCommand,
        DeviceParameter,
        DeviceScan,
        Function,
        Print,
        TypeManagerCommand,
        Sub_DataExchange,
        Sub_DTM_Config_Business_Logic,
        Sub_DTM_Config_Communication
    }
}
