// Stand-in for DevExpress.XtraGrid.Columns (grid columns and their sort settings), written from this program's
// callers: each GridColumn drives one DataGridView column of its view.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid.Columns
{
    public enum FixedStyle { None, Left }

    public class OptionsColumn
    {
        public bool AllowEdit { get; set; } = true;
        public bool AllowFocus { get; set; } = true;
        public bool AllowMove { get; set; } = true;
        public bool AllowShowHide { get; set; } = true;
        public bool AllowSize { get; set; } = true;
        /// <summary>
        /// Apply makes a column sortable only when this is True; any other value leaves it
        /// NotSortable, whereas in DevExpress the Default value lets the view's options decide.
        /// </summary>
        public DefaultBoolean AllowSort { get; set; }
        public bool FixedWidth { get; set; }
        public bool ReadOnly { get; set; }
        public bool ShowCaption { get; set; } = true;
        public bool ShowInCustomizationForm { get; set; } = true;
    }

    public class GridColumn : Component
    {
        string m_Caption = "";
        bool m_Visible;
        int m_VisibleIndex = -1, m_Width = 75;
        internal GridView View;
        internal DataGridViewColumn Column;

        public string Name { get; set; }
        public string FieldName { get; set; }
        /// <summary>
        /// Fixed is only stored; Apply never freezes the column, unlike a left-fixed DevExpress
        /// column.
        /// </summary>
        public FixedStyle Fixed { get; set; }
        public RepositoryItem ColumnEdit { get; set; }
        public ColumnSortMode SortMode { get; set; }
        public UnboundColumnType UnboundType { get; set; }
        public OptionsColumn OptionsColumn { get; } = new OptionsColumn();
        public AppearanceObject AppearanceCell { get; } = new AppearanceObject();
        public int AbsoluteIndex { get { return View == null ? -1 : View.Columns.IndexOf(this); } }

        public string Caption
        {
            get { return m_Caption; }
            set { m_Caption = value; Apply(); }
        }

        public int Width
        {
            get { return m_Width; }
            set { m_Width = value; Apply(); }
        }

        /// <summary>
        /// Visible and VisibleIndex are set apart in this stub; in DevExpress, showing a column
        /// gives it a VisibleIndex and a VisibleIndex of -1 hides it.
        /// </summary>
        public bool Visible
        {
            get { return m_Visible; }
            set { m_Visible = value; Apply(); View?.ApplyOrder(); }
        }

        public int VisibleIndex
        {
            get { return m_VisibleIndex; }
            set { m_VisibleIndex = value; View?.ApplyOrder(); }
        }

        internal bool IsCheck { get { return ColumnEdit is RepositoryItemCheckEdit || UnboundType == UnboundColumnType.Boolean; } }

        // Copies the settings onto the DataGridView column, once the view has made it.
        internal void Apply()
        {
            var c = Column;
            if (c == null) return;
            c.Name = Name;
            c.HeaderText = OptionsColumn.ShowCaption ? m_Caption : "";
            if (c.Width != m_Width) c.Width = m_Width;
            c.Visible = m_Visible;
            c.ReadOnly = !OptionsColumn.AllowEdit || OptionsColumn.ReadOnly;
            c.Resizable = OptionsColumn.AllowSize && !OptionsColumn.FixedWidth ? DataGridViewTriState.True : DataGridViewTriState.False;
            c.SortMode = OptionsColumn.AllowSort == DefaultBoolean.True ? DataGridViewColumnSortMode.Programmatic : DataGridViewColumnSortMode.NotSortable;
            c.ValueType = IsCheck ? typeof(bool) : UnboundType == UnboundColumnType.String ? typeof(string) : typeof(object);
        }

        internal void SetWidthFromGrid(int width) { m_Width = width; }
    }

    public class GridColumnCollection : Collection<GridColumn>
    {
        readonly GridView m_View;

        internal GridColumnCollection(GridView view) { m_View = view; }

        public void AddRange(GridColumn[] columns) { foreach (var column in columns) Add(column); }

        protected override void InsertItem(int index, GridColumn item)
        {
            item.View = m_View;
            base.InsertItem(index, item);
        }
    }

    public class GridColumnSortInfo
    {
        public GridColumnSortInfo(GridColumn column, ColumnSortOrder sortOrder)
        {
            Column = column;
            SortOrder = sortOrder;
        }

        internal GridColumn Column { get; }
        internal ColumnSortOrder SortOrder { get; }
    }

    public class GridColumnSortInfoCollection : Collection<GridColumnSortInfo>
    {
        public void AddRange(GridColumnSortInfo[] infos) { foreach (var info in infos) Add(info); }
    }
}
