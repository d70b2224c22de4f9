// Stand-in for the ComponentOne FlexGrid (C1.Win.C1FlexGrid), written from this program's callers:
// the enumerations they use.
using System;

namespace C1.Win.C1FlexGrid
{
    public enum AllowDraggingEnum { None, Columns, Rows, Both }
    public enum AllowSortingEnum { None, SingleColumn }
    public enum DropModeEnum { None, Manual }
    public enum FocusRectEnum { None, Light, Heavy }
    public enum HighLightEnum { Never, Always, WithFocus }
    /// <summary>
    /// Only some of the library's selection modes are present; the library also has CellRange,
    /// RowRange, Column and ColumnRange, among others.
    /// </summary>
    public enum SelectionModeEnum { Default, Cell, Row, ListBox }
    public enum BorderDirEnum { Horizontal, Vertical, Both }
    public enum BorderStyleEnum { None, Flat }
    public enum CheckEnum { None, Checked, Unchecked }
    public enum GlyphEnum { Ascending, Descending }
    public enum NodeMoveEnum { Out, Up, ChildOf }

    [Flags]
    public enum SortFlags { None = 0, Ascending = 1, Descending = 2 }

    [Flags]
    public enum TreeStyleFlags
    {
        None = 0, Lines = 1, Symbols = 2, ButtonBar = 4, Leaf = 8,
        Simple = Lines | Symbols, Complete = Simple | ButtonBar,
        SimpleLeaf = Simple | Leaf, CompleteLeaf = Complete | Leaf
    }

    public enum ImageAlignEnum
    {
        LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom,
        RightTop, RightCenter, RightBottom
    }

    public enum TextAlignEnum
    {
        LeftTop, LeftCenter, LeftBottom, CenterTop, CenterCenter, CenterBottom,
        RightTop, RightCenter, RightBottom, GeneralTop, GeneralCenter, GeneralBottom
    }
}
