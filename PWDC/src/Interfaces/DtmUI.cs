/*
 * Internal contracts: one exposes editable state text, the other shows or closes a device UI.
 */
using System.Windows.Forms;


using PWID.Enumerations;



namespace PWDC.Interfaces
{
    internal interface IDCState
    {
        string StateText { get; set; }
    }

    internal interface IDtmUI
    {
        bool CloseControl();
        bool ShowUi(QuaneVelEnumUserinterfaceType uitype, string uiinfo);
        bool ShowDefaultUi();
    }
}
