/*
 * Cancelable base for the Before action args; it adds nothing and only demands an invoke id.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventBeforeActionBaseArgs : QuaneVelEventCancelBaseArgs
    {

        public QuaneVelEventBeforeActionBaseArgs(string invokeId) : base(invokeId)
        {
        }
    }
}
