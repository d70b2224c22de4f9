/*
 * Action result args that add the project node the action concerned to the base's invoke id,
 * success flag and exception.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionProjectNodeArgs : QuaneVelEventActionBaseArgs
    {
        public IQuaneVelProjectNode ProjectNode { get; private set; }

        public QuaneVelEventActionProjectNodeArgs(string invokeId, bool success, Exception exception, IQuaneVelProjectNode node) : base(invokeId, success, exception)
        {
            ProjectNode = node;
        }
    }
}
