/*
 * Action result args for a project action, adding the project name to the base's invoke id,
 * success flag and exception.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionProjectArgs : QuaneVelEventActionBaseArgs
    {
        public string Name { get; private set; }

        public QuaneVelEventActionProjectArgs(string invokeId, bool success, Exception exception, string name) : base(invokeId, success, exception)
        {
            Name = name;
        }
    }
}
