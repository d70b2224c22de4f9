/*
 * Describes how a control's user interface is shown: its display type, its user-interface type and
 * extra type info.
 */
using PWID.Enumerations;

namespace PWID.Classes
{
    public class QuaneVelUserInterfaceInformation
    {
        public string Control { get; }
        public QuaneVelEnumWindowDisplayTyp DisplayTyp { get; }
        public QuaneVelEnumUserinterfaceType UiTyp { get; }
        public string UiTypInfo { get; }

        /// <summary>
        /// Defaults the display type to Docked, then chains on to the two-argument overload.
        /// </summary>
        public QuaneVelUserInterfaceInformation(string control) : this(control, QuaneVelEnumWindowDisplayTyp.Docked) { }

        /// <summary>
        /// Adds UiTyp None and an empty UiTypInfo, so every overload ends in the four-argument
        /// constructor.
        /// </summary>
        public QuaneVelUserInterfaceInformation(string control, QuaneVelEnumWindowDisplayTyp displaytyp) : this(control, displaytyp, QuaneVelEnumUserinterfaceType.None, "") { }

        public QuaneVelUserInterfaceInformation(string control, QuaneVelEnumWindowDisplayTyp displaytyp, QuaneVelEnumUserinterfaceType uityp, string uitypinfo)
        {
            Control = control;
            DisplayTyp = displaytyp;
            UiTyp = uityp;
            UiTypInfo = uitypinfo;
        }
    }
}
