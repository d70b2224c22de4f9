// Stand-in for Crownwood.DotNetMagic.Controls.TabControl and TabPage, written from this program's callers:
// a System.Windows.Forms.TabControl whose pages carry a Title, a ToolTip and their own header colours.
using System.Drawing;
using System.Windows.Forms;
using Crownwood.DotNetMagic.Common;

namespace Crownwood.DotNetMagic.Controls
{
    public enum OfficeStyle { OneNote = 5 }

    public class TabControl : System.Windows.Forms.TabControl
    {
        public TabControl()
        {
            DrawMode = TabDrawMode.OwnerDrawFixed;
        }

        /// <summary>
        /// These settings are only stored and nothing here reads them, so tabs cannot be dragged
        /// into a new order and keep this stub's owner-drawn look, unlike DotNetMagic.
        /// </summary>
        public bool AllowDragReorder { get; set; }
        public bool MediaPlayerDockSides { get; set; }
        public bool OfficeDockSides { get; set; }
        public OfficeStyle OfficeStyle { get; set; }
        public bool ShowDropSelect { get; set; }
        public VisualStyle Style { get; set; }

        public bool PositionTop
        {
            get { return Alignment == TabAlignment.Top; }
            set { Alignment = value ? TabAlignment.Top : TabAlignment.Bottom; }
        }

        public bool TextTips
        {
            get { return ShowToolTips; }
            set { ShowToolTips = value; }
        }

        public new TabPage SelectedTab
        {
            get { return base.SelectedTab as TabPage; }
            set { base.SelectedTab = value; }
        }

        // Tab headers in the page's Select*/Inactive* colours (Empty keeps the system colour).
        protected override void OnDrawItem(DrawItemEventArgs e)
        {
            var page = TabPages[e.Index];
            var own = page as TabPage;
            bool sel = e.Index == SelectedIndex;
            Color back = SystemColors.Control, text = SystemColors.ControlText;
            if (own != null)
            {
                Color b = sel ? own.SelectTextBackColor : own.InactiveTextBackColor;
                Color t = sel ? own.SelectTextColor : own.InactiveTextColor;
                if (!b.IsEmpty) back = b;
                if (!t.IsEmpty) text = t;
            }
            using (var brush = new SolidBrush(back)) e.Graphics.FillRectangle(brush, e.Bounds);
            TextRenderer.DrawText(e.Graphics, page.Text, Font, e.Bounds, text,
                TextFormatFlags.HorizontalCenter | TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine);
        }
    }

    public class TabPage : System.Windows.Forms.TabPage
    {
        Color m_SelectBackColor;

        public Color InactiveTextBackColor { get; set; }
        public Color InactiveTextColor { get; set; }
        public Color SelectTextBackColor { get; set; }
        public Color SelectTextColor { get; set; }

        // The page body is only seen while it is selected; a set colour becomes its background.
        public Color SelectBackColor
        {
            get { return m_SelectBackColor; }
            set { m_SelectBackColor = value; if (!value.IsEmpty) BackColor = value; }
        }

        public Color InactiveBackColor { get; set; }

        public string Title
        {
            get { return Text; }
            set { Text = value; }
        }

        public string ToolTip
        {
            get { return ToolTipText; }
            set { ToolTipText = value; }
        }

        public bool Selected
        {
            get { var tc = Parent as System.Windows.Forms.TabControl; return tc != null && tc.SelectedTab == this; }
            set { var tc = Parent as System.Windows.Forms.TabControl; if (value && tc != null) tc.SelectedTab = this; }
        }
    }
}
