/*
 * Data file for a template. On top of the base description it stores a save mode and a
 * communication DTM id and name as attributes on the description element. FillScanDescription
 * reads them back after the base has rebuilt the caption and item lists, and the base Save writes
 * them through SaveData. A template is only valid if the base rule holds and a .tp5 file with the
 * same name exists beside its file. GetCommunicationItem passes the stored id and name to the
 * model.
 */
using PWDC.Classes.Data.DataItem;
using PWUtil5;
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;

namespace PWDC.Classes.Data.DataFile
{
    public class clsDataFileTemplate: clsDataFileBase
    {
        #region private constants
        private const String CSAVEMODE = "SaveMode";

        private const String CCOMMDTMID = "CommunicationDtmId";
        private const String CCOMMDTMNAME = "CommunicationDtmName";
        #endregion

        #region private variables
        private static Dictionary<String, Type> m_SupportedTypeList = null; 

        private enumTemplateSaveMode m_TemplateSaveMode;
        

        private String m_CommunicationDtmId = "";
        private String m_CommunicationDtmName = "";
        #endregion

        #region constructor
        static clsDataFileTemplate()
        {
            m_SupportedTypeList = new Dictionary<string, Type>();
            m_SupportedTypeList.Add("", typeof(clsDataItemString));
        }

        public clsDataFileTemplate() : base(m_SupportedTypeList)
        {
        }
        #endregion

        #region private methods
        protected override void SaveData(XmlTextWriter wrt)
        {
            base.SaveData(wrt);
            wrt.WriteAttributeString(CCOMMDTMID, m_CommunicationDtmId);
            wrt.WriteAttributeString(CCOMMDTMNAME, m_CommunicationDtmName);
            wrt.WriteAttributeString(CSAVEMODE, m_TemplateSaveMode.ToString());
        }

        protected override void FillScanDescription(XmlElement root)
        {
            base.FillScanDescription(root);
            // Without the attribute the mode keeps its current value, which for a new instance is
            // the enum's default.
            if (root.HasAttribute(CSAVEMODE))
            {
                try
                {
                    // This Enum.Parse overload matches member names case-sensitively and also
                    // accepts numeric strings; text it cannot parse falls back to Communication. A
                    // number outside the defined members, such as "99", parses without error, so
                    // the IsDefined check below resets that to Communication too.
                    m_TemplateSaveMode = (enumTemplateSaveMode)Enum.Parse(typeof(enumTemplateSaveMode), root.GetAttribute(CSAVEMODE));
                }
                catch 
                {
                    m_TemplateSaveMode = enumTemplateSaveMode.Communication;
                }

                if (!Enum.IsDefined(typeof(enumTemplateSaveMode), m_TemplateSaveMode))
                    m_TemplateSaveMode = enumTemplateSaveMode.Communication;
            }

            m_CommunicationDtmId = clsXml.GetAttributeValue(root, CCOMMDTMID, "");
            m_CommunicationDtmName = clsXml.GetAttributeValue(root, CCOMMDTMNAME, "");
        }

        #endregion private methods

        #region public methods
        public clsCatalogueItemCommunication GetCommunicationItem(clsModel model)
        {
            return model.GetCommunicationItem(m_CommunicationDtmId, m_CommunicationDtmName);
        }
        #endregion

        #region properties
        /// <summary>
        /// Unterstütze Datentypen
        /// </summary>
        public static Dictionary<String, Type> SupportedTypeList { get { return m_SupportedTypeList; } }

        public enumTemplateSaveMode TemplateSaveMode {get { return m_TemplateSaveMode; } set { m_TemplateSaveMode = value; }}

        public String CommunicationDtmId {get { return m_CommunicationDtmId; } set { m_CommunicationDtmId = value; }}

        public String CommunicationDtmName {get { return m_CommunicationDtmName; } set { m_CommunicationDtmName = value; }}

        public String TemplateFile 
        {
            get 
            {
                if (!String.IsNullOrEmpty(Filename))
                    return Path.Combine(Path.GetDirectoryName(Filename), Path.GetFileNameWithoutExtension(Filename) + CTEMPLATEFILEEXTENSION);
                return "";
            }
        }

        /// <summary>
        /// Berechnung eines hashkeys
        /// </summary>
        public override String Hashkey{get { return Filename; }}
        public override bool IsValid
        {
            get
            {
                Boolean retval =  base.IsValid;

                // Checks the disk on every read, so the result can change while the object lives.
                if (retval)
                    retval = File.Exists(TemplateFile);

                return retval;
            }
        }
        #endregion

    }
}
