/*
 * Args carrying a project node, with an empty invoke id.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventProjectNodeArgs : QuaneVelEventBaseArgs
    {
        public IQuaneVelProjectNode ProjectNode { get; private set; }

        public QuaneVelEventProjectNodeArgs(IQuaneVelProjectNode node) : base()
        {
            ProjectNode = node;
        }
    }
}
