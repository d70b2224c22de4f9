/*
 * A window that is itself a descriptor. It carries its caption, source, window type, UI type and
 * type info, and offers asynchronous caption, progress, show and unload calls as Begin/End pairs.
 * SetCaptionEvent, ShowEvent and UnloadEvent carry QuaneVelEventActionBaseArgs. UnloadValidEvent
 * uses QuaneVelEventCancelBaseArgs, and LoadedEvent uses plain base args.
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
    public interface IQuaneVelWindow : IQuaneVelDescriptor
    {
        string Caption { get; }
        IQuaneVelDescriptor Source { get; }
        QuaneVelEnumWindowTyp WindowTyp { get; }
        QuaneVelEnumUserinterfaceType UiTyp { get; }
        string UiTypInfo { get; }
        IAsyncResult BeginSetCaption(string invokeid, string caption, AsyncCallback callback, object state);
        bool EndSetCaption(IAsyncResult asyncResult);
        /// <summary>
        /// Progress is passed as a float with a status text; EndProgress returns nothing.
        /// </summary>
        IAsyncResult BeginProgress(float progress, string statetext, AsyncCallback callback, object state);
        void EndProgress(IAsyncResult asyncResult);
        IAsyncResult BeginShow(string invokeid, AsyncCallback callback, object state);
        bool EndShow(IAsyncResult asyncResult);
        IAsyncResult BeginUnload(string invokeid, AsyncCallback callback, object state);
        bool EndUnload(IAsyncResult asyncResult);
        /// <summary>
        /// ctrlIssueShowDTMUi subscribes to UnloadEvent and acts only when the args report Success.
        /// </summary>
        event EventHandler<QuaneVelEventCancelBaseArgs> UnloadValidEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> UnloadEvent;
        event EventHandler<QuaneVelEventBaseArgs> LoadedEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> SetCaptionEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> ShowEvent;
    }
}
