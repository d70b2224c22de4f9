/*
 * Action result args that carry identification information as a plain object, so a handler must
 * cast Data to the type it expects.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionIdentificationInformationArgs : QuaneVelEventActionBaseArgs
    {
        public object Data { get; private set; }

        public QuaneVelEventActionIdentificationInformationArgs(string invokeId, bool success, Exception exception, object data) : base(invokeId, success, exception)
        {
            Data = data;
        }
    }
}
