/*
 * Hands each TabPage to the helper, which uses the standard translator for it. Page titles are
 * stored under page names and the pages' children are walked; the tab control's own text is not
 * stored.
 */
using System.Windows.Forms;

namespace PWUtil.Language.Classes.Translator
{
    public class TranslatorTabControl : TranslatorBase
    {
        public override void SetDefault(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            TabControl tc = parent as TabControl;
            foreach (TabPage p in tc.TabPages)
            {
                helper.SaveControlDefault(p, false);
            }
        }

        public override void Update(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            TabControl tc = parent as TabControl;
            foreach (TabPage p in tc.TabPages)
            {
                helper.UpdateControl(p, false);
            }
        }
    }
}
