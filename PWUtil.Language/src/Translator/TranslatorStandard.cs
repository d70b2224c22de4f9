/*
 * Fallback translator for control types without a registered translator. It stores a control's
 * Text, joined with its tooltip by a pipe, under the control's name. It then recurses into the
 * children through the helper, so each child gets its own translator. Update splits the stored
 * translation on the pipe to restore text and tooltip. Recursion stops at UserControls unless
 * forced.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text;

namespace PWUtil.Language.Classes.Translator
{
    public class TranslatorStandard : TranslatorBase
    {
        /// <summary>
        /// Matched by exact type; it is public through ExcludeTypeList, and the helpers share one
        /// static standard translator, so additions affect every helper.
        /// </summary>
        private List<Type> m_ExcludeTypeList;
        public TranslatorStandard()
        {
            m_ExcludeTypeList = new List<Type>();
            m_ExcludeTypeList.Add(typeof(Panel));
            m_ExcludeTypeList.Add(typeof(StatusStrip));            
            m_ExcludeTypeList.Add(typeof(TextBox));
        }

        public override void SetDefault(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            // Excluded types keep their own text, but their children are still walked below.
            if (!m_ExcludeTypeList.Contains(parent.GetType()))
            {                                
                string name = parent.Name;
                // Unnamed controls are skipped, and the first entry for a name wins, so controls
                // sharing a name all get the text of the one met first.
                if (!string.IsNullOrEmpty(name) && (!helper.DefaultCol.ContainsKey(name)))
                {
                    string tx = parent.Text;
                    if (helper.Tooltip != null)
                    {
                        string tooltip = helper.Tooltip.GetToolTip(parent);
                        if (!string.IsNullOrEmpty(tooltip))
                        {
                            // Text OK with tooltip Apply changes is stored as OK|Apply changes.
                            tx += "|" + tooltip;
                        }
                    }
                    // A control with neither text nor tooltip is not stored, so Update leaves it
                    // alone.
                    if (tx != "")
                    {
                        helper.DefaultCol.Add(parent.Name, tx);
                    }
                }
            }

            // Recursive calls pass false, so only the helper's root is forced and children of
            // nested UserControls are skipped.
            if (forcecontrols || !(parent is UserControl))
            {
                foreach (Control child in parent.Controls)
                {
                    helper.SaveControlDefault(child, false);
                }
            }
        }

        public override void Update(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
            if (!m_ExcludeTypeList.Contains(parent.GetType()))
            {
                string name = parent.Name;
                if (!string.IsNullOrEmpty(name) && helper.DefaultCol.ContainsKey(name))
                {
                    string translated = helper.GetString(name, helper.DefaultCol[name]);
                    // Text after a second pipe is ignored.
                    string[] split = translated.Split('|');
                    
                    if (split.Length >= 1)
                    {
                        parent.Text = split[0];
                        // A translation without a pipe keeps the control's current tooltip.
                        if (helper.Tooltip != null && split.Length > 1)
                        {
                            helper.Tooltip.SetToolTip(parent, split[1]);
                        }
                    }
                }
            }
            if (forcecontrols || !(parent is UserControl))
            {
                foreach (Control child in parent.Controls)
                {
                    helper.UpdateControl(child, false);
                }
            }
        }

        public List<Type> ExcludeTypeList
        {
            get
            {
                return this.m_ExcludeTypeList;
            }
        }
    }
}
