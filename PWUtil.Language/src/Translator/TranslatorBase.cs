/*
 * Contract for control translators: SetDefault stores a control's original texts in the helper's
 * DefaultCol, and Update writes the translations back.
 */
using System.Windows.Forms;


namespace PWUtil.Language.Classes.Translator
{
    public abstract class TranslatorBase
    {        
        public abstract void SetDefault(ControlLanguageHelper helper, Control ctrl, bool forcecontrols = false);
        public abstract void Update(ControlLanguageHelper helper, Control ctrl, bool forcecontrols = false);
        
        /// <summary>
        /// Hook called from ControlLanguageHelper.Initialize for registered translators.
        /// </summary>
        public virtual void SetGlobalDefault(ControlLanguageHelper helper)
        {
        }
    }
}
