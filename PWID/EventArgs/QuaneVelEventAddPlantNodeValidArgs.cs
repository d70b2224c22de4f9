/*
 * Cancelable args that let a handler veto adding a plant node. The args describe the planned node:
 * its parent, the node it follows, its name, its icon and its linked project node. A handler
 * vetoes the add by setting the inherited Cancel flag; every other property is read-only.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventAddPlantNodeValidArgs : QuaneVelEventCancelBaseArgs
    {
        public IQuaneVelPlantNode Parent { get; private set; }
        public IQuaneVelPlantNode Previous { get; private set; }
        public string Name { get; private set; }
        public System.Drawing.Icon Icon { get; private set; }
        public IQuaneVelProjectNode ProjectNode { get; private set; }

        public QuaneVelEventAddPlantNodeValidArgs(string invokeId, IQuaneVelPlantNode parent, IQuaneVelPlantNode previous, string name, System.Drawing.Icon icon, IQuaneVelProjectNode projectNode) : base(invokeId)
        {
            Parent = parent;
            Previous = previous;
            Name = name;
            Icon = icon;
            ProjectNode = projectNode;
        }
    }
}
