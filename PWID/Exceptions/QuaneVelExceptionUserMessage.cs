/*
 * Exception that carries a user message. It derives from QuaneVelException and keeps the same
 * three constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionUserMessage : QuaneVelException
    {
        public QuaneVelExceptionUserMessage() { }

        public QuaneVelExceptionUserMessage(string message) : base(message) { }

        public QuaneVelExceptionUserMessage(string message, Exception innerException) : base(message, innerException) { }
    }
}
