/*
 * Args reporting progress as a float; the constructor applies no range check.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventProgressArgs : QuaneVelEventBaseArgs
    {
        public float Progress { get; private set; }

        public QuaneVelEventProgressArgs(string invokeId, float progress) : base(invokeId)
        {
            Progress = progress;
        }
    }
}
