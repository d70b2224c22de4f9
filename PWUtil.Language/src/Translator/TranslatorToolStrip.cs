/*
 * Translates tool strip and menu strip items, which are not in the Controls collection. It walks
 * Items and each drop-down's DropDownItems recursively and stores each item's Text under its Name.
 * Separators are skipped.
 */
using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text;

namespace PWUtil.Language.Classes.Translator
{
    public class TranslatorToolStrip : TranslatorBase
    {
        List<Type> m_ExcludeList;
        public TranslatorToolStrip()
        {
            m_ExcludeList = new List<Type>();
            m_ExcludeList.Add(typeof(ToolStripSeparator));
        }


        private void SetDefaultToolStripItem(ControlLanguageHelper helper, ToolStripItem item)
        {
            // An item whose name is already stored is skipped together with its sub-items, so the
            // first item with a given name wins.
            if (!m_ExcludeList.Contains(item.GetType()) && !helper.DefaultCol.ContainsKey(item.Name))
            {

                helper.DefaultCol.Add(item.Name, item.Text);

                // Recurses the same way as UpdateToolStripItem, so both walks reach the same
                // items.
                if (item is ToolStripDropDownItem)
                {
                    foreach (ToolStripItem child in ((ToolStripDropDownItem)item).DropDownItems)
                    {
                        SetDefaultToolStripItem(helper, child);
                    }
                }
            }
        }

        private void UpdateToolStripItem(ControlLanguageHelper helper, ToolStripItem item)
        {
            // Items without a stored entry are skipped with their sub-items, so a sub-item is
            // translated only when its parent item has an entry.
            if (!m_ExcludeList.Contains(item.GetType()) && helper.DefaultCol.ContainsKey(item.Name))
            {

                // An item stored under an empty name keeps its text, but its sub-items are still
                // walked.
                if (!string.IsNullOrEmpty(item.Name))
                    item.Text = helper.GetString(item.Name, helper.DefaultCol[item.Name]);

                if (item is ToolStripDropDownItem)
                {
                    foreach (ToolStripItem child in ((ToolStripDropDownItem)item).DropDownItems)
                    {
                        UpdateToolStripItem(helper, child);
                    }
                }
            }
        }
        /// <summary>
        /// Visits only the strip's top-level items; nested items are reached through
        /// SetDefaultToolStripItem.
        /// </summary>
        public override void  SetDefault(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
 	        foreach(ToolStripItem ti in ((ToolStrip)parent).Items)
            {
                SetDefaultToolStripItem(helper, ti);
            }
        }

        public override void  Update(ControlLanguageHelper helper, Control parent, bool forcecontrols = false)
        {
 	         foreach(ToolStripItem ti in ((ToolStrip)parent).Items)
            {
                UpdateToolStripItem(helper, ti);
            }
        }
    }
}
