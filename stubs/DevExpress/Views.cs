// Stand-in for DevExpress.XtraGrid.Views (BaseView, GridView, their event arguments and GridHitInfo), written from
// this program's callers: a GridView shows the rows of its GridControl's DataSource list in the control's
// DataGridView (virtual mode); every cell value comes from CustomUnboundColumnData. Rows sort by header click or
// SortInfo and are filtered by the find box; the layout (widths, order, sorting) goes to and from the registry.
using System;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;
using DevExpress.Data;
using DevExpress.Data.Filtering;
using DevExpress.Utils;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Columns;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid.ViewInfo;
using Microsoft.Win32;

namespace DevExpress.XtraGrid.Views.Base
{
    public class BaseView : Component { }

    /// <summary>
    /// Carries no data in this stub; DevExpress's event arguments also give the previous and the
    /// new focused row handle.
    /// </summary>
    public class FocusedRowChangedEventArgs : EventArgs { }

    public class CustomColumnDataEventArgs : EventArgs
    {
        internal CustomColumnDataEventArgs(GridColumn column, object row, object value, bool isGetData)
        {
            Column = column;
            Row = row;
            Value = value;
            IsGetData = isGetData;
        }

        public GridColumn Column { get; }
        public object Row { get; }
        public object Value { get; set; }
        public bool IsGetData { get; }
        public bool IsSetData { get { return !IsGetData; } }
    }

    public class RowCellCustomDrawEventArgs : EventArgs
    {
        internal RowCellCustomDrawEventArgs(GridColumn column, int rowHandle, Rectangle bounds, Graphics graphics, AppearanceObject appearance, GraphicsCache cache)
        {
            Column = column;
            RowHandle = rowHandle;
            Bounds = bounds;
            Graphics = graphics;
            Appearance = appearance;
            Cache = cache;
        }

