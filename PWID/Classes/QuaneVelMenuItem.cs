/*
 * Models one menu entry with caption, check and enabled states, an icon and user-interface
 * details, linked upward to a parent item; Parent is the only property with a setter, so an item
 * can be re-attached after construction.
 */
using System;
using System.Drawing;
using PWID.Enumerations;

namespace PWID.Classes
{
    public class QuaneVelMenuItem
    {
        /// <summary>
        /// Each instance gets a new GUID string here, assigned before the constructor body runs.
        /// </summary>
        public string Id { get; } = Guid.NewGuid().ToString();
        public bool HasUi { get; }
        public string Caption { get; }
        public bool Checked { get; }
        public bool Enabled { get; }
        public Icon Icon { get; }
        public QuaneVelMenuItem Parent { get; set; }
        public QuaneVelEnumUserinterfaceType UiTyp { get; }
        public string UiTypInfo { get; }

        public QuaneVelMenuItem(bool hasui, string caption, bool check, bool enabled, Icon icon, QuaneVelMenuItem parent, QuaneVelEnumUserinterfaceType uityp, string uitypinfo)
        {
            HasUi = hasui;
            Caption = caption;
            Checked = check;
            Enabled = enabled;
            Icon = icon;
            Parent = parent;
            UiTyp = uityp;
            UiTypInfo = uitypinfo;
        }
    }
}
