/*
 * Base class for a PWDC data file: an XML document whose PWDC root holds a PWDC_DESCRIPTION
 * element. That element carries a Caption attribute and named data items. Loading finds the
 * description element, clears both item dictionaries and rebuilds them. For each child element
 * name it asks clsDataItemBase.FactoryGetDataItem for an item, using the supported-type list the
 * subclass passes to the constructor. Saving writes the same layout back, and subclasses can add
 * attributes through SaveData before any child item is written. Subclasses supply Hashkey and may
 * tighten IsValid.
 */
using PWBaseAddin.BaseClasses;
using PWDC.Classes.Data.DataItem;
using PWUtil5;
using System;
using System.Collections.Generic;
using System.IO;
using System.Security.AccessControl;
using System.Xml;

namespace PWDC.Classes.Data.DataFile
{
    public abstract class clsDataFileBase : clsBaseClass
    {
        internal const String CMAINELEMENT = "PWDC";
        internal const String CDESCELEMENT = "PWDC_DESCRIPTION";
        internal const String CPROJECTSETTINSGELEMENT = "PWDC_PROJECTSETTINGS";
        internal const String CSETTINSGELEMENT = "PWDC_SETTINGS";
        /// <summary>
        /// Because the XPath starts with //, it matches a PWDC_DESCRIPTION child of a PWDC element
        /// anywhere in the document, and SelectSingleNode takes the first one in document order.
        /// </summary>
        internal const String CDESCRITIONPATH = "//" + CMAINELEMENT + "/" + CDESCELEMENT;

        internal const String CFILEEXTENSION = ".pwdc";
        internal const String CTEMPLATEFILEEXTENSION = ".tp5";


        private const String CCAPTION = "Caption";

    
        /// <summary>
        /// Maps element names to item types for the factory; when null or empty,
        /// FillScanDescription reads the caption but no child items.
        /// </summary>
        private Dictionary<String, Type> m_SupportedTypeList = null; 

        private String m_Filename = "";

        //general
        private String m_Caption = "";

        // zusätzliche Elemente
        private Dictionary<String, clsDataItemBase> m_AdditionalElementList = null;

        // Einstellungselemente
        private Dictionary<String, clsDataItemBase> m_SettingElementList = null;


        /// <summary>
        /// Only the reference is stored, so every instance of a subclass shares the static
        /// dictionary that subclass passes in. Both item dictionaries start empty rather than null,
        /// so the getters and setters below can use them at once.
        /// </summary>
        public clsDataFileBase(Dictionary<String, Type> supportedtypelist)
        {
            m_SupportedTypeList = supportedtypelist;
            m_AdditionalElementList = new Dictionary<string, clsDataItemBase>();
            m_SettingElementList = new Dictionary<string, clsDataItemBase>();
        }

        /// <summary>
        /// Key that clsDCInfoList compares, ignoring case, to treat two files as the same entry.
        /// </summary>
        public abstract String Hashkey { get; }

        public String Caption
        {
            get
            {
                return m_Caption;
            }
            set
            {
                m_Caption = value;
            }
        }

        public String Filename { get { return m_Filename; } }

        /// <summary>
        /// Base rule: a caption that is neither null nor empty; clsDCInfoList drops files that fail
        /// this.
        /// </summary>
        public virtual Boolean IsValid {get{ return !String.IsNullOrEmpty(Caption); }}

        /// <summary>
        /// Returns the live dictionary, not a copy, so changes made through it are what Save
        /// writes.
        /// </summary>
        public Dictionary<String, clsDataItemBase> SettingElementList { get { return m_SettingElementList; } }

