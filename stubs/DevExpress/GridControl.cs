// Stand-in for DevExpress.XtraGrid.GridControl, written from this program's callers: a panel that holds a
// DataGridView (the cells its MainView shows) and a find box above it.
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Windows.Forms;
using DevExpress.LookAndFeel;
using DevExpress.XtraEditors.Repository;
using DevExpress.XtraGrid.Views.Base;
using DevExpress.XtraGrid.Views.Grid;

namespace DevExpress.XtraGrid
{
    public enum ColumnSortMode { Default, Custom }

    public class RepositoryItemCollection : Collection<RepositoryItem>
    {
        public void AddRange(RepositoryItem[] items) { foreach (var item in items) Add(item); }
    }

    public class ViewRepositoryCollection : Collection<BaseView>
    {
        public void AddRange(BaseView[] views) { foreach (var view in views) Add(view); }
    }

    public class GridControl : Panel, ISupportInitialize
    {
        internal readonly DataGridView Grid = new DataGridView();
        internal readonly TextBox FindBox = new TextBox();
        object m_DataSource;
        BaseView m_MainView;

        public GridControl()
        {
            Grid.Dock = DockStyle.Fill;
            FindBox.Dock = DockStyle.Top;
            FindBox.Visible = false;
            Controls.Add(Grid);
            Controls.Add(FindBox);
        }

        public UserLookAndFeel LookAndFeel { get; } = new UserLookAndFeel();
        public RepositoryItemCollection RepositoryItems { get; } = new RepositoryItemCollection();
        public ViewRepositoryCollection ViewCollection { get; } = new ViewRepositoryCollection();

        public BaseView MainView
        {
            get { return m_MainView; }
            set
            {
                m_MainView = value;
                var view = value as GridView;
                if (view != null && view.GridControl != this) view.GridControl = this;
            }
        }

        public object DataSource
        {
            get { return m_DataSource; }
            set { m_DataSource = value; RefreshDataSource(); }
        }

        public void RefreshDataSource()
        {
            (m_MainView as GridView)?.DataChanged();
        }

        /// <summary>
        /// Both do nothing here, whereas DevExpress holds back the grid's setup between BeginInit
        /// and EndInit, so settings made in between are not deferred in this stub.
        /// </summary>
        public void BeginInit() { }
        public void EndInit() { }
    }
}
