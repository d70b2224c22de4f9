/*
 * Exception for an internal error. It derives from QuaneVelException and keeps the same three
 * constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionInternalError : QuaneVelException
    {
        public QuaneVelExceptionInternalError() { }

        public QuaneVelExceptionInternalError(string message) : base(message) { }

        public QuaneVelExceptionInternalError(string message, Exception innerException) : base(message, innerException) { }
    }
}
