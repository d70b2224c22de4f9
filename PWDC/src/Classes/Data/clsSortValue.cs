/*
 * Groups communication catalogue items under a caption; the list starts empty and is handed out
 * directly, so callers fill it through the CatalogueList property.
 */
#region


#endregion

namespace PWDC.Classes.Data {
    public class clsSortValue {
        public enum enumSortType { Vendor, Protocol }

        #region constructor

        public clsSortValue(string caption) {
            m_Caption = caption;
            m_CatalogueList = new System.Collections.Generic.List<clsCatalogueItemCommunication>();
        }

        #endregion

        #region private members

        private System.Collections.Generic.List<clsCatalogueItemCommunication> m_CatalogueList;
        private string m_Caption = "";

        #endregion

        #region public Properties

        public string Caption {
            get { return m_Caption; }
        }

        #endregion

        #region public Properties
        public System.Collections.Generic.List<clsCatalogueItemCommunication> CatalogueList {
            get { return m_CatalogueList; }
        }

        #endregion
    }
}
