/*
 * Event data carrying the UpDownNode that a node-refresh notification refers to.
 */
using System;

namespace PWUpDownload.BusinessObjects.EventArg
{
    public class NodeRefreshEventArgs : EventArgs
    {
        public readonly UpDownNode Node;

        public NodeRefreshEventArgs(UpDownNode node)
        {
            Node = node;
        }
    }
}
