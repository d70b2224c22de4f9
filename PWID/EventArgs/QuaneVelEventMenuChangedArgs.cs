/*
 * Args raised when a menu changes: they name the menu type and the project node the menu belongs
 * to.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventMenuChangedArgs : QuaneVelEventBaseArgs
    {
        public QuaneVelEnumMenuTyp Typ { get; private set; }
        public IQuaneVelProjectNode ProjectNode { get; private set; }

        public QuaneVelEventMenuChangedArgs(QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode projectNode) : base()
        {
            Typ = typ;
            ProjectNode = projectNode;
        }
    }
}
