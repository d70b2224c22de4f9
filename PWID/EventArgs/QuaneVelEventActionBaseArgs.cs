/*
 * Base for action result args: it carries the invoke id, a success flag and any exception, all
 * fixed once constructed because the setters are private.
 */
using System;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionBaseArgs : QuaneVelEventBaseArgs
    {
        public bool Success { get; private set; }
        public Exception Exception { get; private set; }

        public QuaneVelEventActionBaseArgs(string invokeId, bool success, Exception exception) : base(invokeId)
        {
            Success = success;
            Exception = exception;
        }
    }
}
