/*
 * Action result args that add persistent data as a string to the base's invoke id, success flag
 * and exception.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionPersistentDataArgs : QuaneVelEventActionBaseArgs
    {
        public string Data { get; private set; }

        public QuaneVelEventActionPersistentDataArgs(string invokeId, bool success, Exception exception, string data) : base(invokeId, success, exception)
        {
            Data = data;
        }
    }
}
