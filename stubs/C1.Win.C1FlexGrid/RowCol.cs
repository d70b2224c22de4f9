// Stand-in for the ComponentOne FlexGrid (C1.Win.C1FlexGrid), written from this program's callers:
// rows, columns, their collections, tree nodes, cell ranges, hit-test results, tree settings and glyphs.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;

namespace C1.Win.C1FlexGrid
{
    internal class Cell
    {
        public object Data, UserData;
        public Image Image;
        public CellStyle Style;
        public CheckEnum Check;
    }

    public abstract class RowCol
    {
        internal C1FlexGrid Grid;
        internal int m_Index;
        private bool m_Visible = true;
        private CellStyle m_Style;

        public int Index => m_Index;
        public int SafeIndex => m_Index;
        public object UserData { get; set; }
        public bool AllowEditing { get; set; } = true;
        public Control Editor { get; set; }
        public bool Visible { get => m_Visible; set { m_Visible = value; Grid.LayoutChanged(); } }
        public CellStyle Style { get => m_Style; set { m_Style = value; Grid.Invalidate(); } }
        public abstract string Caption { get; set; }
        public abstract void Move(int indexNew);
    }

    public class Row : RowCol
    {
        internal readonly Dictionary<Column, Cell> Cells = new Dictionary<Column, Cell>();
        internal int m_Level;
        internal bool m_IsNode, m_Collapsed, m_Selected;
        internal Image m_NodeImage;
        private int m_Height = -1;
        private Node m_Node;

        internal Row(C1FlexGrid grid) { Grid = grid; }

        internal Cell GetCell(Column c, bool create)
        {
            if (!Cells.TryGetValue(c, out Cell cell) && create) Cells[c] = cell = new Cell();
            return cell;
        }

        // -1 uses Rows.DefaultSize; 0 hides the row.
        public int Height { get => m_Height; set { m_Height = value; Grid.LayoutChanged(); } }
        public bool IsNode { get => m_IsNode; set { m_IsNode = value; Grid.LayoutChanged(); } }
        public Node Node => m_Node ?? (m_Node = new Node(this));
        // A change made in code raises the grid's SelChange, as a click does.
        public bool Selected { get => m_Selected; set { if (m_Selected == value) return; m_Selected = value; Grid.Invalidate(); Grid.OnSelChange(); } }
        public object this[int col] { get => Grid.GetData(m_Index, col); set => Grid.SetData(m_Index, col, value); }
        public object this[string col] { get => Grid.GetData(m_Index, col); set => Grid.SetData(m_Index, col, value); }
        public override string Caption { get => Convert.ToString(Grid.GetData(m_Index, 0)); set => Grid.SetData(m_Index, 0, value); }
        public override void Move(int indexNew) => Grid.Rows.MoveBlock(m_Index, 1, 0, () => Math.Min(Math.Max(indexNew, 0), Grid.Rows.Count));
    }

    public class Column : RowCol
    {
        private int m_Width = -1;
        private string m_Format;

        internal Column(C1FlexGrid grid) { Grid = grid; }

        public string Name { get; set; } = "";
        // -1 uses Cols.DefaultSize.
        public int Width { get => m_Width < 0 ? Grid.Cols.DefaultSize : m_Width; set { m_Width = value; Grid.LayoutChanged(); } }
        public SortFlags Sort { get; set; }
        public Type DataType { get; set; }
        public string Format { get => m_Format; set { m_Format = value; Grid.Invalidate(); } }
        public bool ImageAndText { get; set; } = true;
        public override string Caption { get => Grid.Rows.Count > 0 ? Convert.ToString(Grid.GetData(0, m_Index)) : ""; set => Grid.SetData(0, m_Index, value); }
        public override void Move(int indexNew) => Grid.Cols.Move(this, indexNew);
    }

    public class RowCollection : IEnumerable<Row>
    {
        private readonly C1FlexGrid m_Grid;
        internal readonly List<Row> List = new List<Row>();

        internal RowCollection(C1FlexGrid grid) { m_Grid = grid; }

        public int Fixed { get; set; } = 1;
        public int DefaultSize { get; set; } = 17;

        public int Count
        {
            get => List.Count;
            set
            {
                if (value < List.Count) RemoveRange(value, List.Count - value);
                while (List.Count < value) Add();
            }
        }

        // An index outside the rows gives null.
        public Row this[int index] => (index >= 0 && index < List.Count) ? List[index] : null;

        public Row Add() => Insert(List.Count);

        public Row Insert(int index)
        {
            var r = new Row(m_Grid);
            List.Insert(index, r);
            Renumber(index);
            m_Grid.RowsInserted(index, 1);
            return r;
        }

        public Node InsertNode(int index, int level)
        {
            Row r = Insert(index);
            r.m_IsNode = true;
            r.m_Level = level;
            return r.Node;
        }

