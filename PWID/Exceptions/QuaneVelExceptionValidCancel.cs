/*
 * Exception for a validation cancel. It derives from QuaneVelException and keeps the same three
 * constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionValidCancel : QuaneVelException
    {
        public QuaneVelExceptionValidCancel() { }

        public QuaneVelExceptionValidCancel(string message) : base(message) { }

        public QuaneVelExceptionValidCancel(string message, Exception innerException) : base(message, innerException) { }
    }
}
