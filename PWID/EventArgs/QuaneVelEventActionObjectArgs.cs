/*
 * Action result args that carry an untyped object, so a handler must cast Object before using it.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionObjectArgs : QuaneVelEventActionBaseArgs
    {
        public object Object { get; private set; }

        public QuaneVelEventActionObjectArgs(string invokeId, bool success, Exception exception, object obj) : base(invokeId, success, exception)
        {
            Object = obj;
        }
    }
}
