/*
 * Action result args for moving a project node. They record the node together with both its old
 * and its new parent, all set once in the constructor.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionMoveProjectNodeArgs : QuaneVelEventActionBaseArgs
    {
        /// <summary>
        /// The moved node itself; OldParent and NewParent hold where it was and where it went.
        /// </summary>
        public IQuaneVelProjectNode ProjectNode { get; private set; }
        public IQuaneVelProjectNode OldParent { get; private set; }
        public IQuaneVelProjectNode NewParent { get; private set; }

        public QuaneVelEventActionMoveProjectNodeArgs(string invokeId, bool success, Exception exception, IQuaneVelProjectNode node, IQuaneVelProjectNode oldParent, IQuaneVelProjectNode newParent) : base(invokeId, success, exception)
        {
            ProjectNode = node;
            OldParent = oldParent;
            NewParent = newParent;
        }
    }
}
