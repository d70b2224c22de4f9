/*
 * Root exception type: its three constructors mirror System.Exception's, so catching it also
 * catches every subclass here.
 */
using System;

namespace PWID.Exceptions
{
    public class QuaneVelException : Exception
    {
        public QuaneVelException() { }

        public QuaneVelException(string message) : base(message) { }

        public QuaneVelException(string message, Exception innerException) : base(message, innerException) { }
    }
}
