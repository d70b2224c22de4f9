/*
 * Args carrying a log descriptor, with an empty invoke id from base().
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventLogDescriptorArgs : QuaneVelEventBaseArgs
    {
        public QuaneVelLogDescriptor Log { get; private set; }

        public QuaneVelEventLogDescriptorArgs(QuaneVelLogDescriptor log) : base()
        {
            Log = log;
        }
    }
}
