// Stand-in for Crownwood.DotNetMagic.Controls.TitleBar, written from this program's callers: a painted caption
// bar (gradient, horizontal or vertical text) with an optional arrow button that raises ButtonClick.
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Windows.Forms;
using Crownwood.DotNetMagic.Common;

namespace Crownwood.DotNetMagic.Controls
{
    public enum ArrowButton { None = 0, TiledLeft = 3, TiledRight = 4 }

    public enum GradientColoring { ActiveCaption = 1 }

    public class TitleBar : Control
    {
        ArrowButton m_Arrow;
        LayoutDirection m_Direction;
        StringAlignment m_TextAlignment = StringAlignment.Near;
        bool m_OverButton;

        public event EventHandler ButtonClick;

        public TitleBar()
        {
            SetStyle(ControlStyles.AllPaintingInWmPaint | ControlStyles.OptimizedDoubleBuffer | ControlStyles.ResizeRedraw | ControlStyles.UserPaint, true);
        }

        /// <summary>
        /// Style and ApplyMediaPlayerClearType are stored but never read by this stub's painting,
        /// unlike DotNetMagic, where Style picks the drawing theme.
        /// </summary>
        public bool ApplyMediaPlayerClearType { get; set; }
        public Color GradientActiveColor { get; set; }
        public GradientColoring GradientColoring { get; set; }
        public Color MouseOverColor { get; set; }
        public VisualStyle Style { get; set; }

        public ArrowButton ArrowButton
        {
            get { return m_Arrow; }
            set { m_Arrow = value; Invalidate(); }
        }

        public LayoutDirection Direction
        {
            get { return m_Direction; }
            set { m_Direction = value; Invalidate(); }
        }

        public StringAlignment TextAlignment
        {
            get { return m_TextAlignment; }
            set { m_TextAlignment = value; Invalidate(); }
        }

        protected override void OnTextChanged(EventArgs e) { base.OnTextChanged(e); Invalidate(); }

        // The button is a square at the start of a vertical bar or at the end of a horizontal one.
        Rectangle ButtonRect
        {
            get
            {
                if (m_Arrow == ArrowButton.None) return Rectangle.Empty;
                int size = Math.Min(Width, Height);
                return m_Direction == LayoutDirection.Vertical ? new Rectangle(0, 0, size, size) : new Rectangle(Width - size, 0, size, size);
            }
        }

        protected override void OnPaint(PaintEventArgs e)
        {
            Rectangle rc = ClientRectangle;
            if (rc.Width <= 0 || rc.Height <= 0) return;
            Color c1 = GradientColoring == GradientColoring.ActiveCaption ? SystemColors.ActiveCaption : BackColor;
            Color c2 = GradientColoring == GradientColoring.ActiveCaption ? SystemColors.GradientActiveCaption : GradientActiveColor;
            if (c2.IsEmpty) c2 = c1;
            using (var brush = new LinearGradientBrush(rc, c1, c2, m_Direction == LayoutDirection.Vertical ? 90f : 0f))
                e.Graphics.FillRectangle(brush, rc);

            Rectangle btn = ButtonRect, txt = rc;
            if (!btn.IsEmpty)
            {
                if (m_OverButton && !MouseOverColor.IsEmpty)
                    using (var brush = new SolidBrush(MouseOverColor)) e.Graphics.FillRectangle(brush, btn);
                int m = btn.Width / 4, cx = btn.X + btn.Width / 2, cy = btn.Y + btn.Height / 2;
                Point[] tri = m_Arrow == ArrowButton.TiledLeft
                    ? new[] { new Point(cx + m / 2, cy - m), new Point(cx + m / 2, cy + m), new Point(cx - m / 2, cy) }
                    : new[] { new Point(cx - m / 2, cy - m), new Point(cx - m / 2, cy + m), new Point(cx + m / 2, cy) };
                using (var brush = new SolidBrush(ForeColor)) e.Graphics.FillPolygon(brush, tri);
                if (m_Direction == LayoutDirection.Vertical) { txt.Y += btn.Height; txt.Height -= btn.Height; }
                else txt.Width -= btn.Width;
            }

            using (var fmt = new StringFormat { Alignment = m_TextAlignment, LineAlignment = StringAlignment.Center, Trimming = StringTrimming.EllipsisCharacter })
            using (var brush = new SolidBrush(ForeColor))
            {
                fmt.FormatFlags = StringFormatFlags.NoWrap;
                if (m_Direction == LayoutDirection.Vertical)
                {
                    // Vertical text: drawn turned by 90 degrees, reading from top to bottom.
                    e.Graphics.TranslateTransform(txt.Right, txt.Top);
                    e.Graphics.RotateTransform(90);
                    txt = new Rectangle(0, 0, txt.Height, txt.Width);
                }
                e.Graphics.DrawString(Text, Font, brush, txt, fmt);
                e.Graphics.ResetTransform();
            }
        }

        protected override void OnMouseMove(MouseEventArgs e)
        {
            base.OnMouseMove(e);
            bool over = ButtonRect.Contains(e.Location);
            if (over != m_OverButton) { m_OverButton = over; Invalidate(); }
        }

        protected override void OnMouseLeave(EventArgs e)
        {
            base.OnMouseLeave(e);
            if (m_OverButton) { m_OverButton = false; Invalidate(); }
        }

        protected override void OnMouseClick(MouseEventArgs e)
        {
            base.OnMouseClick(e);
            if (e.Button == MouseButtons.Left && ButtonRect.Contains(e.Location)) ButtonClick?.Invoke(this, EventArgs.Empty);
        }
    }
}
