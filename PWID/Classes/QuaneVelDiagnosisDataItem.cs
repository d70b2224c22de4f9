/*
 * Pairs a project node with a diagnosis state and a time stamp, all read-only; the constructor
 * reads no clock, so the caller supplies the time.
 */
using System;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.Classes
{
    public class QuaneVelDiagnosisDataItem
    {
        public IQuaneVelProjectNode Node { get; }
        public QuaneVelEnumProjectNodeDiagnosisState State { get; }
        public DateTime TimeStamp { get; }

        public QuaneVelDiagnosisDataItem(IQuaneVelProjectNode node, QuaneVelEnumProjectNodeDiagnosisState state, DateTime timestamp)
        {
            Node = node;
            State = state;
            TimeStamp = timestamp;
        }
    }
}
