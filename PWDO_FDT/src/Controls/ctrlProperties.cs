/*
 * Edits a project node's tag, sort key, visibility and comment. OnInitialized loads these four
 * values from the node the base control supplies as Source. The Apply button writes back only the
 * values that differ. Tag, sort key and visibility go through the node's Begin/End setter pairs.
 * The comment goes through IPropertySupport, which also gets its change flag set.
 */
using System;
using System.Windows.Forms;
using PWID.Interfaces;
using PWUtil5;
using PWDO_FDT.Interfaces;

namespace PWDO_FDT.Controls
{
    /// <summary>
    /// DE: Eigenschaften eines Projektknotens: Tag, Sortierschlüssel, Sichtbarkeit, Kommentar
    /// EN: Properties of a project node: tag, sort key, visibility, comment
    /// </summary>
    public class ctrlProperties : ctrlPWBase
    {
        private readonly TextBox m_Tag = new TextBox();
        private readonly TextBox m_SortKey = new TextBox();
        private readonly CheckBox m_Visible = new CheckBox();
        private readonly TextBox m_Comment = new TextBox();
        private readonly Button m_Apply = new Button();
        private readonly Label[] m_Labels = { new Label(), new Label(), new Label() };

        public ctrlProperties()
        {
            Control[] rows = { m_Tag, m_SortKey, m_Visible, m_Comment };
            for (int i = 0; i < rows.Length; i++)
            {
                // Rows are 28 pixels apart starting at y=8: tag at 8, sort key at 36, visible at
                // 64 and comment at 92.
                rows[i].SetBounds(110, 8 + i * 28, 250, 22);
                // Only rows 0 and 1 get their label in this loop. The checkbox carries its own
                // text, so label 2 (Comment) is placed beside row 3 below.
                if (i < 3 && i != 2) { m_Labels[i].SetBounds(8, 10 + i * 28, 100, 20); Controls.Add(m_Labels[i]); }
                Controls.Add(rows[i]);
            }
            m_Labels[2].SetBounds(8, 10 + 3 * 28, 100, 20);
            Controls.Add(m_Labels[2]);
            m_Comment.Multiline = true;
            m_Comment.Height = 80;
            // y = 8 + 84 + 88 = 180, just under the comment box, which spans 92 to 172 at its
            // 80-pixel height.
            m_Apply.SetBounds(110, 8 + 3 * 28 + 88, 100, 24);
            m_Apply.Click += (s, e) => Apply();
            Controls.Add(m_Apply);
            SetTexts();
        }

        private IQuaneVelProjectNode Node { get { return Source as IQuaneVelProjectNode; } }

        private void SetTexts()
        {
            m_Labels[0].Text = "Tag";
            m_Labels[1].Text = "Sort key";
            m_Labels[2].Text = "Comment";
            m_Visible.Text = "Visible";
            m_Apply.Text = "Apply";
        }

        protected override bool OnInitialized()
        {
            IQuaneVelProjectNode node = Node;
            // Without a project node as Source, the fields are left unfilled and false is
            // returned.
            if (node == null) return false;
            m_Tag.Text = node.Tagname;
            m_SortKey.Text = node.SortKey;
            m_Visible.Checked = node.Visible;
            m_Comment.Text = node.Comment;
            return true;
        }

        protected override void OnLanguage()
        {
            SetTexts();
        }

        /// <summary>Writes the changed values back to the node.</summary>
        private void Apply()
        {
            IQuaneVelProjectNode node = Node;
            if (node.Tagname != m_Tag.Text)
                node.EndSetTagname(node.BeginSetTagname(clsGuid.GetGuid(false), m_Tag.Text, null, null));
            if (node.SortKey != m_SortKey.Text)
                node.EndSetSortKey(node.BeginSetSortKey(clsGuid.GetGuid(false), m_SortKey.Text, null, null));
            if (node.Visible != m_Visible.Checked)
                node.EndSetVisible(node.BeginSetVisible(clsGuid.GetGuid(false), m_Visible.Checked, null, null));
            IPropertySupport props = node as IPropertySupport;
            // Nodes without IPropertySupport keep their comment, and the change flag is set only
            // when the text really differs.
            if (props != null && props.Comment != m_Comment.Text)
            {
                props.Comment = m_Comment.Text;
                props.SetChangeFlag();
            }
        }
    }
}
