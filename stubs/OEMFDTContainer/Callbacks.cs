// Stands in for the OEMFDTContainer runtime: the environment callbacks a frame gives the runtime
// (OEMFDTContainer.Runtime.Callbacks), written from PWDO_FDT's implementations of them.
using System;
using System.Windows.Forms;
using Fdt.ClrExtension;
using Fdt.Dtm.Ui;
using Jigfdt.Fdt100;
using OEMFDTContainer.Runtime.Data;

namespace OEMFDTContainer.Runtime.Callbacks
{
    public interface IEnvironment
    {
        IDBAdapter2 Database { get; }
        IDTMCallbackInterceptor CallbackInterceptor { get; }
        IClrExtensionManager ClrExtensionManager { get; }
        IEnvironmentGui EnvironmentGui { get; }
        IEnvironmentCommChannels EnvironmentCommChannels { get; }
        IMultiUserEnvironment MultiUserEnvironment { get; }
        ICustomBusAddressProvider CustomBusAddressProvider { get; }
    }

    public interface IDTMCallbackInterceptor
    {
        IFdtContainer GetEnvironment(string dtmId, IFdtContainer fdtContainer);
        void SetStatemachine(IDTMStatemachineManipulator stateMachineManipulator);
    }

    /// <summary>Lets the frame force a DTM's state.</summary>
    public interface IDTMStatemachineManipulator
    {
        void SetState(string dtmId, DTMStateEnum state);
    }

    public interface IClrExtensionManager { }
    public interface IEnvironmentCommChannels { }
    public interface IMultiUserEnvironment { }
    public interface ICustomBusAddressProvider { }

    public static class DTMDialog
    {
        public enum ResultMessageEnum { None, Ok, Cancel, Abort, Retry, Ignore, Yes, No }
        public enum MessageButtonsEnum { Ok, OkCancel, Abort, YesNoCancel, YesNo, RetryCancel, Help }
        public enum MessageTypeEnum { None, Critical, Question, Exclamation, Information }
        public enum DefaultMessageButtonsEnum { Ok, Cancel, Abort, Retry, Ignore, Yes, No }
    }

    public interface IEnvironmentGui
    {
        string GetWindowCaption(string dtmId, string defaultCaption, bool defaultCaptionIsApplicationId);
        IEnvironmentDialog OpenDialog(string dtmId, string caption, bool captionIsApplicationId, bool sizable, IEnvironmentWindowCallback callback);
        DTMDialog.ResultMessageEnum ShowDialog(string dtmId, string text, string caption, DTMDialog.MessageButtonsEnum buttons, DTMDialog.MessageTypeEnum typ, DTMDialog.DefaultMessageButtonsEnum defaultButton, string helpFile, string helpContext);
        Fdt.Frame.Ui.IProgressUi ShowProgress(string dtmId, string caption, Fdt.Frame.Ui.CancelEventHandler cancelCallback);
        bool NotifyUiFunctionFailedToClose(string dtmId, Fdt.Dtm.Functions.UiFunction uiFunction, string dtmTag, bool unexpectedError);
        IEnvironmentWindow OpenWindow(string dtmId, string caption, string functionId, bool isDefaultOfflineWindow, bool isDefaultOnlineWindow, bool captionIsApplicationId, bool sizable, IEnvironmentWindowCallback callback);
    }

    public interface IEnvironmentWindow
    {
        void RequestFocus();
        object AddActiveXControl(string progId);
        void AddWPFControl(object control);   // a System.Windows.UIElement; typed object so that hosts load where WPF does not run (Mono)
        void AddWinFormsControl(Control control);
        void CloseWindow();
        void Resize(int height, int width);
        bool Sizable { get; set; }
    }

    public interface IEnvironmentWindowEx
    {
        void AddControl(object userControl);
    }

    public interface IEnvironmentDialog
    {
        void ShowModal();
    }

    /// <summary>The runtime's side of an open DTM window.</summary>
    public interface IEnvironmentWindowCallback
    {
        IUiStatusFacade UiStatus { get; }
        IStandardActions StandardActions { get; }
        IApplicationSpecificActions CustomActions { get; }
        void CloseRequest(bool force);
    }
}
