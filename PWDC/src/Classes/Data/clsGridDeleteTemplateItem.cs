/*
 * Pairs a template with a Delete flag that starts false; both properties are plain read/write
 * values that raise no change notification.
 */
using PWDC.Classes.Data.DataFile;
using System;

namespace PWDC.Classes.Data
{
    internal class clsGridDeleteTemplateItem
    {
        #region private variables
        private Boolean m_Delete;

        private clsDataFileTemplate           m_Template;
        #endregion private variables


        #region constructor
        public clsGridDeleteTemplateItem(clsDataFileTemplate template)
        {
            m_Template = template;
        }
        #endregion constructor

        #region properties
        public Boolean Delete { get { return m_Delete; } set { m_Delete = value; } }

        public clsDataFileTemplate Template { get { return m_Template; } set { m_Template = value; } }

        #endregion properties

    }
}
