// Stand-in for Crownwood.DotNetMagic.Controls.SlidingTitleBar, written from this program's callers: a title strip
// that slides its Panel open (the control grows by the panel's height) and shut again when clicked.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Crownwood.DotNetMagic.Controls
{
    public class SlidingTitleBar : Control, ISupportInitialize
    {
        readonly Panel m_Panel = new Panel();
        int m_TitleHeight = 28, m_PanelHeight = 100;
        bool m_Over;
        Font m_TitleFont;

        public SlidingTitleBar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
            Controls.Add(m_Panel);
        }

        public bool Arrows { get; set; }
        public Color MouseOverColor { get; set; }
        public bool SlideOnHover { get; set; }

        [DesignerSerializationVisibility(DesignerSerializationVisibility.Content)]
        public Panel Panel { get { return m_Panel; } }

        public Font TitleFont
        {
            get { return m_TitleFont ?? Font; }
            set { m_TitleFont = value; Invalidate(); }
        }

        public void BeginInit() { }

        // The designer's size is the shut bar; the panel's size is what it opens to.
        public void EndInit()
        {
            if (m_Panel.Height > 0) m_PanelHeight = m_Panel.Height;
            if (!m_Panel.Visible) m_TitleHeight = Height;
            PerformLayout();
        }

        // The panel fills the space below the title strip.
        protected override void OnLayout(LayoutEventArgs e)
        {
            base.OnLayout(e);
            m_Panel.SetBounds(0, m_TitleHeight, Width, Math.Max(0, Height - m_TitleHeight));
        }

        void Toggle()
        {
            if (m_Panel.Visible)
            {
                m_PanelHeight = m_Panel.Height;
                m_Panel.Visible = false;
                Height = m_TitleHeight;
            }
            else
            {
                Height = m_TitleHeight + m_PanelHeight;
                m_Panel.Visible = true;
            }
            Invalidate();
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }

        protected override void OnPaint(PaintEventArgs e)
        {
            var title = new Rectangle(0, 0, Width, m_TitleHeight);
            Color back = m_Over && !MouseOverColor.IsEmpty ? MouseOverColor : SystemColors.Control;
            using (var brush = new SolidBrush(back)) e.Graphics.FillRectangle(brush, title);
            var txt = new Rectangle(4, 0, Width - 8, m_TitleHeight);
            if (Arrows)
            {
                int m = m_TitleHeight / 5, cx = m_TitleHeight / 2, cy = m_TitleHeight / 2;
                Point[] tri = m_Panel.Visible
                    ? new[] { new Point(cx - m, cy - m / 2), new Point(cx + m, cy - m / 2), new Point(cx, cy + m / 2) }
                    : new[] { new Point(cx - m, cy + m / 2), new Point(cx + m, cy + m / 2), new Point(cx, cy - m / 2) };
                using (var brush = new SolidBrush(ForeColor)) e.Graphics.FillPolygon(brush, tri);
                txt.X = m_TitleHeight; txt.Width = Width - m_TitleHeight - 4;
            }
            TextRenderer.DrawText(e.Graphics, Text, TitleFont, txt, ForeColor,
                TextFormatFlags.VerticalCenter | TextFormatFlags.SingleLine | TextFormatFlags.EndEllipsis);
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (e.Button == MouseButtons.Left && e.Y < m_TitleHeight) Toggle();
        }

        protected override void OnMouseEnter(EventArgs e)
        {
            base.OnMouseEnter(e);
            m_Over = true;
            Invalidate();
            if (SlideOnHover && !m_Panel.Visible) Toggle();
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            m_Over = false;
            Invalidate();
        }
    }
}
