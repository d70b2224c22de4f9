/*
 * Action result args sent when an update cycle finishes. They carry the read-only list of project
 * nodes involved, the diagnosis cycle as an int, and the cycle time passed in.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionUpdateCyleFinishArgs : QuaneVelEventActionBaseArgs
    {
        public System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelProjectNode> ProjectNodes { get; private set; }
        public int DiagnosisCycle { get; private set; }
        public int CycleTimeReallyRequired { get; private set; }

        public QuaneVelEventActionUpdateCyleFinishArgs(string invokeId, bool success, Exception exception, System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelProjectNode> nodes, int diagnosisCycle, int cycleTime) : base(invokeId, success, exception)
        {
            ProjectNodes = nodes;
            DiagnosisCycle = diagnosisCycle;
            CycleTimeReallyRequired = cycleTime;
        }
    }
}
