/*
 * Args carrying a window and the invoke id of the request it answers.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventWindowArgs : QuaneVelEventBaseArgs
    {
        public IQuaneVelWindow Window { get; private set; }

        public QuaneVelEventWindowArgs(string invokeId, IQuaneVelWindow window) : base(invokeId)
        {
            Window = window;
        }
    }
}
