/*
 * Cancelable args naming the plant node to be removed; a handler sets Cancel to veto the removal.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventRemovePlantNodeValidArgs : QuaneVelEventCancelBaseArgs
    {
        public IQuaneVelPlantNode PlantNode { get; private set; }

        public QuaneVelEventRemovePlantNodeValidArgs(string invokeId, IQuaneVelPlantNode node) : base(invokeId)
        {
            PlantNode = node;
        }
    }
}
