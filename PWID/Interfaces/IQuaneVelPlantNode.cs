/*
 * One node of the plant tree: a descriptor with a caption, an icon, creation and change dates, and
 * a linked project node. It keeps its place through Parent, Previous and Children. Structural
 * edits are plain synchronous calls. Changes to caption, icon, persistent data and project node go
 * through Begin/End pairs that each have a matching action event.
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
    public interface IQuaneVelPlantNode : IQuaneVelDescriptor
    {
        event EventHandler<QuaneVelEventActionPersistentDataArgs> GetPersistentDataEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> SetCaptionEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> SetIconEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> SetPersistentDataEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> SetProjectNodeEvent;
        string Caption { get; }
        event EventHandler<QuaneVelEventBaseArgs> ChangedEvent;
        bool Changed { get; }
        DateTime ChangeDate { get; }
        ReadOnlyCollection<IQuaneVelPlantNode> Children { get; }
        DateTime CreationDate { get; }
        Icon Icon { get; }
        IQuaneVelPlantNode Parent { get; }
        /// <summary>
        /// Previous names the node this one follows. SetParent and AddChild take a previous
        /// argument of the same type alongside the parent or child.
        /// </summary>
        IQuaneVelPlantNode Previous { get; }
        IQuaneVelProjectNode ProjectNode { get; }
        bool IsParent(IQuaneVelPlantNode node);
        /// <summary>
        /// SetParent, RemoveParent, AddChild, RemoveChild and RemoveProjectNode are synchronous and
        /// return nothing, unlike the Begin/End setters below, whose End calls return bool.
        /// </summary>
        void SetParent(IQuaneVelPlantNode newparent, IQuaneVelPlantNode previous);
        void RemoveParent();
        void AddChild(IQuaneVelPlantNode node, IQuaneVelPlantNode previous);
        void RemoveChild(IQuaneVelPlantNode node);
        void RemoveProjectNode();
        /// <summary>
        /// This node also serves persistent data for any descriptor passed in, with the same
        /// signatures as IQuaneVelNodePersistentData, though it does not derive from that
        /// interface.
        /// </summary>
        IAsyncResult BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state);
        string EndGetPersistentData(IAsyncResult asyncResult);
        IAsyncResult BeginSetCaption(string invokeid, string caption, AsyncCallback callback, object state);
        bool EndSetCaption(IAsyncResult asyncResult);
        IAsyncResult BeginSetIcon(string invokeid, Icon icon, AsyncCallback callback, object state);
        bool EndSetIcon(IAsyncResult asyncResult);
        IAsyncResult BeginSetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, string data, AsyncCallback callback, object state);
        bool EndSetPersistentData(IAsyncResult asyncResult);
        IAsyncResult BeginSetProjectNode(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state);
        bool EndSetProjectNode(IAsyncResult asyncResult);
    }
}
