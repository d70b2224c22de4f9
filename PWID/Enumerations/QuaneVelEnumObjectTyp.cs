/*
 * Tags object kinds. Only UI has an explicit value, so the rest count up from it: AddinKernel is 1
 * and UserAuthentication is 23. Inserting a member renumbers every member after it.
 */
namespace PWID.Enumerations
{
    public enum QuaneVelEnumObjectTyp
    {
        UI = 0,
        AddinKernel,
        ADDIN,
        PLGAddIn,
        ClipboardAddIn,
        Tool,
        Control,
        ModalWindow,
        kernal,
        Database,
        Setting,
        PWIDTYP_FILE,
        Project,
        ProjectNode,
        ProjectnodeClipboard,
        Plant,
        IQuaneVelPlantNode,
        iQuaneVelObjectTypDataItem,
        Device,
        DeviceFunction,
        DTM,
        DTMDevice,
        ProjectScanDlg,
        UserAuthentication
    }
}
