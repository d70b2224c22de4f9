using System;
using System.Xml;


namespace PWUpdateManager.Classes.Data.DataItem
{
    /// <summary>
    /// One element of an update data file. The values are the element's attributes.
    /// </summary>
    public class clsDataItemBase
    {
        private XmlElement m_Element;


        public void LoadData(XmlElement element)
        {
            m_Element = element;
        }


        protected string GetAttribute(string name)
        {
            return m_Element.GetAttribute(name);
        }


        protected enumYesNo GetYesNo(string name)
        {
            return GetAttribute(name).Equals("Yes", StringComparison.OrdinalIgnoreCase) ? enumYesNo.Yes : enumYesNo.No;
        }
    }
}
