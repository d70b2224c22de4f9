/*
 * Action result args for a diagnosis update: they add the affected project nodes as a read-only
 * collection, a flag telling whether the cycle loops, and a cycle time.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionDiagnosisUpdateArgs : QuaneVelEventActionBaseArgs
    {
        public System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelProjectNode> ProjectNodes { get; private set; }
        public bool LoopCycle { get; private set; }
        /// <summary>
        /// Holds the constructor's cycleTime argument exactly as passed; no unit or range is
        /// checked here.
        /// </summary>
        public int CycleTimeReallyRequired { get; private set; }

        public QuaneVelEventActionDiagnosisUpdateArgs(string invokeId, bool success, Exception exception, System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelProjectNode> nodes, bool loopCycle, int cycleTime) : base(invokeId, success, exception)
        {
            ProjectNodes = nodes;
            LoopCycle = loopCycle;
            CycleTimeReallyRequired = cycleTime;
        }
    }
}
