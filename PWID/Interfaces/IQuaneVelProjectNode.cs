/*
 * One project node: a descriptor that also inherits string persistent data access from
 * IQuaneVelNodePersistentData. Its readable state includes address, caption, comment, device name,
 * icon, loaded and online state, sort key, tag name and visibility, each with its own event.
 * Commands run as Begin/End pairs, most with a companion action event: force load, getting a menu
 * or print stream, taking and releasing an object pointer, callback observers, child address, sort
 * key, tag name and visibility.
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
    public interface IQuaneVelProjectNode : IQuaneVelDescriptor, IQuaneVelNodePersistentData
    {
        /// <summary>
        /// The observer is typed object, so the signature accepts any value.
        /// BeginRemoveObjectCallbackObserver takes an observer of the same type to remove it.
        /// </summary>
        IAsyncResult BeginAddObjectCallbackObserver(string invokeid, object observer, AsyncCallback callback, object state);
        bool EndAddObjectCallbackObserver(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> AddObjectCallbackObserverEvent;
        /// <summary>
        /// The properties are read-only here. Of them, only tag name, sort key and visibility have
        /// asynchronous setters in this interface.
        /// </summary>
        string Address { get; }
        event EventHandler<QuaneVelEventBaseArgs> AddressEvent;
        string Caption { get; }
        event EventHandler<QuaneVelEventBaseArgs> CaptionEvent;
        IQuaneVelCatalogueNode CatalogueObject { get; }
        ReadOnlyCollection<IQuaneVelProjectNode> Children { get; }
        DateTime ChangeDate { get; }
        /// <summary>
        /// ChangeState, DeviceChangeState, ProjectNodeState and OnlineState are separate
        /// enumerations, each with its own event.
        /// </summary>
        QuaneVelEnumNodeChangeState ChangeState { get; }
        event EventHandler<QuaneVelEventBaseArgs> ChangeStateEvent;
        string Comment { get; }
        event EventHandler<QuaneVelEventBaseArgs> CommentEvent;
        DateTime CreationDate { get; }
        QuaneVelDatasetFormat DataSetFormat { get; }
        QuaneVelEnumDeviceChangeState DeviceChangeState { get; }
        event EventHandler<QuaneVelEventBaseArgs> DeviceChangeStateEvent;
        string DeviceName { get; }
        event EventHandler<QuaneVelEventBaseArgs> DeviceNameEvent;
        IAsyncResult BeginForceLoad(string invokeid, AsyncCallback callback, object state);
        bool EndForceLoad(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> ForceLoadEvent;
        /// <summary>
        /// Takes a menu type but no invokeid and has no action event. MenuChangedEvent, with plain
        /// base arguments, is the related event.
        /// </summary>
        IAsyncResult BeginGetMenu(QuaneVelEnumMenuTyp type, AsyncCallback callback, object state);
        ReadOnlyCollection<QuaneVelMenuItem> EndGetMenu(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventBaseArgs> MenuChangedEvent;
        /// <summary>
        /// Returns an untyped object. BeginReleaseObjectPointer is the counterpart call, and both
        /// take invokeids and have action events.
        /// </summary>
        IAsyncResult BeginGetObjectPointer(string invokeid, AsyncCallback callback, object state);
        object EndGetObjectPointer(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionObjectArgs> GetObjectPointerEvent;
        /// <summary>
        /// Takes the same user-interface type and type info pair that IQuaneVelControl and
        /// IQuaneVelControlInformation use, and returns the print stream as a string.
        /// </summary>
        IAsyncResult BeginGetPrintStream(string invokeid, QuaneVelEnumUserinterfaceType type, string typinfo, AsyncCallback callback, object state);
        string EndGetPrintStream(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionPrintStreamArgs> GetPrintStreamEvent;
        Icon Icon { get; }
        event EventHandler<QuaneVelEventBaseArgs> IconEvent;
        bool Loaded { get; }
        event EventHandler<QuaneVelEventBaseArgs> LoadedEvent;
        QuaneVelEnumProjectNodeTyp NodeTyp { get; }
        QuaneVelEnumNodeOnlineState OnlineState { get; }
        event EventHandler<QuaneVelEventBaseArgs> OnlineStateEvent;
        /// <summary>
        /// Parents is a collection, so a project node can list more than one parent beside its
        /// Children.
        /// </summary>
        ReadOnlyCollection<IQuaneVelProjectNode> Parents { get; }
        QuaneVelEnumProjectNodeState ProjectNodeState { get; }
        event EventHandler<QuaneVelEventBaseArgs> ProjectNodeStateEvent;
        IAsyncResult BeginReleaseObjectPointer(string invokeid, AsyncCallback callback, object state);
        bool EndReleaseObjectPointer(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> ReleaseObjectPointerEvent;
        IAsyncResult BeginRemoveObjectCallbackObserver(string invokeid, object observer, AsyncCallback callback, object state);
        bool EndRemoveObjectCallbackObserver(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> RemoveObjectCallbackObserverEvent;
        /// <summary>
        /// Keyed by a child system tag with untyped address info. It takes no invokeid and has no
        /// companion event.
        /// </summary>
        IAsyncResult BeginSetChildAddress(string childsystemtag, object addressinfo, AsyncCallback callback, object state);
        bool EndSetChildAddress(IAsyncResult asyncResult);
        IAsyncResult BeginSetSortKey(string invokeid, string sortkey, AsyncCallback callback, object state);
        bool EndSetSortKey(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetSortKeyEvent;
        IAsyncResult BeginSetTagname(string invokeid, string tagname, AsyncCallback callback, object state);
        bool EndSetTagname(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetTagnameEvent;
        IAsyncResult BeginSetVisible(string invokeid, bool visible, AsyncCallback callback, object state);
        bool EndSetVisible(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetVisibleEvent;
        string SortKey { get; }
        event EventHandler<QuaneVelEventBaseArgs> SortKeyEvent;
        string Tagname { get; }
        event EventHandler<QuaneVelEventBaseArgs> TagnameEvent;
        bool Visible { get; }
        event EventHandler<QuaneVelEventBaseArgs> VisibleEvent;
    }
}
