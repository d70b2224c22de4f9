#region using...
using System.Xml;

using PWDC.Classes.General;

using PWID.Interfaces;
#endregion


namespace PWDC.Classes.Data.DataFile
{
    /// <summary>
    /// Some additional information for catalogues 
    /// </summary>
    public class clsDataFileCatalogueItem : clsDataFileBase
    {

        #region private variables...
        //------------------------


        bool m_Bridge;
        bool m_DisabledInDc = false;
        bool m_Generic = false;
        enumDialogOkButton m_NeedsDialogOkButton;
        bool m_ReadyToUse;
        string m_DtmName = "";
        string m_ObjectId = "";
        bool m_Upload;

        //------------------------
        #endregion

        #region constructor
        //-------------------------


        /// <summary>
        /// Constructor.
        /// </summary>
        public clsDataFileCatalogueItem()
            : base(null)
        {

        }


        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="catnod"></param>
        public clsDataFileCatalogueItem(IQuaneVelCatalogueNode catnod)
            : base(null)
        {
            m_ObjectId = catnod.DTMId;
            m_DtmName = catnod.Name;
        }


        //-------------------------
        #endregion

        #region public methods (static)...
        //-------------------------


        /// <summary>
        /// Returns the item matching the device
        /// </summary>
        /// <param name="dict"></param>
        /// <param name="catnod"></param>
        /// <returns></returns>
        public static clsDataFileCatalogueItem GetCatalogueItem(clsDCInfoList<clsDataFileCatalogueItem> dict, IQuaneVelCatalogueNode catnod)
        {
            // The first lookup uses the same "ObjectId_DtmName" form as Hashkey, so an entry for a
            // specific DTM name wins over one keyed by id alone.
            clsDataFileCatalogueItem fileinf = dict.GetItemByHashkey(catnod.DTMId + "_" + catnod.Name) as clsDataFileCatalogueItem;
            if (fileinf == null)
            {
                // Fallback to an entry keyed only by the DTM id, which is what Hashkey yields when
                // the stored item had no DtmName.
                fileinf = dict.GetItemByHashkey(catnod.DTMId) as clsDataFileCatalogueItem;
            }

            if (fileinf == null)
            {
                // No catalogue data found: a fresh item built from the node is returned, so
                // callers never get null, but the item is not added to dict.
                fileinf = new clsDataFileCatalogueItem(catnod);
            }

            return fileinf;
        }

        //-------------------------
        #endregion

        #region protected methods (overrides)...
        //---------------------------------------


        /// <summary>
        /// Fills in the member variables
        /// </summary>
        /// <param name="root">XmlElement containing the parameter values to read</param>
        protected override void FillScanDescription(XmlElement root)
        {
            // Base fields are read first; the attributes below only overwrite members when
            // present, so missing attributes keep their defaults.
            base.FillScanDescription(root);

            if (root.HasAttribute("ObjectId"))
            {
                m_ObjectId = root.GetAttribute("ObjectId");
            }

            if (root.HasAttribute("DtmName"))
            {
                m_DtmName = root.GetAttribute("DtmName");
            }

            if (root.HasAttribute("ReadyToUse"))
            {
                // Opposite default from the other flags: any value except "NO" (case-insensitive),
                // including an empty string, counts as ready.
                m_ReadyToUse = root.GetAttribute("ReadyToUse").ToUpper() != "NO";
            }

            if (root.HasAttribute("NeedsDialogOkButton"))
            {
                if (root.GetAttribute("NeedsDialogOkButton").ToUpper() == "YES")
                {
                    m_NeedsDialogOkButton = enumDialogOkButton.Needed;
                }
                else
                {
                    m_NeedsDialogOkButton = enumDialogOkButton.NotNeeded;
                }
            }
            else
            {
                // Three-way result: a missing attribute is kept apart from an explicit "no" so
                // callers can tell "not specified" from "not needed".
                m_NeedsDialogOkButton = enumDialogOkButton.Unkown;
            }

            if (root.HasAttribute("Bridge"))
            {
                // Only "YES" in any case sets the flag; any other text clears it.
                m_Bridge = root.GetAttribute("Bridge").ToUpper() == "YES";
            }

            if (root.HasAttribute("Upload"))
            {
                m_Upload = root.GetAttribute("Upload").ToUpper() == "YES";
            }

            if (root.HasAttribute("Generic"))
            {
                m_Generic = root.GetAttribute("Generic").ToUpper() == "YES";
            }

            if (root.HasAttribute("DisabledInDc"))
            {
                m_DisabledInDc = root.GetAttribute("DisabledInDc").ToUpper() == "YES";
            }
        }


        //---------------------------------------
        #endregion

        #region public properties...
        //---------------------------------------


        /// <summary>
        /// Flag describing if a device is a bridge
        /// </summary>
        public bool Bridge
        {
            get { return m_Bridge; }
        }


        /// <summary>
        /// Shows if this dtm is disabled in the dtm catalogue
        /// </summary>
        public bool DisabledInDc
        {
            get { return m_DisabledInDc; }
        }


        /// <summary>
        /// Dtm name
        /// </summary>
        public string DtmName
        {
            get { return m_DtmName; }
        }


        /// <summary>
        /// Generic dtm
        /// </summary>
        public bool Generic
        {
            get { return m_Generic; }
        }


        /// <summary>
        /// Hash key of this item
        /// </summary>
        public override string Hashkey
        {
            get
            {
                // Example: ObjectId "A1" with DtmName "Dtm" gives "A1_Dtm"; with an empty name
                // just "A1". This matches the two lookups in GetCatalogueItem.
                string val = m_ObjectId;
                if (!string.IsNullOrEmpty(m_DtmName))
                {
                    val += "_" + m_DtmName;
                }
                return val;
            }
        }


        /// <summary>
        /// Checks if the items object is valid
        /// </summary>
        public override bool IsValid
        {
            get
            {
                bool isval = true;

                if (isval)
                {
                    // Only the object id is checked; an item without a DTM name is still valid.
                    isval = (m_ObjectId != "");
                }

                return isval;
            }
        }


        /// <summary>
        /// Detemines if the dtm needs a DialogOk button (some dtms cannot programaticaly determine if they have finished)
        /// </summary>
        public enumDialogOkButton NeedsDialogOkButton
        {
            get { return m_NeedsDialogOkButton; }
        }


        /// <summary>
        /// Object id needed to find the assigned data
        /// </summary>
        public string ObjectId
        {
            get { return m_ObjectId; }
        }


        /// <summary>
        /// Indicates if this dtm works without problem
        /// </summary>
        public bool ReadyToUse
        {
            get { return m_ReadyToUse; }
        }


        /// <summary>
        /// Indicates if this dtm is capable of uploading the node
        /// </summary>
        public bool Upload
        {
            get { return m_Upload; }
        }


        //---------------------------------------
        #endregion
    }
}
