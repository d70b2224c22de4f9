/*
 * Exception for a function that is already running. It derives from QuaneVelException and keeps
 * the same three constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionFunctionAlreadyRunning : QuaneVelException
    {
        public QuaneVelExceptionFunctionAlreadyRunning() { }

        public QuaneVelExceptionFunctionAlreadyRunning(string message) : base(message) { }

        public QuaneVelExceptionFunctionAlreadyRunning(string message, Exception innerException) : base(message, innerException) { }
    }
}
