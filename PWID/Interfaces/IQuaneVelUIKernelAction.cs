/*
 * Node operations that the UI kernel offers through its Action property: adding catalogue or
 * clipboard nodes under a project parent, adding a project node to the clipboard, running a node
 * action, and exchanging a node. Every call takes an invokeid string first.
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
    public interface IQuaneVelUIKernelAction
    {
        string ProjectAddCatalogueNode(string invokeid, IQuaneVelProjectNode parent, IQuaneVelCatalogueNode node);
        string ProjectAddClipboardNode(string invokeid, IQuaneVelProjectNode parent, IQuaneVelClipboardNode node);
        string ClipboardAddProjectNode(string invokeid, IQuaneVelProjectNode node);
        string DoProjectNodeAction(string invokeid, IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType typ, string typinfo);
        /// <summary>
        /// Asynchronous form of DoProjectNodeAction with an added verbose flag; no End method is
        /// declared for it.
        /// </summary>
        IAsyncResult BeginDoProjectNodeAction(string invokeid, IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType typ, string typinfo, bool verbose, AsyncCallback callback, object state);
        IAsyncResult BeginExchangeProjectNode(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state);
        IQuaneVelProjectNode EndExchangeProjectNode(IAsyncResult asyncResult);
    }
}
