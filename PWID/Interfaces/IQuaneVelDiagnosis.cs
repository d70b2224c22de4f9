/*
 * Declares a diagnosis service. It updates data for a set of project nodes, once or cyclically,
 * and the update can be cancelled. Results and progress come through events: per node, per update,
 * at cycle end and on cancel. ActiveEvent accompanies the Active flag.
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
    public interface IQuaneVelDiagnosis
    {
        bool Active { get; }
        event EventHandler<QuaneVelEventBaseArgs> ActiveEvent;
        /// <summary>
        /// The nodes come as a ReadOnlyCollection. They are passed together with a cyclicUpdate
        /// flag and an integer minCycleTime, whose unit the signature does not state.
        /// </summary>
        IAsyncResult BeginDiagnosisUpdate(string invokeid, ReadOnlyCollection<IQuaneVelProjectNode> nodes, bool cyclicUpdate, int minCycleTime, AsyncCallback callback, object state);
        bool EndDiagnosisUpdate(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventProjectNodeArgs> BeforeStartProjectnodeDiagnosisUpdateEvent;
        event EventHandler<QuaneVelEventActionDiagnosisUpdateArgs> DiagnosisUpdateEvent;
        event EventHandler<QuaneVelEventActionUpdateCyleFinishArgs> DiagnosisUpdateCycleFinishedEvent;
        event EventHandler<QuaneVelEventDiagnosisDataItemArgs> ProjectNodeDiagnosisUpdateEvent;
        IAsyncResult BeginCancelDiagnosisUpdate(string invokeid, AsyncCallback callback, object state);
        bool EndCancelDiagnosisUpdate(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> CancelDiagnosisUpdateEvent;
    }
}
