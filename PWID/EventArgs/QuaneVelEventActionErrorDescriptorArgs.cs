/*
 * Action result args that add an error descriptor to the base's invoke id, success flag and
 * exception; every property is fixed by the constructor.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionErrorDescriptorArgs : QuaneVelEventActionBaseArgs
    {
        public QuaneVelErrorDescriptor Error { get; private set; }

        public QuaneVelEventActionErrorDescriptorArgs(string invokeId, bool success, Exception exception, QuaneVelErrorDescriptor error) : base(invokeId, success, exception)
        {
            Error = error;
        }
    }
}
