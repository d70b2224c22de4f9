/*
 * Data item whose value is an XML fragment: WriteRaw emits it unescaped and InnerXml reads the
 * child markup back. The value must therefore be well-formed, or the saved file cannot be parsed.
 */
using System;
using System.Xml;

namespace PWDC.Classes.Data.DataItem
{
    public class clsDataItemXml: clsDataItemBase
    {
        private String m_Value = "";

        public clsDataItemXml(String name)
            : base(name)
        {
        }

        protected override void DoSaveData(XmlTextWriter wrt)
        {
            wrt.WriteRaw(m_Value);
        }

        protected override void DoLoadData(XmlElement element)
        {
            m_Value = element.InnerXml;
        }

        public override void InitializeData(string data)
        {
            m_Value = data;
        }

        public override string Value
        {
            get
            {
                return m_Value;
            }
        }

    }
}
