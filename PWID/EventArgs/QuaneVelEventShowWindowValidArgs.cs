/*
 * Cancelable args asking whether a window may be shown. The args give the source, the user
 * interface type and a type info string.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventShowWindowValidArgs : QuaneVelEventCancelBaseArgs
    {
        public IQuaneVelDescriptor Source { get; private set; }
        public QuaneVelEnumUserinterfaceType UiTyp { get; private set; }
        public string TypInfo { get; private set; }

        public QuaneVelEventShowWindowValidArgs(string invokeId, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType uiTyp, string typInfo) : base(invokeId)
        {
            Source = source;
            UiTyp = uiTyp;
            TypInfo = typInfo;
        }
    }
}
