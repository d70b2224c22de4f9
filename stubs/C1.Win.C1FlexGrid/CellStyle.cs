// Stand-in for the ComponentOne FlexGrid (C1.Win.C1FlexGrid), written from this program's callers:
// named cell styles, their borders and the StyleInfo text ("Name{Key:Value;...}" entries, tab separated).
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    public class CellBorder
    {
        internal CellStyle Owner;
        public BorderStyleEnum Style = BorderStyleEnum.Flat;
        public int Width = 1;
        private Color? m_Color;
        public Color Color { get => m_Color ?? Owner?.Base?.Border.Color ?? SystemColors.ControlDark; set { m_Color = value; Owner?.Changed(); } }
        private BorderDirEnum? m_Direction;
        public BorderDirEnum Direction { get => m_Direction ?? Owner?.Base?.Border.Direction ?? BorderDirEnum.Both; set { m_Direction = value; Owner?.Changed(); } }
        internal bool ColorSet => m_Color.HasValue;
        internal void CopyFrom(CellBorder b) { Style = b.Style; Width = b.Width; m_Color = b.m_Color; m_Direction = b.m_Direction; }
    }

    public class CellStyle
    {
        internal C1FlexGrid Grid;
        private Color? m_BackColor, m_ForeColor;
        private Font m_Font;
        private ImageAlignEnum? m_ImageAlign;
        private TextAlignEnum? m_TextAlign;
        private Type m_DataType;
        private string m_Format;
        private bool? m_WordWrap;

        internal CellStyle(C1FlexGrid grid, string name) { Grid = grid; Name = name; Border = new CellBorder { Owner = this }; }

        public string Name { get; }
        public CellBorder Border { get; }
        // Values that a style leaves unset come from the grid's Normal style.
        internal CellStyle Base => (Grid == null || Grid.Styles.Normal == this) ? null : Grid.Styles.Normal;
        internal void Changed() => Grid?.Invalidate();

        public Color BackColor { get => m_BackColor ?? Base?.BackColor ?? SystemColors.Window; set { m_BackColor = value; Changed(); } }
        public Color ForeColor { get => m_ForeColor ?? Base?.ForeColor ?? SystemColors.WindowText; set { m_ForeColor = value; Changed(); } }
        public Font Font { get => m_Font ?? Base?.Font ?? Grid?.Font ?? Control.DefaultFont; set { m_Font = value; Changed(); } }
        public ImageAlignEnum ImageAlign { get => m_ImageAlign ?? Base?.ImageAlign ?? ImageAlignEnum.LeftCenter; set { m_ImageAlign = value; Changed(); } }
        public TextAlignEnum TextAlign { get => m_TextAlign ?? Base?.TextAlign ?? TextAlignEnum.GeneralCenter; set { m_TextAlign = value; Changed(); } }
        public Type DataType { get => m_DataType ?? Base?.DataType; set { m_DataType = value; Changed(); } }
        public string Format { get => m_Format ?? Base?.Format; set { m_Format = value; Changed(); } }
        public bool WordWrap { get => m_WordWrap ?? Base?.WordWrap ?? false; set { m_WordWrap = value; Changed(); } }

        internal void CopyFrom(CellStyle s)
        {
            m_BackColor = s.m_BackColor; m_ForeColor = s.m_ForeColor; m_Font = s.m_Font; m_ImageAlign = s.m_ImageAlign;
            m_TextAlign = s.m_TextAlign; m_WordWrap = s.m_WordWrap; m_DataType = s.m_DataType; m_Format = s.m_Format; Border.CopyFrom(s.Border);
        }

        // Reads "Key:Value;Key:Value;" as the designers write it; unknown keys are left alone.
        internal void Parse(string text)
        {
            foreach (string part in text.Split(';'))
            {
                int p = part.IndexOf(':');
                if (p < 0) continue;
                string key = part.Substring(0, p).Trim(), val = part.Substring(p + 1).Trim().Trim('"');
                switch (key)
                {
                    case "BackColor": m_BackColor = ParseColor(val); break;
                    case "ForeColor": m_ForeColor = ParseColor(val); break;
                    case "Font": m_Font = (Font)new FontConverter().ConvertFromInvariantString(val); break;
                    case "ImageAlign": m_ImageAlign = (ImageAlignEnum)Enum.Parse(typeof(ImageAlignEnum), val); break;
                    case "TextAlign": m_TextAlign = (TextAlignEnum)Enum.Parse(typeof(TextAlignEnum), val); break;
                    case "DataType": m_DataType = Type.GetType(val); break;
                    case "Format": m_Format = val; break;
                    case "WordWrap": m_WordWrap = bool.Parse(val); break;
                    case "Border":
                        var b = new List<string>(val.Split(','));
                        if (b.Count > 3 && Enum.TryParse(b[b.Count - 1].Trim(), out BorderDirEnum bd)) { Border.Direction = bd; b.RemoveAt(b.Count - 1); }
                        if (b.Count > 0 && Enum.TryParse(b[0].Trim(), out BorderStyleEnum bs)) Border.Style = bs;
                        if (b.Count > 1 && int.TryParse(b[1].Trim(), out int w)) Border.Width = w;
                        if (b.Count > 2) Border.Color = ParseColor(string.Join(",", b.GetRange(2, b.Count - 2)));
                        break;
                }
            }
        }

        private static Color ParseColor(string val) => (Color)new ColorConverter().ConvertFromInvariantString(val);

        internal string BuildString()
        {
            var sb = new StringBuilder();
            var cc = new ColorConverter();
            if (m_Font != null) sb.Append("Font:" + new FontConverter().ConvertToInvariantString(m_Font) + ";");
            if (m_BackColor.HasValue) sb.Append("BackColor:" + cc.ConvertToInvariantString(m_BackColor.Value) + ";");
            if (m_ForeColor.HasValue) sb.Append("ForeColor:" + cc.ConvertToInvariantString(m_ForeColor.Value) + ";");
            if (m_TextAlign.HasValue) sb.Append("TextAlign:" + m_TextAlign + ";");
            if (m_ImageAlign.HasValue) sb.Append("ImageAlign:" + m_ImageAlign + ";");
            if (m_DataType != null) sb.Append("DataType:" + m_DataType.FullName + ";");
            if (m_WordWrap.HasValue) sb.Append("WordWrap:" + m_WordWrap + ";");
            if (m_Format != null) sb.Append("Format:\"" + m_Format + "\";");
            if (Border.ColorSet) sb.Append("Border:" + Border.Style + "," + Border.Width + "," + cc.ConvertToInvariantString(Border.Color) + "," + Border.Direction + ";");
            return sb.ToString();
        }
    }

    public class CellStyleCollection : IEnumerable<CellStyle>
    {
        private readonly C1FlexGrid m_Grid;
        private readonly List<CellStyle> m_List = new List<CellStyle>();

        internal CellStyleCollection(C1FlexGrid grid)
        {
            m_Grid = grid;
            // Only Normal, Fixed and Highlight are created here, while the library's collection
            // also starts with other built-in styles such as Alternate, Focus, Editor and
            // EmptyArea, so those names give null from this stub.
            Normal = Add("Normal");
            Fixed = Add("Fixed");
            Fixed.BackColor = SystemColors.Control;
            Fixed.ForeColor = SystemColors.ControlText;
            Highlight = Add("Highlight");
            Highlight.BackColor = SystemColors.Highlight;
            Highlight.ForeColor = SystemColors.HighlightText;
        }

        public CellStyle Normal { get; }
        public CellStyle Fixed { get; }
        public CellStyle Highlight { get; }
        public int Count => m_List.Count;

        // Names are matched without regard to case; an unknown name gives null.
        public CellStyle this[string name] => m_List.Find(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));

        public bool Contains(string name) => this[name] != null;

        public CellStyle Add(string name) => Add(name, null);

        public CellStyle Add(string name, CellStyle basedOn)
        {
            var s = new CellStyle(m_Grid, name);
            if (basedOn != null) s.CopyFrom(basedOn);
            m_List.Add(s);
            return s;
        }

        public void Remove(string name)
        {
            CellStyle s = this[name];
            if (s != null && s != Normal && s != Fixed && s != Highlight) m_List.Remove(s);
        }

        internal string BuildString()
        {
            var sb = new StringBuilder();
            foreach (CellStyle s in m_List) sb.Append(s.Name + "{" + s.BuildString() + "}\t");
            return sb.ToString();
        }

        internal void Parse(string text)
        {
            foreach (string entry in text.Split('}'))
            {
                int p = entry.IndexOf('{');
                if (p < 0) continue;
                string name = entry.Substring(0, p).Trim();
                if (name.Length == 0) continue;
                (this[name] ?? Add(name)).Parse(entry.Substring(p + 1));
            }
            m_Grid.Invalidate();
        }

        public IEnumerator<CellStyle> GetEnumerator() => m_List.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => m_List.GetEnumerator();
    }
}
