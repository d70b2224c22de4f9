/*
 * Cancelable args that name the project node an operation would affect.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventCancelProjectNodeArgs : QuaneVelEventCancelBaseArgs
    {
        public IQuaneVelProjectNode ProjectNode { get; private set; }

        public QuaneVelEventCancelProjectNodeArgs(string invokeId, IQuaneVelProjectNode node) : base(invokeId)
        {
            ProjectNode = node;
        }
    }
}
