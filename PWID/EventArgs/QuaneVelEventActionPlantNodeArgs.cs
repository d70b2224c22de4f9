/*
 * Action result args that add the plant node the action concerned to the base's invoke id, success
 * flag and exception.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionPlantNodeArgs : QuaneVelEventActionBaseArgs
    {
        public IQuaneVelPlantNode PlantNode { get; private set; }

        public QuaneVelEventActionPlantNodeArgs(string invokeId, bool success, Exception exception, IQuaneVelPlantNode node) : base(invokeId, success, exception)
        {
            PlantNode = node;
        }
    }
}
