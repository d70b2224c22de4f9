/*
 * Host-side UI services: dialogs, message boxes, progress, wait window, help and state views.
 * InvokeRequired and BeginInvoke follow the WinForms pattern for marshalling calls onto the UI
 * thread. ShowDialog(Form) returns nothing, so callers such as FactoryShowDialog read the form's
 * DialogResult afterwards.
 */
using System;
using System.Windows.Forms;
using PWDC.Classes.States;
using PWID.Enumerations;

namespace PWDC.Interfaces
{
    public interface IDCUiWrapper
    {
        IWin32Window Parent { get; }
        bool InvokeRequired { get; }
		bool ControlInitializationActive { get; set; }
        IAsyncResult BeginInvoke(Delegate method, params object[] args);
        bool ShowDeviceDtmUi(QuaneVelEnumUserinterfaceType uitype, string uiinfo);
        bool CloseControl(enumState? state = null);
        void ShowStateUI(clsState state, bool force = false);
        DialogResult ShowDialog(CommonDialog dlg);
        void ShowDialog(Form frm);
        void MessageBox(string text, enumMsgBoxButtons buttons, params Action[] actionlist);
        void SetProgress(float progress);
        void ShowHelp();
        void ShowWaitWindow(string title);
        void HideWaitWindow();
		void ShowStateList();
    }
}
