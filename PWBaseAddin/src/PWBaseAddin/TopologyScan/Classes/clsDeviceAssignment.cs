/*
 * Holds the outcome of assigning a device: the chosen catalogue match, the semantic IDs from the
 * scan and the list of candidate matches. It has no logic beyond exposing these references and
 * dropping them on Dispose.
 */
using System.Collections.Generic;
using PWBaseAddin.BaseClasses;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class clsDeviceAssignment : clsPWBaseClass
    {
        #region private vars
        private clsCatalogueMatch m_CatalogueMatch = null;
        private clsSemanticIdList m_ScanSemanticIdList = null;
        private List<clsCatalogueMatch> m_CatalogueList = null;
        #endregion
        #region constructor/destructor
        public clsDeviceAssignment(clsCatalogueMatch catmatch, clsSemanticIdList scansemanticidlist, List<clsCatalogueMatch> catlist)
        {
            this.m_CatalogueMatch = catmatch;
            this.m_ScanSemanticIdList = scansemanticidlist;
            this.m_CatalogueList = catlist;
        }
        /// <summary>
        /// Only the references are cleared; the match objects and the list are not disposed here.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            this.m_CatalogueMatch = null;
            this.m_ScanSemanticIdList = null;
            this.m_CatalogueList = null;
            return base.Dispose(disposing);
        }
        public clsCatalogueMatch CatalogueMatch
        {
            get { return this.m_CatalogueMatch; }
        }
        public clsSemanticIdList ScanSemanticIdList 
        {
            get { return this.m_ScanSemanticIdList; }
        }
        public List<clsCatalogueMatch> CatalogueList
        {
            get { return this.m_CatalogueList; }
        }
        #endregion
    }
}
