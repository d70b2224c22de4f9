/*
 * Declares the project level actions in the Begin/End asynchronous pattern. Each BeginX returns an
 * IAsyncResult that the caller hands to the matching EndX to get the bool result, optionally after
 * the AsyncCallback fires. Before events use args derived from QuaneVelEventCancelBaseArgs, whose
 * Cancel a handler can set; completion events carry a success flag and an exception. Most Begin
 * methods take an invokeid string, and every event args type here has an InvokeId.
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
    public interface IQuaneVelAction
    {
        event EventHandler<QuaneVelEventActionProjectArgs> KillSaveCopyEvent;
        IAsyncResult BeginKillSaveCopy(string invokeid, string name, AsyncCallback callback, object state);
        bool EndKillSaveCopy(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionProjectArgs> OpenProjectEvent;
        event EventHandler<QuaneVelEventBeforeActionProjectArgs> BeforeOpenProjectEvent;
        IAsyncResult BeginOpenProject(string invokeid, string name, QuaneVelEnumSaveMode mode, AsyncCallback callback, object state);
        /// <summary>
        /// This overload adds an error mode, which the shorter overload above leaves out.
        /// </summary>
        IAsyncResult BeginOpenProject(string invokeid, string name, QuaneVelEnumSaveMode mode, QuaneVelEnumErrorMode errormode, AsyncCallback callback, object state);
        bool EndOpenProject(IAsyncResult asyncResult);
        /// <summary>
        /// Args for this event carry the name, the SaveAs flag and a settable Cancel.
        /// </summary>
        event EventHandler<QuaneVelEventBeforeActionProjectSaveArgs> BeforeSaveProjectEvent;
        IAsyncResult BeginOpenTemplate(string invokeid, string name, QuaneVelEnumSaveMode mode, AsyncCallback callback, object state);
        bool EndOpenTemplate(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionProjectArgs> NewProjectEvent;
        event EventHandler<QuaneVelEventBeforeActionProjectArgs> BeforeNewProjectEvent;
        IAsyncResult BeginNewProject(string invokeid, string name, QuaneVelEnumSaveMode mode, AsyncCallback callback, object state);
        IAsyncResult BeginNewProject(string invokeid, string name, QuaneVelEnumSaveMode mode, QuaneVelEnumErrorMode errormode, AsyncCallback callback, object state);
        bool EndNewProject(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionProjectSaveArgs> SaveProjectEvent;
        /// <summary>
        /// Takes safecopy as a bool, while the SaveProjectEvent args report a SaveAs flag.
        /// </summary>
        IAsyncResult BeginSaveProject(string invokeid, string name, bool safecopy, AsyncCallback callback, object state);
        bool EndSaveProject(IAsyncResult asyncResult);
        IAsyncResult BeginSaveTemplate(string invokeid, string name, AsyncCallback callback, object state);
        bool EndSaveTemplate(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventBeforeActionBaseArgs> BeforeScanDeviceCatalogueEvent;
        IAsyncResult BeginScanDeviceCatalogue(string invokeid, AsyncCallback callback, object state);
        /// <summary>
        /// This overload also accepts a CancellationToken for the scan.
        /// </summary>
        IAsyncResult BeginScanDeviceCatalogue(string invokeid, CancellationToken canceltoken, AsyncCallback callback, object state);
        bool EndScanDeviceCatalogue(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> ScanDeviceCatalogueEvent;
        /// <summary>
        /// Uses the cancel base args directly, which carry only InvokeId and Cancel.
        /// </summary>
        event EventHandler<QuaneVelEventCancelBaseArgs> ScanDeviceCatalogueValidEvent;
        /// <summary>
        /// The only Begin method here with no invoke id; it takes a System.Type instead.
        /// </summary>
        IAsyncResult BeginRegisterType(System.Type type, AsyncCallback callback, object state);
        bool EndRegisterType(IAsyncResult asyncResult);
    }
}