        /// <summary>
        /// Both dictionaries are reset before the existence check. A missing or unreadable file, or
        /// one without a description element, therefore leaves empty item lists. The caption keeps
        /// its previous value, because only FillScanDescription changes it.
        /// </summary>
        public void LoadData(String filename)
        {
            m_Filename = filename;

            m_AdditionalElementList = new Dictionary<string, clsDataItemBase>();
            m_SettingElementList = new Dictionary<string, clsDataItemBase>();

            if (File.Exists(filename))
            {

                XmlDocument doc = new XmlDocument();
                // With no resolver, external DTDs and entities are not fetched during Load.
                doc.XmlResolver = null;
                try
                {

                    doc.Load(filename);
                }
                catch (Exception)
                {
                    doc = null;
                }

                if (doc != null)
                {
                    //wenn es um die beschreibung geht, dann wird sie ausgelesen
                    XmlElement descEl = (XmlElement)doc.DocumentElement.SelectSingleNode(CDESCRITIONPATH);
                    if (descEl != null)
                    {
                        FillScanDescription(descEl);
                    }
                }
            }

        }

        /// <summary>
        /// For callers that have already parsed the file and found the description element, as
        /// clsDCInfoList does; root must not be null, since FillScanDescription reads its
        /// attributes directly.
        /// </summary>
        public void LoadData(String filename, XmlElement root)
        {
            m_Filename = filename;
            FillScanDescription(root);
        }


        #region protected methods

