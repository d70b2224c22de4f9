/*
 * The internal device contract on top of IQuaneVelDevice. It initialises with the kernel,
 * registers types, delivers catalogue nodes, and creates, moves, exchanges and deletes project
 * nodes. A project node can be built from a catalogue node, a persistent data item or a clipboard
 * node. A catalogue node can be built from a string blob, and PW4Data input is turned into a
 * persistent object from ids, parent ids, a channel name and child id strings. All work runs as
 * Begin/End pairs, and CreatedNodeEvent, DeletedNodeEvent and MovedNodeEvent report node changes.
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

namespace PWID.Intern.Interfaces
{
    public interface IQuaneVelDeviceInt : IQuaneVelDevice
    {
        int Language { get; }
        bool CatalogueUpdateRequired { get; }
        event EventHandler<QuaneVelEventProjectNodeArgs> CreatedNodeEvent;
        event EventHandler<QuaneVelEventProjectNodeArgs> DeletedNodeEvent;
        event EventHandler<QuaneVelEventActionMoveProjectNodeArgs> MovedNodeEvent;
        IAsyncResult BeginInitialise(IQuaneVelKernel kernel, AsyncCallback callback, object state);
        bool EndInitialise(IAsyncResult asyncResult);
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginTerminate(AsyncCallback callback, object state);
        void EndTerminate(IAsyncResult asyncResult);
        IAsyncResult BeginRegisterType(Type type, AsyncCallback callback, object state);
        bool EndRegisterType(IAsyncResult asyncResult);
        /// <summary>
        /// The catalogue query takes a CancellationToken. BeginCatalogueScanFinished is the only
        /// Begin here that puts an argument, the success flag, after callback and state.
        /// </summary>
        IAsyncResult BeginGetCatalogueNodes(CancellationToken canceltoken, AsyncCallback callback, object state);
        ReadOnlyCollection<IQuaneVelCatalogueNode> EndGetCatalogueNodes(IAsyncResult asyncResult);
        IAsyncResult BeginCatalogueScanFinished(AsyncCallback callback, object state, bool success);
        void EndCatalogueScanFinished(IAsyncResult asyncResult);
        IAsyncResult BeginCreateCatalogueNodeFromBlob(string data, AsyncCallback callback, object state);
        IQuaneVelCatalogueNode EndCreateCatalogueNodeFromBlob(IAsyncResult asyncResult);
        /// <summary>
        /// Builds a child of parent from a catalogue node, with triggersetdeviceaddress passed
        /// along; EndCreateNode returns the new project node.
        /// </summary>
        IAsyncResult BeginCreateNode(IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cataloguenode, bool triggersetdeviceaddress, AsyncCallback callback, object state);
        IQuaneVelProjectNode EndCreateNode(IAsyncResult asyncResult);
        IAsyncResult BeginCreateNodeFromBlob(IQuaneVelProjectNode parentnode, IQuaneVelPersistentDataItem data, AsyncCallback callback, object state);
        IQuaneVelProjectNode EndCreateNodeFromBlob(IAsyncResult asyncResult);
        IAsyncResult BeginCreateNodeFromClipboard(IQuaneVelProjectNode parentnode, IQuaneVelClipboardNode clipnode, bool rootnode, AsyncCallback callback, object state);
        IQuaneVelProjectNode EndCreateNodeFromClipboard(IAsyncResult asyncResult);
        IAsyncResult BeginCreatePersistentObjectFromPW4Data(IQuaneVelPersistentDataItem dataitem, string id, string parentid, string parentdtmid, string parentchannelname, ReadOnlyCollection<string> childrendtmidsstring, string data, AsyncCallback callback, object state);
        bool EndCreatePersistentObjectFromPW4Data(IAsyncResult asyncResult);
        /// <summary>
        /// EndDeleteNode and EndDestroyProject both report their outcome as a bool.
        /// </summary>
        IAsyncResult BeginDeleteNode(IQuaneVelProjectNode node, bool deletepermanent, AsyncCallback callback, object state);
        bool EndDeleteNode(IAsyncResult asyncResult);
        IAsyncResult BeginDestroyProject(bool force, AsyncCallback callback, object state);
        bool EndDestroyProject(IAsyncResult asyncResult);
        /// <summary>
        /// Takes a project node and a catalogue node; EndExchangeProjectNode returns a project node
        /// rather than a bool.
        /// </summary>
        IAsyncResult BeginExchangeProjectNode(IQuaneVelProjectNode prjnod, IQuaneVelCatalogueNode cataloguenod, AsyncCallback callback, object state);
        IQuaneVelProjectNode EndExchangeProjectNode(IAsyncResult asyncResult);
        IAsyncResult BeginMoveNode(IQuaneVelProjectNode node, IQuaneVelProjectNode newparentnode, AsyncCallback callback, object state);
        bool EndMoveNode(IAsyncResult asyncResult);
    }
}
