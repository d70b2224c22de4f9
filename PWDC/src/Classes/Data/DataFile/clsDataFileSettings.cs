/*
 * Data file type whose supported-type list is built once in the static constructor and shared by
 * all instances. Its single clsDataItemString entry is enough for the base class to read child
 * items. The file path is its hash key, and any instance counts as valid, even without a caption.
 */
using PWDC.Classes.Data.DataItem;
using System;
using System.Collections.Generic;

namespace PWDC.Classes.Data.DataFile
{
    public class clsDataFileSettings: clsDataFileBase
    {

        private static Dictionary<String, Type> m_SupportedTypeList = null; 

        #region constructor
        static clsDataFileSettings()
        {
            m_SupportedTypeList = new Dictionary<string, Type>();
            m_SupportedTypeList.Add("", typeof(clsDataItemString));
        }
        public clsDataFileSettings() : base(m_SupportedTypeList)
        {
        }
        #endregion

        #region properties
        /// <summary>
        /// Unterstütze Datentypen
        /// </summary>
        public static Dictionary<String, Type> SupportedTypeList { get { return m_SupportedTypeList; } }

        /// <summary>
        /// Berechnung eines hashkeys
        /// </summary>
        public override String Hashkey{get { return Filename; }}

        public override Boolean IsValid {get{return true;}}
        #endregion
    }
}