        /// <summary>
        /// Direct children named PWDC_SETTINGS and PWDC_PROJECTSETTINGS are containers: their
        /// element children go into the settings and additional lists. Any other direct child
        /// element is itself an additional item. Example: &lt;Foo/&gt; and
        /// &lt;PWDC_SETTINGS&gt;&lt;Bar/&gt;&lt;/PWDC_SETTINGS&gt; under the description yield
        /// additional key Foo and setting key Bar, if the factory returns items for those names.
        /// </summary>
        protected virtual void FillScanDescription(XmlElement root)
        {
            //Alle Einstellungen zurücknehmen
            m_AdditionalElementList = new Dictionary<string, clsDataItemBase>();
            m_SettingElementList = new Dictionary<string, clsDataItemBase>();

            // The caption is only overwritten when the attribute exists, so without it the
            // previous caption stays.
            if (root.HasAttribute(CCAPTION))
                m_Caption = root.GetAttribute(CCAPTION);

            //die zusätzlichen Elemente
            if ((m_SupportedTypeList != null) && (m_SupportedTypeList.Count > 0))
            {
                foreach (XmlNode node in root.ChildNodes)
                {
                    String elName = node.LocalName;
                    switch (elName)
                    {
                        case CSETTINSGELEMENT:
                            {
                                foreach (XmlNode cnode in node.ChildNodes)
                                {
                                    // The first element with a given name wins; later duplicates
                                    // are skipped instead of making Add throw.
                                    if ((!m_SettingElementList.ContainsKey(cnode.LocalName)))
                                    {
                                        XmlElement additionalNode = cnode as XmlElement;
                                        if (additionalNode != null)
                                        {
                                            clsDataItemBase item = clsDataItemBase.FactoryGetDataItem(m_SupportedTypeList, cnode.LocalName);
                                            // When the factory returns null for a name, that
                                            // element is dropped without error.
                                            if (item != null)
                                            {
                                                item.LoadData(additionalNode);
                                                m_SettingElementList.Add(cnode.LocalName, item);
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        case CPROJECTSETTINSGELEMENT:
                            {
                                foreach (XmlNode cnode in node.ChildNodes)
                                {
                                    if ((!m_AdditionalElementList.ContainsKey(cnode.LocalName)))
                                    {
                                        XmlElement additionalNode = cnode as XmlElement;
                                        if (additionalNode != null)
                                        {
                                            clsDataItemBase item = clsDataItemBase.FactoryGetDataItem(m_SupportedTypeList, cnode.LocalName);
                                            if (item != null)
                                            {
                                                item.LoadData(additionalNode);
                                                m_AdditionalElementList.Add(cnode.LocalName, item);
                                            }
                                        }
                                    }
                                }
                            }
                            break;
                        // Items read here, directly under the description, are written back inside
                        // PWDC_PROJECTSETTINGS by Save, so their position in the file changes on
                        // the next save.
                        default:
                            if ((!m_AdditionalElementList.ContainsKey(elName)))
                            {
                                XmlElement additionalNode = node as XmlElement;
                                if (additionalNode != null)
                                {
                                    clsDataItemBase item = clsDataItemBase.FactoryGetDataItem(m_SupportedTypeList, elName);
                                    if (item != null)
                                    {
                                        item.LoadData(additionalNode);
                                        m_AdditionalElementList.Add(elName, item);
                                    }
                                }
                            }
                            break;
                    }
                }
            }
        }

        /// <summary>
        /// Hook for subclasses to write extra attributes on PWDC_DESCRIPTION. It runs right after
        /// Caption and before any child element, the only point where XmlTextWriter still accepts
        /// attributes for that element.
        /// </summary>
        protected virtual void SaveData(XmlTextWriter wrt)
        {
            //Damit die Hierarchie gewährleistet ist.
        }
        #endregion



        #region Public Methods

        /// <summary>
        /// Uses the stored file name when filename is null or empty, and returns false without
        /// writing if that is empty too. The writer creates or overwrites the file, and any
        /// exception while writing propagates with m_Filename unchanged. On success the path is
        /// stored, so a later Save() targets the same file.
        /// </summary>
        public Boolean Save(String filename = null)
        {
            Boolean retval = false;

            // Wenn kein Filename angegeben wurde dann Filename
            if (String.IsNullOrEmpty(filename))
                filename = m_Filename;

            if (!String.IsNullOrEmpty(filename))
            {
                //New file with XmlTextWriter
                using (XmlTextWriter writer = new XmlTextWriter(filename, null))
                {
                    writer.WriteStartElement(CMAINELEMENT);

                    writer.WriteStartElement(CDESCELEMENT);
                    writer.WriteAttributeString(CCAPTION, m_Caption);

                    SaveData(writer);

                    //Nur wenn elemente verhanden sind dann speichern
                    if ((m_AdditionalElementList != null) && (m_AdditionalElementList.Count > 0))
                    {
                        writer.WriteStartElement(CPROJECTSETTINSGELEMENT);

                        foreach (KeyValuePair<string, clsDataItemBase> info in m_AdditionalElementList)
                        {
                            info.Value.SaveData(writer);

                        }

                        writer.WriteEndElement();
                    }

                    //Nur wenn elemente verhanden sind dann speichern
                    if ((m_SettingElementList != null) && (m_SettingElementList.Count > 0))
                    {
                        writer.WriteStartElement(CSETTINSGELEMENT);

                        foreach (KeyValuePair<string, clsDataItemBase> info in m_SettingElementList)
                        {
                            info.Value.SaveData(writer);

                        }

                        writer.WriteEndElement();
                    }

                    writer.WriteEndElement();
                    writer.WriteEndElement();
                }

                //Rechte vergeben auf Datei
                clsFile.AllowAllAccess(filename);

                m_Filename = filename;

                retval = true;
            }

            return retval;
        }

        /// <summary>
        /// Copies the entries into the existing dictionary; the item objects are shared with the
        /// caller's dictionary, not cloned.
        /// </summary>
        public void SetAdditionalElementList(Dictionary<String, clsDataItemBase> list)
        {
            m_AdditionalElementList.Clear();
            foreach (KeyValuePair<string, clsDataItemBase> info in list)
            {
                m_AdditionalElementList.Add(info.Key, info.Value);
            }

        }

        /// <summary>
        /// Because the target is cleared first, passing this object's own SettingElementList leaves
        /// it empty.
        /// </summary>
        public void SetSettingElementList(Dictionary<String, clsDataItemBase> list)
        {
            m_SettingElementList.Clear();
            foreach (KeyValuePair<string, clsDataItemBase> info in list)
            {
                m_SettingElementList.Add(info.Key, info.Value);
            }

        }

        /// <summary>
        /// Returns null for unknown names; Dictionary.ContainsKey throws ArgumentNullException for
        /// a null name.
        /// </summary>
        public clsDataItemBase GetAdditionalElement(String name)
        {
            clsDataItemBase retval = null;
            if (m_AdditionalElementList.ContainsKey(name))
                retval = m_AdditionalElementList[name];

            return retval;
        }

        public clsDataItemBase GetSettingElement(String name)
        {
            clsDataItemBase retval = null;
            if (m_SettingElementList.ContainsKey(name))
                retval = m_SettingElementList[name];

            return retval;
        }
        #endregion
    }



}
