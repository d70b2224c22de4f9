/*
 * Holds a parent node ID and a new node ID together as one read-only value for adding a device.
 */
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Deliver deviceinformation for AddDevice-Method
    /// </summary>
    internal class clsTopologyAddNode
    {
        public readonly string NodeId;
        public readonly string ParentNodeId;
        /// <summary>
        /// The parent ID is the first argument, the reverse of the field declaration order.
        /// </summary>
        public clsTopologyAddNode(string parentnodeid, string nodeid)
        {
            ParentNodeId = parentnodeid;
            NodeId = nodeid;
        }
    }
}
