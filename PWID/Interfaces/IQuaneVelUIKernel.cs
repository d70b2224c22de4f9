/*
 * The user-interface side of the kernel. It hands out the core kernel, system information, a
 * GUI-thread invoker, program parameters and node actions, and keeps collections of windows and
 * add-ins that can be looked up by string id. Showing windows, modal and progress windows, message
 * boxes and menus follows the Begin/End pattern: a Begin call returns an IAsyncResult, and the
 * matching End call takes it and yields the result. That result is a string for the window calls,
 * a message-box answer, a window or a bool. Most Begin calls carry an invokeid string next to the
 * source descriptor. Events cover the end of initialisation, window loading, show and message-box
 * validation, progress, an external progress window and kernel unload preparation.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Threading;
using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern.Enumerations;
using PWID.Intern.Interfaces;

namespace PWID.Interfaces
{
    public interface IQuaneVelUIKernel
    {
        IQuaneVelKernel QuaneVelKernel { get; }
        IQuaneVelSystemInformation SystemInformation { get; }
        IQuaneVelGUIThreadInvoker GUIThreadInvoker { get; }
        IQuaneVelProgramParameter ProgramParameter { get; }
        IQuaneVelUIKernelAction Action { get; }
        int Language { get; }
        ReadOnlyCollection<IQuaneVelWindow> WindowCollection { get; }
        ReadOnlyCollection<IQuaneVelAddinKernel> AddinCollection { get; }
        /// <summary>
        /// Looks up one entry of WindowCollection or AddinCollection by its string id.
        /// </summary>
        IQuaneVelWindow GetWindow(string id);
        IQuaneVelAddinKernel GetAddin(string id);
        IAsyncResult BeginShowWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state);
        /// <summary>
        /// Same as the overload above, with an extra IQuaneVelControl argument; EndShowWindow
        /// finishes both overloads.
        /// </summary>
        IAsyncResult BeginShowWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, IQuaneVelControl control, AsyncCallback callback, object state);
        string EndShowWindow(IAsyncResult asyncResult);
        /// <summary>
        /// The loaded handler gets QuaneVelEventWindowArgs; the longer overload adds a control and
        /// a dialog flag, and EndShowModalWindow returns a string for both.
        /// </summary>
        IAsyncResult BeginShowModalWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, EventHandler<QuaneVelEventWindowArgs> loaded, AsyncCallback callback, object state);
        IAsyncResult BeginShowModalWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, EventHandler<QuaneVelEventWindowArgs> loaded, IQuaneVelControl control, bool dialog, AsyncCallback callback, object state);
        string EndShowModalWindow(IAsyncResult asyncResult);
        IAsyncResult BeginShowProgressWindow(string invokeid, IQuaneVelDescriptor source, string title, EventHandler<QuaneVelEventWindowArgs> loaded, AsyncCallback callback, object state);
        string EndShowProgressWindow(IAsyncResult asyncResult);
        IAsyncResult BeginShowNonModalProgressWindow(string invokeid, IQuaneVelDescriptor source, string caption, AsyncCallback callback, object state);
        string EndShowNonModalProgressWindow(IAsyncResult asyncResult);
        IAsyncResult BeginShowMessageBox(string invokeid, IQuaneVelDescriptor source, string message, string title, QuaneVelEnumMessageTypes typ, AsyncCallback callback, object state);
        QuaneVelEnumMessageReturn EndShowMessageBox(IAsyncResult asyncResult);
        /// <summary>
        /// Unlike the show calls, this takes no invokeid and ends with an IQuaneVelWindow rather
        /// than a string; ctrlIssueShowDTMUi calls the pair back to back and casts the window to a
        /// UserControl to host it.
        /// </summary>
        IAsyncResult BeginGetWindowControl(IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state);
        IQuaneVelWindow EndGetWindowControl(IAsyncResult asyncResult);
        /// <summary>
        /// Neither menu call has a matching End method here.
        /// </summary>
        IAsyncResult BeginShowDeviceMenu(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state);
        IAsyncResult BeginShowPlantNodeMenu(string invokeid, IQuaneVelPlantNode node, AsyncCallback callback, object state);
        /// <summary>
        /// Takes a title and a read-only collection of action providers; EndStartAsyncAction
        /// reports a bool.
        /// </summary>
        IAsyncResult BeginStartAsyncAction(string invokeid, string title, ReadOnlyCollection<IQuaneVelAsyncActionProvider> providers, AsyncCallback callback, object state);
        bool EndStartAsyncAction(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventBaseArgs> InitialiseFinishedEvent;
        event EventHandler<QuaneVelEventWindowArgs> WindowLoadEvent;
        /// <summary>
        /// Both show validation events share the QuaneVelEventShowWindowValidArgs argument type.
        /// </summary>
        event EventHandler<QuaneVelEventShowWindowValidArgs> ShowWindowValidEvent;
        event EventHandler<QuaneVelEventShowWindowValidArgs> ShowModalWindowValidEvent;
        event EventHandler<QuaneVelEventShowMessageBoxValidArgs> ShowMessageBoxValidEvent;
        event EventHandler<QuaneVelEventProgressArgs> ProgressEvent;
        event EventHandler<QuaneVelEventSetExternalProgressWindowArgs> SetExternalProgressWindow;
        /// <summary>
        /// Uses QuaneVelEventCancelBaseArgs, the same argument type as
        /// IQuaneVelWindow.UnloadValidEvent.
        /// </summary>
        event EventHandler<QuaneVelEventCancelBaseArgs> PrepareUIKernelUnload;
    }
}
