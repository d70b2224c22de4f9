/*
 * Exception for a user cancel. It derives from QuaneVelException and keeps the same three
 * constructors.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelExceptionUserCancel : QuaneVelException
    {
        public QuaneVelExceptionUserCancel() { }

        public QuaneVelExceptionUserCancel(string message) : base(message) { }

        public QuaneVelExceptionUserCancel(string message, Exception innerException) : base(message, innerException) { }
    }
}
