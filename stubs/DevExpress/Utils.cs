// Stand-in for DevExpress.Utils (appearances, graphics cache, DefaultBoolean) and DevExpress.LookAndFeel,
// written from this program's callers.
using System;
using System.Collections.Generic;
using System.Drawing;

namespace DevExpress.Utils
{
    /// <summary>
    /// DevExpress's DefaultBoolean also has a Default member; this stub has only True and False, so
    /// a field left unset reads as True.
    /// </summary>
    public enum DefaultBoolean { True, False }

    public class AppearanceOptions
    {
        public bool UseBackColor { get; set; }
    }

    public class AppearanceObject
    {
        public Color BackColor { get; set; }
        public Color ForeColor { get; set; }
        public Font Font { get; set; }
        public AppearanceOptions Options { get; } = new AppearanceOptions();

        public Brush GetForeBrush(GraphicsCache cache) { return cache.GetSolidBrush(ForeColor); }
    }

    // Keeps the brushes made during one paint and frees them afterwards.
    public class GraphicsCache : IDisposable
    {
        readonly Dictionary<Color, SolidBrush> m_Brushes = new Dictionary<Color, SolidBrush>();

        public Brush GetSolidBrush(Color color)
        {
            SolidBrush brush;
            if (!m_Brushes.TryGetValue(color, out brush)) m_Brushes[color] = brush = new SolidBrush(color);
            return brush;
        }

        public void Dispose()
        {
            foreach (var brush in m_Brushes.Values) brush.Dispose();
            m_Brushes.Clear();
        }
    }
}

namespace DevExpress.LookAndFeel
{
    public class UserLookAndFeel
    {
        public string SkinName { get; set; }
        public bool UseDefaultLookAndFeel { get; set; } = true;
    }
}
