/*
 * Exception for a cancelled action. It derives from QuaneVelException and keeps the same three
 * constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionActionCancelled : QuaneVelException
    {
        public QuaneVelExceptionActionCancelled() { }

        public QuaneVelExceptionActionCancelled(string message) : base(message) { }

        public QuaneVelExceptionActionCancelled(string message, Exception innerException) : base(message, innerException) { }
    }
}
