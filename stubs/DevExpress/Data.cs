// Stand-in for DevExpress.Data and DevExpress.Data.Filtering (types the grid callers name), written from this program's callers.
namespace DevExpress.Data
{
    public enum ColumnSortOrder { None, Ascending, Descending }

    public enum UnboundColumnType { Boolean = 1, Object, String }
}

namespace DevExpress.Data.Filtering
{
    // A view's filter condition; this grid builds none itself, it only keeps what it is given.
    public class CriteriaOperator { }
}
