/*
 * Declares the plant tree. Plant nodes are added under a parent after a given previous node, moved
 * to a new parent and previous node, and removed, each through a Begin/End pair. Add and remove
 * each have a Valid event with its own argument type beside their completion event, while move has
 * only a completion event. Changed with ChangedEvent reports modification, and Collection and
 * GetPlantNode read the nodes.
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
    public interface IQuaneVelPlant
    {
        event EventHandler<QuaneVelEventActionPlantNodeArgs> AddPlantNodeEvent;
        event EventHandler<QuaneVelEventAddPlantNodeValidArgs> AddPlantNodeValidEvent;
        /// <summary>
        /// Caption, icon and a linked project node are supplied at creation. EndAddPlantNode
        /// returns the new plant node.
        /// </summary>
        IAsyncResult BeginAddPlantNode(string invokeid, IQuaneVelPlantNode parent, IQuaneVelPlantNode previous, string caption, Icon icon, IQuaneVelProjectNode projnode, AsyncCallback callback, object state);
        IQuaneVelPlantNode EndAddPlantNode(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionPlantNodeArgs> MovePlantNodeEvent;
        IAsyncResult BeginMovePlantNode(string invokeid, IQuaneVelPlantNode newparent, IQuaneVelPlantNode newprevious, IQuaneVelPlantNode node, AsyncCallback callback, object state);
        bool EndMovePlantNode(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionPlantNodeArgs> RemovePlantNodeEvent;
        event EventHandler<QuaneVelEventRemovePlantNodeValidArgs> RemovePlantNodeValidEvent;
        IAsyncResult BeginRemovePlantNode(string invokeid, IQuaneVelPlantNode node, AsyncCallback callback, object state);
        bool EndRemovePlantNode(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventBaseArgs> ChangedEvent;
        bool Changed { get; }
        ReadOnlyCollection<IQuaneVelPlantNode> Collection { get; }
        IQuaneVelPlantNode GetPlantNode(string id);
    }
}
