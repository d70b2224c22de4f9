/*
 * Data item holding a DTM id and name, written and read as two attributes on the item's element.
 * It can be built from a catalogue node; a null node leaves both values empty, and DoLoadData
 * restores them from a saved element.
 */
using PWDC.Classes.Data.DataFile;
using PWUtil5;
using System;
using System.Xml;

namespace PWDC.Classes.Data.DataItem
{
    internal class clsDataItemCatalogueNode: clsDataItemBase
    {
        private const string CDTMID = "DtmId";
        private const string CDTMNAME = "DtmName";

        private string m_DtmId = "";
        private string m_DtmName = "";

        public clsDataItemCatalogueNode(string name)
            : base(name)
        {
        }

        public clsDataItemCatalogueNode(string name, PWID.Interfaces.IQuaneVelCatalogueNode node)
            : base(name)
        {
            if (node == null)
            {
                m_DtmId = "";
                m_DtmName = "";
            }
            else
            {
                // Copies Id and Name once, so later changes to the node are not reflected.
                m_DtmId = node.Id;
                m_DtmName = node.Name;
            }
        }

        protected override void DoSaveData(XmlTextWriter wrt)
        {
            wrt.WriteAttributeString(CDTMID, m_DtmId);
            wrt.WriteAttributeString(CDTMNAME, m_DtmName);
        }

        protected override void DoLoadData(XmlElement element)
        {
            m_DtmId = clsXml.GetAttributeValue(element, CDTMID, "");
            m_DtmName = clsXml.GetAttributeValue(element, CDTMNAME, "");
        }

        public String DtmId { get { return m_DtmId; } }
        public String DtmName { get { return m_DtmName; } }

    }
}
