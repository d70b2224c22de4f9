/*
 * Action result args that add a log descriptor to the base's invoke id, success flag and
 * exception; every property is fixed by the constructor.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionLogDescriptorArgs : QuaneVelEventActionBaseArgs
    {
        public QuaneVelLogDescriptor Log { get; private set; }

        public QuaneVelEventActionLogDescriptorArgs(string invokeId, bool success, Exception exception, QuaneVelLogDescriptor log) : base(invokeId, success, exception)
        {
            Log = log;
        }
    }
}