        public void Remove(int index) => RemoveRange(index, 1);
        public void Remove(Row row) => RemoveRange(row.Index, 1);

        public void RemoveRange(int index, int count)
        {
            m_Grid.FinishEditing(true);
            List.RemoveRange(index, count);
            Renumber(index);
            m_Grid.RowsRemoved(index, count);
        }

        // The rows selected by the user or by code, in row order.
        public SelectedRowCollection Selected => new SelectedRowCollection(List.FindAll(r => r.m_Selected));

        // Takes the rows out, shifts their levels, and puts them back where target (worked out without them) says.
        internal void MoveBlock(int index, int count, int levelDelta, Func<int> target)
        {
            List<Row> block = List.GetRange(index, count);
            List.RemoveRange(index, count);
            Renumber(index);
            foreach (Row r in block) r.m_Level += levelDelta;
            List.InsertRange(target(), block);
            Renumber(0);
        }

        internal void Renumber(int from)
        {
            for (int i = from; i < List.Count; i++) List[i].m_Index = i;
            m_Grid.LayoutChanged();
        }

        public IEnumerator<Row> GetEnumerator() => List.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => List.GetEnumerator();
    }

    public class SelectedRowCollection : IEnumerable<Row>
    {
        private readonly List<Row> m_List;
        internal SelectedRowCollection(List<Row> list) { m_List = list; }
        public int Count => m_List.Count;
        public Row this[int index] => m_List[index];
        public IEnumerator<Row> GetEnumerator() => m_List.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => m_List.GetEnumerator();
    }

    public class ColumnCollection : IEnumerable<Column>
    {
        private readonly C1FlexGrid m_Grid;
        internal readonly List<Column> List = new List<Column>();
        private int m_Fixed = 1;

        internal ColumnCollection(C1FlexGrid grid) { m_Grid = grid; }

        public int Fixed { get => m_Fixed; set { m_Fixed = value; m_Grid.LayoutChanged(); } }
        public int DefaultSize { get; set; } = 75;

        public int Count
        {
            get => List.Count;
            set
            {
                if (value < List.Count) List.RemoveRange(value, List.Count - value);
                while (List.Count < value) List.Add(new Column(m_Grid));
                Renumber();
            }
        }

        public Column this[int index] => List[index];

        // Looked up by name without regard to case; an unknown name gives null.
        public Column this[string name] => List.Find(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));

        public int IndexOf(string name) => this[name]?.Index ?? -1;

        internal void Move(Column c, int indexNew)
        {
            List.Remove(c);
            List.Insert(Math.Min(Math.Max(indexNew, 0), List.Count), c);
            Renumber();
        }

        private void Renumber()
        {
            for (int i = 0; i < List.Count; i++) List[i].m_Index = i;
            m_Grid.LayoutChanged();
        }

