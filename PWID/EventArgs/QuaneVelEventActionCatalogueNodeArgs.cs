/*
 * Action result args that add the catalogue node the action concerned to the base's invoke id,
 * success flag and exception; every property is read-only outside the constructor.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionCatalogueNodeArgs : QuaneVelEventActionBaseArgs
    {
        public IQuaneVelCatalogueNode CatalogueNode { get; private set; }

        public QuaneVelEventActionCatalogueNodeArgs(string invokeId, bool success, Exception exception, IQuaneVelCatalogueNode node) : base(invokeId, success, exception)
        {
            CatalogueNode = node;
        }
    }
}
