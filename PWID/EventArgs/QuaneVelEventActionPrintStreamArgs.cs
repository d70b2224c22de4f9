/*
 * Action result args that hold the print output as a string named Stream, not as a
 * System.IO.Stream.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionPrintStreamArgs : QuaneVelEventActionBaseArgs
    {
        public string Stream { get; private set; }

        public QuaneVelEventActionPrintStreamArgs(string invokeId, bool success, Exception exception, string stream) : base(invokeId, success, exception)
        {
            Stream = stream;
        }
    }
}
