/*
 * Translates combo box items by position, storing each item's text under the box name plus its
 * index, such as cbMode0 and cbMode1.
 */
using System.Windows.Forms;
using System.Text;

namespace PWUtil.Language.Classes.Translator
{
    public class TranslatorComboBox : TranslatorBase
    {
        public override void SetDefault(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            ComboBox cb = parent as ComboBox;
            for (int i = 0; i < cb.Items.Count; i++)
            {
                // Dictionary.Add throws ArgumentException for an existing key, so one helper can
                // record a combo box's defaults only once.
                helper.DefaultCol.Add(cb.Name + i.ToString(), cb.Items[i].ToString());
            }
        }

        public override void Update(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            ComboBox cb = (ComboBox)parent;
            for (int i = 0; i < cb.Items.Count; i++)
            {
                string name = cb.Name + i.ToString();
                if (helper.DefaultCol.ContainsKey(name))
                {
                    // Only items present when defaults were captured are replaced, and each
                    // replaced item becomes a string.
                    cb.Items[i] = helper.GetString(name, helper.DefaultCol[name]);
                }
            }
        }
    }
}
