/*
 * Translates only the column headers of a list view, keyed by list name, _ColumnHeader and column
 * index, e.g. lvFiles_ColumnHeader0; items and child controls are not visited.
 */
using System;
using System.Windows.Forms;
using System.Text;

namespace PWUtil.Language.Classes.Translator
{
    public class TranslatorListView : TranslatorBase
    {
        public override void SetDefault(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            foreach (ColumnHeader h in ((ListView)parent).Columns)
            {
                // Add throws on an existing key, so capturing the same list view twice fails.
                helper.DefaultCol.Add(parent.Name + "_ColumnHeader" + h.Index.ToString(), h.Text);
            }
        }

        public override void Update(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            foreach (ColumnHeader h in ((ListView)parent).Columns)
            {
                string name = parent.Name + "_ColumnHeader" + h.Index.ToString();
                // Columns added after capture have no stored key and keep their text.
                if (helper.DefaultCol.ContainsKey(name))
                {
                    h.Text = helper.GetString(name, helper.DefaultCol[name]);
                }
            }
        }
    }
}
