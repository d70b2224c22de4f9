/*
 * Data item whose value is plain text. WriteString escapes characters such as < and & on save, and
 * InnerText unescapes them on load, so the text round-trips unchanged; InitializeData sets the
 * value directly.
 */
using System;
using System.Xml;

namespace PWDC.Classes.Data.DataItem
{
    public class clsDataItemString: clsDataItemBase
    {
        private String m_Value = "";

        public clsDataItemString(String name)
            : base(name)
        {
        }

        protected override void DoSaveData(XmlTextWriter wrt)
        {
            wrt.WriteString(Value);
        }

        protected override void DoLoadData(XmlElement element)
        {
            m_Value = element.InnerText;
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
