/*
 * The central hub that hands out the service interfaces: action, catalogue, clipboard, database,
 * diagnosis, error handler, load action, log, plant, project, update manager and user interface.
 * It also derives from IQuaneVelCatalogue and IQuaneVelLoadAction while exposing both as
 * properties. It holds one selected node each for catalogue, clipboard, plant and project, and
 * each selection has its own set event. Transaction start and end events bracket work, and
 * UserName and UserRole describe the current user.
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
    public interface IQuaneVelKernel : IQuaneVelCatalogue, IQuaneVelLoadAction
    {
        IQuaneVelAction Action { get; }
        IQuaneVelCatalogue Catalogue { get; }
        IQuaneVelClipboard Clipboard { get; }
        IQuaneVelDatabase Database { get; }
        IQuaneVelDiagnosis Diagnosis { get; }
        IQuaneVelErrorHandler ErrorHandler { get; }
        IQuaneVelLoadAction LoadAction { get; }
        IQuaneVelLog Log { get; }
        IQuaneVelPlant Plant { get; }
        IQuaneVelProject Project { get; }
        IQuaneVelCatalogueNode SelectedCatalogueNode { get; }
        IQuaneVelClipboardNode SelectedClipboardNode { get; }
        IQuaneVelPlantNode SelectedPlantNode { get; }
        IQuaneVelProjectNode SelectedProjectNode { get; }
        event EventHandler<QuaneVelEventActionCatalogueNodeArgs> SetSelectedCatalogueNodeEvent;
        event EventHandler<QuaneVelEventActionClipboardNodeArgs> SetSelectedClipboardNodeEvent;
        event EventHandler<QuaneVelEventActionPlantNodeArgs> SetSelectedPlantNodeEvent;
        event EventHandler<QuaneVelEventActionProjectNodeArgs> SetSelectedProjectNodeEvent;
        event EventHandler<QuaneVelEventActionBaseArgs> TransactionEndEvent;
        event EventHandler<QuaneVelEventBeforeActionBaseArgs> TransactionStartEvent;
        IQuaneVelUpdateManager UpdateManager { get; }
        IQuaneVelUIKernel UserInterface { get; }
        string UserName { get; }
        QuaneVelEnumUserRole UserRole { get; }
    }
}
