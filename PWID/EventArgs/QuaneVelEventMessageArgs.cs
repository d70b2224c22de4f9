/*
 * Args carrying a text message, with an empty invoke id.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventMessageArgs : QuaneVelEventBaseArgs
    {
        public string Message { get; private set; }

        public QuaneVelEventMessageArgs(string message) : base()
        {
            Message = message;
        }
    }
}