        public IEnumerator<Column> GetEnumerator() => List.GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => List.GetEnumerator();
    }

    // A node is a row with a level; its children are the node rows below it with a higher level,
    // up to the next node of its own level or above.
    public class Node
    {
        internal Node(Row row) { Row = row; }

        public Row Row { get; }
        private C1FlexGrid Grid => Row.Grid;
        public int Level { get => Row.m_Level; set { Row.m_Level = value; Grid.LayoutChanged(); } }
        public Image Image { get => Row.m_NodeImage; set { Row.m_NodeImage = value; Grid.Invalidate(); } }

        public bool Collapsed
        {
            get => Row.m_IsNode && Row.m_Collapsed;
            set
            {
                if (!Row.m_IsNode || Row.m_Collapsed == value) return;
                var e = new RowColEventArgs(Row.Index, -1);
                Grid.OnBeforeCollapse(e);
                if (e.Cancel) return;
                Row.m_Collapsed = value;
                Grid.LayoutChanged();
            }
        }

        public bool Expanded { get => !Collapsed; set => Collapsed = !value; }

        // Index after the last row of this node's subtree.
        internal int SubtreeEnd
        {
            get
            {
                int i = Row.Index + 1;
                if (!Row.m_IsNode) return i;
                List<Row> rows = Grid.Rows.List;
                while (i < rows.Count && !(rows[i].m_IsNode && rows[i].m_Level <= Level)) i++;
                return i;
            }
        }

        public int Children
        {
            get
            {
                int n = 0;
                for (int i = Row.Index + 1; i < SubtreeEnd; i++)
                    if (Grid.Rows.List[i].m_IsNode && Grid.Rows.List[i].m_Level == Level + 1) n++;
                return n;
            }
        }

        public Node Parent
        {
            get
            {
                if (!Row.m_IsNode) return null;
                for (int i = Row.Index - 1; i >= 0; i--)
                {
                    Row r = Grid.Rows.List[i];
                    if (r.m_IsNode && r.m_Level < Level) return r.Node;
                }
                return null;
            }
        }

        public void Select() => Grid.Select(Row.Index, Grid.Col < 0 ? Grid.Cols.Fixed : Grid.Col);

        public void EnsureVisible()
        {
            for (Node p = Parent; p != null; p = p.Parent) p.Expanded = true;
            Grid.ShowCell(Row.Index, -1);
        }

        public void Sort(SortFlags order, int col1, int col2) => Grid.SortRows(Row.Index + 1, SubtreeEnd, Grid.MakeComparison(order, col1, col2));

        // ChildOf: this node with its subtree becomes the last child of the target node.
        public void Move(NodeMoveEnum moveTo, Node targetNode)
        {
            // The moveTo argument is never read in this stub, so any value moves the node as
            // ChildOf, unlike the library, where moveTo decides where the node goes relative to
            // targetNode.
            if (targetNode.Row.Index >= Row.Index && targetNode.Row.Index < SubtreeEnd) return;
            Grid.Rows.MoveBlock(Row.Index, SubtreeEnd - Row.Index, targetNode.Level + 1 - Level, () => targetNode.SubtreeEnd);
        }

        // Out: becomes the next sibling of its parent; Up: changes places with its previous sibling.
        public void Move(NodeMoveEnum moveTo)
        {
            if (moveTo == NodeMoveEnum.Out)
            {
                Node parent = Parent;
                if (parent != null) Grid.Rows.MoveBlock(Row.Index, SubtreeEnd - Row.Index, parent.Level - Level, () => parent.SubtreeEnd);
            }
            else if (moveTo == NodeMoveEnum.Up)
            {
                Node prev = null;
                for (int i = Row.Index - 1; i >= 0 && prev == null; i--)
                {
                    Row r = Grid.Rows.List[i];
                    if (r.m_IsNode && r.m_Level < Level) break;
                    if (r.m_IsNode && r.m_Level == Level) prev = r.Node;
                }
                if (prev != null) Grid.Rows.MoveBlock(Row.Index, SubtreeEnd - Row.Index, 0, () => prev.Row.Index);
            }
        }
    }

    public class CellRange
    {
        private readonly C1FlexGrid m_Grid;
        internal CellRange(C1FlexGrid grid, int r1, int c1, int r2, int c2) { m_Grid = grid; this.r1 = r1; this.c1 = c1; this.r2 = r2; this.c2 = c2; }
        public int r1, c1, r2, c2;

        // Reading gives the style of the top left cell; setting gives every cell of the range the style.
        public CellStyle Style
        {
            get => m_Grid.GetCell(r1, c1, false)?.Style;
            set
            {
                for (int r = Math.Min(r1, r2); r <= Math.Max(r1, r2); r++)
                    for (int c = Math.Min(c1, c2); c <= Math.Max(c1, c2); c++) m_Grid.GetCell(r, c, true).Style = value;
                m_Grid.Invalidate();
            }
        }
    }

    public class HitTestInfo
    {
        internal HitTestInfo(int row, int col, Point p) { Row = row; Column = col; X = p.X; Y = p.Y; }
        public int Row { get; }
        public int Column { get; }
        public int X { get; }
        public int Y { get; }
    }

    public class GridTree
    {
        private readonly C1FlexGrid m_Grid;
        private int m_Column = -1;
        internal GridTree(C1FlexGrid grid) { m_Grid = grid; }
        public int Column { get => m_Column; set { m_Column = value; m_Grid.Invalidate(); } }
        public int Indent { get; set; } = 16;
        public TreeStyleFlags Style { get; set; } = TreeStyleFlags.Complete;
        public Color LineColor { get; set; } = Color.Gray;
        public Image NodeImageCollapsed { get; set; }
        public Image NodeImageExpanded { get; set; }
    }

    // Small arrow images for sort headers.
    public class GridGlyphs
    {
        private readonly Dictionary<GlyphEnum, Image> m_Images = new Dictionary<GlyphEnum, Image>();

        public Image this[GlyphEnum glyph]
        {
            get
            {
                if (!m_Images.TryGetValue(glyph, out Image img))
                {
                    var bmp = new Bitmap(9, 5);
                    using (Graphics g = Graphics.FromImage(bmp))
                        g.FillPolygon(SystemBrushes.ControlDark, glyph == GlyphEnum.Ascending
                            ? new[] { new Point(4, 0), new Point(8, 4), new Point(0, 4) }
                            : new[] { new Point(0, 0), new Point(8, 0), new Point(4, 4) });
                    m_Images[glyph] = img = bmp;
                }
                return img;
            }
            set => m_Images[glyph] = value;
        }
    }
}
