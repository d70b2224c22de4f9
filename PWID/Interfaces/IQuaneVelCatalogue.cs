/*
 * Declares a catalogue: a read-only collection of catalogue nodes plus four Begin/End pairs. Each
 * pair selects a catalogue, clipboard, plant or project node; each takes an invoke id and the node
 * and ends with a bool.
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
    public interface IQuaneVelCatalogue
    {
        IAsyncResult BeginSetSelectedCatalogueNode(string invokeid, IQuaneVelCatalogueNode node, AsyncCallback callback, object state);
        bool EndSetSelectedCatalogueNode(IAsyncResult asyncResult);
        IAsyncResult BeginSetSelectedClipboardNode(string invokeid, IQuaneVelClipboardNode node, AsyncCallback callback, object state);
        bool EndSetSelectedClipboardNode(IAsyncResult asyncResult);
        IAsyncResult BeginSetSelectedPlantNode(string invokeid, IQuaneVelPlantNode node, AsyncCallback callback, object state);
        bool EndSetSelectedPlantNode(IAsyncResult asyncResult);
        IAsyncResult BeginSetSelectedProjectNode(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state);
        bool EndSetSelectedProjectNode(IAsyncResult asyncResult);
        /// <summary>
        /// Exposed as a ReadOnlyCollection, so callers cannot add or remove nodes through this
        /// property.
        /// </summary>
        ReadOnlyCollection<IQuaneVelCatalogueNode> Collection { get; }
    }
}
