/*
 * Args carrying one diagnosis data item; they pass no invoke id, so InvokeId is empty.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventDiagnosisDataItemArgs : QuaneVelEventBaseArgs
    {
        public QuaneVelDiagnosisDataItem DataItem { get; private set; }

        public QuaneVelEventDiagnosisDataItemArgs(QuaneVelDiagnosisDataItem item) : base()
        {
            DataItem = item;
        }
    }
}
