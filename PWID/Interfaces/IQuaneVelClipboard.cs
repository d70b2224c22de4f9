/*
 * Declares a clipboard of nodes: project nodes are put in, and clipboard nodes are read back by
 * id, by tag or through Collection. Adding and clearing are Begin/End pairs, each with its own
 * event.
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
    public interface IQuaneVelClipboard
    {
        /// <summary>
        /// The End call takes the IAsyncResult returned here and yields a string for the added
        /// node.
        /// </summary>
        IAsyncResult BeginAddProjectNode(string invokeid, IQuaneVelProjectNode projectnode, AsyncCallback callback, object state);
        string EndAddProjectNode(IAsyncResult asyncResult);
        IAsyncResult BeginClear(string invokeid, AsyncCallback callback, object state);
        bool EndClear(IAsyncResult asyncResult);
        ReadOnlyCollection<IQuaneVelClipboardNode> Collection { get; }
        IQuaneVelClipboardNode GetClipboardNode(string Id);
        ReadOnlyCollection<IQuaneVelClipboardNode> GetClipboardtNodeByTag(string tagname);
        event EventHandler<QuaneVelEventActionClipboardNodeArgs> AddClipboardNodeEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> ClearEvent;
    }
}
