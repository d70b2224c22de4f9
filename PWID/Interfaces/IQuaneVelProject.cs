/*
 * Declares the project tree and its operations. Nodes are added from a catalogue entry or a
 * clipboard node, moved, exchanged for another catalogue entry, sorted and removed. A node can
 * also be connected, disconnected, downloaded and uploaded. Each of these is a Begin/End pair
 * keyed by string ids with an invokeid. Add, move, exchange, remove, connect and disconnect each
 * have a cancellable Valid event beside the completion event. Reads are synchronous: Collection,
 * SortedCollection, lookups by id or tag, Name and Changed.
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
    public interface IQuaneVelProject
    {
        event EventHandler<QuaneVelEventActionProjectNodeArgs> AddProjectNodeEvent;
        /// <summary>
        /// AddProjectNodeValidEvent uses plain cancel arguments. The other Valid events carry the
        /// project node in QuaneVelEventCancelProjectNodeArgs.
        /// </summary>
        event EventHandler<QuaneVelEventCancelBaseArgs> AddProjectNodeValidEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> ConnectNodeEvent;
        event EventHandler<QuaneVelEventCancelProjectNodeArgs> ConnectProjectNodeValidEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> DisconnectNodeEvent;
        event EventHandler<QuaneVelEventCancelProjectNodeArgs> DisconnectProjectNodeValidEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> DownloadNodeEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> ExchangeProjectNodeEvent;
        event EventHandler<QuaneVelEventCancelProjectNodeArgs> ExchangeProjectNodeValidEvent;
        /// <summary>
        /// Move uses its own QuaneVelEventActionMoveProjectNodeArgs rather than the project node
        /// arguments of the other node events.
        /// </summary>
        event EventHandler<QuaneVelEventActionMoveProjectNodeArgs> MoveProjectNodeEvent;
        event EventHandler<QuaneVelEventCancelProjectNodeArgs> MoveProjectNodeValidEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> RemoveProjectNodeEvent;
        event EventHandler<QuaneVelEventCancelProjectNodeArgs> RemoveProjectNodeValidEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> SortProjectNodesEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> TriggerProjectChangeEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> UploadNodeEvent;
        event EventHandler<QuaneVelEventBaseArgs> NameChangeEvent;
        event EventHandler<QuaneVelEventBaseArgs> ChangedEvent;
        /// <summary>
        /// The three overloads widen step by step, first adding triggersetdeviceaddress and then
        /// verbose. All three end in EndAddProjectNodeFromCatalogue, which returns a string.
        /// </summary>
        IAsyncResult BeginAddProjectNodeFromCatalogue(string invokeid, string parentid, string catalogueid, AsyncCallback callback, object state);
        IAsyncResult BeginAddProjectNodeFromCatalogue(string invokeid, string parentid, string catalogueid, bool triggersetdeviceaddress, AsyncCallback callback, object state);
        IAsyncResult BeginAddProjectNodeFromCatalogue(string invokeid, string parentid, string catalogueid, bool triggersetdeviceaddress, bool verbose, AsyncCallback callback, object state);
        string EndAddProjectNodeFromCatalogue(IAsyncResult asyncres);
        /// <summary>
        /// Takes the parent id and the clipboard node id as strings rather than node objects. The
        /// End call returns a string.
        /// </summary>
        IAsyncResult BeginAddProjectNodeFromClipboard(string invokeid, string parentid, string clipboardnodeid, AsyncCallback callback, object state);
        string EndAddProjectNodeFromClipboard(IAsyncResult asyncres);
        bool Changed { get; }
        ReadOnlyCollection<IQuaneVelProjectNode> Collection { get; }
        /// <summary>
        /// Connect, download and upload take childrenflag, but disconnect takes only the node id
        /// and verbose.
        /// </summary>
        IAsyncResult BeginConnectNode(string invokeid, string id, bool childrenflag, bool verbose, AsyncCallback callback, object state);
        bool EndConnectNode(IAsyncResult asyncres);
        /// <summary>
        /// Each Cancel method takes the IAsyncResult returned by the matching Begin call and
        /// returns bool.
        /// </summary>
        bool CancelConnect(IAsyncResult asyncres);
        IAsyncResult BeginDisconnectNode(string invokeid, string id, bool verbose, AsyncCallback callback, object state);
        bool EndDisconnectNode(IAsyncResult asyncres);
        bool CancelDisconnect(IAsyncResult asyncres);
        IAsyncResult BeginDownloadNode(string invokeid, string id, bool childrenflag, bool verbose, AsyncCallback callback, object state);
        bool EndDownloadNode(IAsyncResult asyncres);
        bool CancelDownload(IAsyncResult asyncres);
        /// <summary>
        /// Takes the node id and a catalogue id. EndExchangeProjectNode returns a string.
        /// </summary>
        IAsyncResult BeginExchangeProjectNode(string invokeid, string id, string catalogueid, AsyncCallback callback, object state);
        string EndExchangeProjectNode(IAsyncResult asyncres);
        IQuaneVelProjectNode GetProjectNode(string id);
        ReadOnlyCollection<IQuaneVelProjectNode> GetProjectNodeByTag(string tagname);
        IAsyncResult BeginMoveProjectNode(string invokeid, string id, string newparentid, AsyncCallback callback, object state);
        bool EndMoveProjectNode(IAsyncResult asyncres);
        string Name { get; }
        IAsyncResult BeginRemoveProjectNode(string invokeid, string id, AsyncCallback callback, object state);
        bool EndRemoveProjectNode(IAsyncResult asyncres);
        ReadOnlyCollection<IQuaneVelProjectNode> SortedCollection { get; }
        /// <summary>
        /// Takes a node id and a sortascending flag. SortedCollection is exposed beside Collection.
        /// </summary>
        IAsyncResult BeginSortProjectNodes(string invokeid, string id, bool sortascending, AsyncCallback callback, object state);
        bool EndSortProjectNodes(IAsyncResult asyncres);
        /// <summary>
        /// Takes no node id and reports through TriggerProjectChangeEvent with base action
        /// arguments.
        /// </summary>
        IAsyncResult BeginTriggerProjectChange(string invokeid, AsyncCallback callback, object state);
        bool EndTriggerProjectChange(IAsyncResult asyncres);
        IAsyncResult BeginUploadNode(string invokeid, string id, bool childrenflag, bool verbose, AsyncCallback callback, object state);
        bool EndUploadNode(IAsyncResult asyncres);
        bool CancelUpload(IAsyncResult asyncres);
    }
}