        public GridColumn Column { get; }
        public int RowHandle { get; }
        public Rectangle Bounds { get; }
        public Graphics Graphics { get; }
        public AppearanceObject Appearance { get; }
        public GraphicsCache Cache { get; }
        public bool Handled { get; set; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid.ViewInfo
{
    public class GridHitInfo
    {
        internal GridHitInfo(bool inDataRow, int rowHandle)
        {
            InDataRow = inDataRow;
            RowHandle = rowHandle;
        }

        public bool InDataRow { get; }
        public int RowHandle { get; }
    }
}

namespace DevExpress.XtraGrid.Views.Grid
{
    public class GridViewAppearances
    {
        public AppearanceObject Empty { get; } = new AppearanceObject();
        public AppearanceObject EvenRow { get; } = new AppearanceObject();
        public AppearanceObject OddRow { get; } = new AppearanceObject();
    }

    /// <summary>
    /// AllowGroup here, and ShowGroupPanel and EnableMasterViewMode below, are only stored: this
    /// stub has no grouping, group panel or detail views, which DevExpress offers.
    /// </summary>
    public class GridOptionsCustomization { public bool AllowGroup { get; set; } = true; }
    public class GridOptionsDetail { public bool EnableMasterViewMode { get; set; } = true; }
    public class GridOptionsFind { public bool AlwaysVisible { get; set; } }
    public class GridOptionsNavigation { public bool UseTabKey { get; set; } = true; }

    public class GridOptionsView
    {
        public bool ColumnAutoWidth { get; set; } = true;
        public bool ShowGroupPanel { get; set; } = true;
        public bool ShowIndicator { get; set; } = true;
    }

    public class GridView : BaseView, ISupportInitialize
    {
        const int InvalidRowHandle = int.MinValue;
        GridControl m_Grid;
        bool m_Initializing, m_Built, m_Refreshing;
        int m_LastFocused = InvalidRowHandle;
        object m_FocusedRow;
        List<int> m_Order = new List<int>();

        public GridView() { Columns = new GridColumnCollection(this); }

        public string Name { get; set; }
        public int RowHeight { get; set; } = -1;
        public GridColumnCollection Columns { get; }
        public GridColumnSortInfoCollection SortInfo { get; } = new GridColumnSortInfoCollection();
        public GridViewAppearances Appearance { get; } = new GridViewAppearances();
        public GridOptionsCustomization OptionsCustomization { get; } = new GridOptionsCustomization();
        public GridOptionsDetail OptionsDetail { get; } = new GridOptionsDetail();
        public GridOptionsFind OptionsFind { get; } = new GridOptionsFind();
        public GridOptionsNavigation OptionsNavigation { get; } = new GridOptionsNavigation();
        public GridOptionsView OptionsView { get; } = new GridOptionsView();
        /// <summary>
        /// Stored but never read in this stub, so rows are not filtered by it, whereas DevExpress
        /// filters the view's rows by its active filter.
        /// </summary>
        public CriteriaOperator ActiveFilterCriteria { get; set; }

        public event EventHandler<RowCellCustomDrawEventArgs> CustomDrawCell;
        public event EventHandler<CustomColumnDataEventArgs> CustomUnboundColumnData;
        public event EventHandler<FocusedRowChangedEventArgs> FocusedRowChanged;
        public event EventHandler DoubleClick;
        public event MouseEventHandler MouseDown, MouseMove, MouseUp;

        public GridControl GridControl
        {
            get { return m_Grid; }
            set
            {
                m_Grid = value;
                if (value != null && value.MainView != this) value.MainView = this;
                if (value != null && !m_Initializing) Build();
            }
        }

        public void BeginInit() { m_Initializing = true; }

        public void EndInit()
        {
            m_Initializing = false;
            if (m_Grid != null) Build();
        }

        IList List { get { return m_Grid?.DataSource as IList; } }

        public object GetRow(int rowHandle)
        {
            var list = List;
            return list != null && rowHandle >= 0 && rowHandle < m_Order.Count ? list[m_Order[rowHandle]] : null;
        }

        public int GetRowHandle(int dataSourceIndex)
        {
            int i = m_Order.IndexOf(dataSourceIndex);
            return i < 0 ? InvalidRowHandle : i;
        }

        public int FocusedRowHandle
        {
            get { var cell = m_Grid?.Grid.CurrentCell; return cell == null ? InvalidRowHandle : cell.RowIndex; }
            set
            {
                var dgv = m_Grid.Grid;
                var col = dgv.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).FirstOrDefault();
                if (col != null && value >= 0 && value < dgv.RowCount) dgv.CurrentCell = dgv[col.Index, value];
            }
        }

        public GridHitInfo CalcHitInfo(Point pt)
        {
            var hit = m_Grid.Grid.HitTest(pt.X, pt.Y);
            bool inRow = hit.Type == DataGridViewHitTestType.Cell && hit.RowIndex >= 0;
            return new GridHitInfo(inRow, inRow ? hit.RowIndex : InvalidRowHandle);
        }

        // Hands the open editor's value to the data (CustomUnboundColumnData with IsSetData).
        public void PostEditor()
        {
            m_Grid?.Grid.CommitEdit(DataGridViewDataErrorContexts.Commit);
        }

        /// <summary>
        /// Writes only each column's width and VisibleIndex and the first sort column; DevExpress's
        /// saved layout also holds the view's other settings.
        /// </summary>
        public void SaveLayoutToRegistry(string path)
        {
            using (var key = OpenKey(path, true))
            {
                foreach (var c in Columns)
                {
                    key.SetValue(c.Name + ".Width", c.Width);
                    key.SetValue(c.Name + ".VisibleIndex", c.VisibleIndex);
                }
                var sort = SortInfo.FirstOrDefault();
                key.SetValue("SortColumn", sort == null ? "" : sort.Column.Name);
                key.SetValue("SortOrder", sort == null ? 0 : (int)sort.SortOrder);
            }
        }

        public void RestoreLayoutFromRegistry(string path)
        {
            using (var key = OpenKey(path, false))
            {
                if (key == null) return;
                foreach (var c in Columns)
                {
                    c.Width = Convert.ToInt32(key.GetValue(c.Name + ".Width", c.Width));
                    c.VisibleIndex = Convert.ToInt32(key.GetValue(c.Name + ".VisibleIndex", c.VisibleIndex));
                }
                var sortCol = Columns.FirstOrDefault(c => c.Name == (key.GetValue("SortColumn") as string));
                SortInfo.Clear();
                if (sortCol != null) SortInfo.Add(new GridColumnSortInfo(sortCol, (ColumnSortOrder)Convert.ToInt32(key.GetValue("SortOrder", 1))));
            }
            DataChanged();
        }

        // A path under HKEY_LOCAL_MACHINE may name its hive; any other is taken under HKEY_CURRENT_USER.
        static RegistryKey OpenKey(string path, bool write)
        {
            RegistryKey root = Registry.CurrentUser;
            foreach (var hive in new[] { Registry.CurrentUser, Registry.LocalMachine })
                if (path.StartsWith(hive.Name + "\\", StringComparison.OrdinalIgnoreCase)) { root = hive; path = path.Substring(hive.Name.Length + 1); }
            return write ? root.CreateSubKey(path) : root.OpenSubKey(path);
        }

        object GetValue(GridColumn column, object row)
        {
            var e = new CustomColumnDataEventArgs(column, row, null, true);
            CustomUnboundColumnData?.Invoke(this, e);
            return e.Value;
        }

        // Makes the DataGridView columns and settings from the designer's columns and options.
        void Build()
        {
            if (m_Built) return;
            m_Built = true;
            var dgv = m_Grid.Grid;
            dgv.VirtualMode = true;
            dgv.AllowUserToAddRows = dgv.AllowUserToDeleteRows = dgv.AllowUserToResizeRows = dgv.AllowUserToOrderColumns = false;
            dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
            dgv.MultiSelect = false;
            dgv.RowHeadersVisible = OptionsView.ShowIndicator;
            dgv.AutoSizeColumnsMode = OptionsView.ColumnAutoWidth ? DataGridViewAutoSizeColumnsMode.Fill : DataGridViewAutoSizeColumnsMode.None;
            dgv.StandardTab = !OptionsNavigation.UseTabKey;
            if (RowHeight > 0) dgv.RowTemplate.Height = RowHeight;
            if (Appearance.Empty.Options.UseBackColor) dgv.BackgroundColor = Appearance.Empty.BackColor;
            if (Appearance.EvenRow.Options.UseBackColor) dgv.RowsDefaultCellStyle.BackColor = Appearance.EvenRow.BackColor;
            if (Appearance.OddRow.Options.UseBackColor) dgv.AlternatingRowsDefaultCellStyle.BackColor = Appearance.OddRow.BackColor;
            // The find box appears only through AlwaysVisible, and its text filters rows only
            // while it is visible; DevExpress can also open its find panel with Ctrl+F.
            m_Grid.FindBox.Visible = OptionsFind.AlwaysVisible;
            foreach (var c in Columns)
            {
                c.Column = c.IsCheck ? (DataGridViewColumn)new DataGridViewCheckBoxColumn() : new DataGridViewTextBoxColumn();
                c.Column.Tag = c;
                dgv.Columns.Add(c.Column);
                c.Apply();
            }
            ApplyOrder();
            // Every cell, bound or not, takes its value from CustomUnboundColumnData; DevExpress
            // reads bound columns from the data source by their field name and raises that event
            // only for unbound ones.
            dgv.CellValueNeeded += (s, e) => e.Value = GetValue(Columns[e.ColumnIndex], GetRow(e.RowIndex));
            dgv.CellValuePushed += (s, e) => CustomUnboundColumnData?.Invoke(this, new CustomColumnDataEventArgs(Columns[e.ColumnIndex], GetRow(e.RowIndex), e.Value, false));
            dgv.CellFormatting += (s, e) => { var f = Columns[e.ColumnIndex].AppearanceCell.Font; if (f != null) e.CellStyle.Font = f; };
            dgv.CellPainting += Grid_CellPainting;
            dgv.CurrentCellDirtyStateChanged += (s, e) =>
            {
                var edit = dgv.CurrentCell == null ? null : Columns[dgv.CurrentCell.ColumnIndex].ColumnEdit as RepositoryItemCheckEdit;
                if (dgv.IsCurrentCellDirty && edit != null) edit.OnEditValueChanged();
            };
            dgv.CurrentCellChanged += (s, e) => { if (!m_Refreshing) OnFocusChanged(); };
            dgv.ColumnHeaderMouseClick += (s, e) =>
            {
                var c = Columns[e.ColumnIndex];
                // Only AllowSort True lets a click sort here; in DevExpress, Default also allows
                // it when the view allows sorting.
                if (e.Button != MouseButtons.Left || c.OptionsColumn.AllowSort != DefaultBoolean.True) return;
                var old = SortInfo.FirstOrDefault();
                var order = old != null && old.Column == c && old.SortOrder == ColumnSortOrder.Ascending ? ColumnSortOrder.Descending : ColumnSortOrder.Ascending;
                SortInfo.Clear();
                SortInfo.Add(new GridColumnSortInfo(c, order));
                DataChanged();
            };
            dgv.ColumnWidthChanged += (s, e) => (e.Column.Tag as GridColumn)?.SetWidthFromGrid(e.Column.Width);
            dgv.MouseDown += (s, e) => MouseDown?.Invoke(this, e);
            dgv.MouseMove += (s, e) => MouseMove?.Invoke(this, e);
            dgv.MouseUp += (s, e) => MouseUp?.Invoke(this, e);
            dgv.DoubleClick += (s, e) => DoubleClick?.Invoke(this, e);
            m_Grid.FindBox.TextChanged += (s, e) => DataChanged();
            DataChanged();
        }

        void OnFocusChanged()
        {
            m_FocusedRow = GetRow(FocusedRowHandle);
            if (FocusedRowHandle == m_LastFocused) return;
            m_LastFocused = FocusedRowHandle;
            FocusedRowChanged?.Invoke(this, new FocusedRowChangedEventArgs());
        }

        // Fixed-left columns first, then by VisibleIndex (hidden ones last).
        internal void ApplyOrder()
        {
            if (!m_Built) return;
            var ordered = Columns.OrderBy(c => c.Fixed == FixedStyle.Left ? 0 : 1).ThenBy(c => c.VisibleIndex < 0 ? int.MaxValue : c.VisibleIndex).ThenBy(c => c.AbsoluteIndex).ToList();
            for (int i = 0; i < ordered.Count; i++) ordered[i].Column.DisplayIndex = i;
            foreach (var c in ordered) c.Column.Frozen = c.Fixed == FixedStyle.Left;
        }

        // Rebuilds the row order from the list (find text, sorting) and keeps the focused row on its item.
        internal void DataChanged()
        {
            if (!m_Built) return;
            var list = List;
            var dgv = m_Grid.Grid;
            object focused = m_FocusedRow;
            IEnumerable<int> rows = Enumerable.Range(0, list == null ? 0 : list.Count);
            string find = m_Grid.FindBox.Visible ? m_Grid.FindBox.Text.Trim() : "";
            if (find != "")
                rows = rows.Where(i => Columns.Any(c => c.Visible && Convert.ToString(GetValue(c, list[i]))?.IndexOf(find, StringComparison.OrdinalIgnoreCase) >= 0)).ToList();
            foreach (var c in Columns) if (c.Column != null && c.Column.SortMode != DataGridViewColumnSortMode.NotSortable) c.Column.HeaderCell.SortGlyphDirection = SortOrder.None;
            // Only the first SortInfo entry with an order sorts the rows; DevExpress sorts by
            // every entry in turn.
            var sort = SortInfo.FirstOrDefault(si => si.SortOrder != ColumnSortOrder.None);
            if (sort != null)
            {
                var keys = rows.ToDictionary(i => i, i => GetValue(sort.Column, list[i]));
                var cmp = new ObjectComparer();
                rows = sort.SortOrder == ColumnSortOrder.Ascending ? rows.OrderBy(i => keys[i], cmp) : rows.OrderByDescending(i => keys[i], cmp);
                if (sort.Column.Column.SortMode != DataGridViewColumnSortMode.NotSortable)
                    sort.Column.Column.HeaderCell.SortGlyphDirection = sort.SortOrder == ColumnSortOrder.Ascending ? SortOrder.Ascending : SortOrder.Descending;
            }
            m_Order = rows.ToList();
            m_Refreshing = true;
            if (dgv.Columns.Count > 0) dgv.RowCount = m_Order.Count;
            int handle = focused == null || list == null ? -1 : m_Order.IndexOf(list.IndexOf(focused));
            if (handle >= 0) FocusedRowHandle = handle;
            m_Refreshing = false;
            dgv.Invalidate();
            OnFocusChanged();
        }

        class ObjectComparer : IComparer<object>
        {
            public int Compare(object x, object y)
            {
                var a = x as string; var b = y as string;
                return a != null && b != null ? string.Compare(a, b, StringComparison.CurrentCultureIgnoreCase) : Comparer.Default.Compare(x, y);
            }
        }

        void Grid_CellPainting(object sender, DataGridViewCellPaintingEventArgs e)
        {
            if (e.RowIndex < 0 || e.ColumnIndex < 0 || CustomDrawCell == null) return;
            var column = Columns[e.ColumnIndex];
            bool selected = (e.State & DataGridViewElementStates.Selected) != 0;
            // Changes a handler makes to this appearance reach only its own drawing: if it leaves
            // Handled false, the DataGridView paints the cell with its own style, whereas
            // DevExpress paints the cell with the changed appearance.
            var appearance = new AppearanceObject
            {
                Font = column.AppearanceCell.Font ?? e.CellStyle.Font,
                ForeColor = selected ? e.CellStyle.SelectionForeColor : e.CellStyle.ForeColor,
                BackColor = selected ? e.CellStyle.SelectionBackColor : e.CellStyle.BackColor
            };
            using (var cache = new GraphicsCache())
            {
                e.Graphics.FillRectangle(cache.GetSolidBrush(appearance.BackColor), e.CellBounds);
                e.Paint(e.ClipBounds, DataGridViewPaintParts.Border);
                var args = new RowCellCustomDrawEventArgs(column, e.RowIndex, e.CellBounds, e.Graphics, appearance, cache);
                CustomDrawCell(this, args);
                e.Handled = args.Handled;
            }
        }
    }
}
