/*
 * Cancelable Before args for a project action that carry the project name.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventBeforeActionProjectArgs : QuaneVelEventBeforeActionBaseArgs
    {
        public string Name { get; private set; }

        public QuaneVelEventBeforeActionProjectArgs(string invokeId, string name) : base(invokeId)
        {
            Name = name;
        }
    }
}
