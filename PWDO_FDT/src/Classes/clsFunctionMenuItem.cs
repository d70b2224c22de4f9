/*
 * Builds menu entries that add an optional function number to the base menu item; each shorter
 * constructor chains to a longer one, filling defaults for the arguments it omits.
 */
using System;
using System.Drawing;
using PWID.Classes;
using PWID.Enumerations;

namespace PWDO_FDT.Classes
{
	/// <summary>
	/// Menu entry that also carries a function number; FunctionId stays null when the entry has
	/// none.
	/// </summary>
	public class clsFunctionMenuItem : QuaneVelMenuItem
	{
		/// <summary>
		/// Only the full constructor assigns this, and every shorter overload passes null.
		/// </summary>
		public readonly System.Nullable<int> FunctionId;
		internal clsFunctionMenuItem(bool hasui, string caption, bool check, bool enabled, Icon icon, QuaneVelMenuItem parent, QuaneVelEnumUserinterfaceType uityp, string uitypinfo,System.Nullable<int> functionid)
			: base(hasui, caption, check, enabled, icon, parent, uityp, uitypinfo)
		{
			FunctionId = functionid;
		}
		internal clsFunctionMenuItem(bool hasui, string caption, bool check, bool enabled, Icon icon, QuaneVelMenuItem parent, QuaneVelEnumUserinterfaceType uityp, string uitypinfo)
			: this(hasui, caption, check, enabled, icon, parent, uityp, uitypinfo, null)
		{
		}
		/// <summary>
		/// Passes an empty UI info string and no function number.
		/// </summary>
		internal clsFunctionMenuItem(bool hasui, string caption, bool check, bool enabled, Icon icon, QuaneVelMenuItem parent, QuaneVelEnumUserinterfaceType uityp)
			: this(hasui, caption, check, enabled, icon, parent, uityp, "", null)
		{
		}
		/// <summary>
		/// Creates an entry that is unchecked and enabled, with no icon, no parent, UI type None
		/// and empty UI info.
		/// </summary>
		internal clsFunctionMenuItem(bool hasui, string caption)
			: this(hasui, caption, false, true, null, null, QuaneVelEnumUserinterfaceType.None, "", null)
		{
		}
	}
}
