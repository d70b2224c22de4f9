/*
 * Reads one local update description XML file into a table of item objects keyed by element name,
 * one per recognised child of the expected root element, and hands them out typed through GetItem.
 * LoadData replaces everything an earlier load left, so Valid, Filename, Component and Caption
 * always reflect the last call.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using PWUpdateManager.Classes.Data.DataItem;


namespace PWUpdateManager.Classes.Data.DataFile
{
    /// <summary>
    /// A local update description (*.pwupd):
    /// &lt;PWUPDATEMANAGER_DESCRIPTION&gt; with the elements COMPONENT, LOCALINSTALL and INSTALL.
    /// It is valid when it could be read and holds all three.
    /// </summary>
    public class clsDataFileUpdateLocalDescription
    {
        private string m_Filename = "";
        private bool m_Valid;
        /// <summary>
        /// A repeated element name overwrites the earlier item under the same key, so the table
        /// never holds more than three entries.
        /// </summary>
        private Dictionary<string, clsDataItemBase> m_Items = new Dictionary<string, clsDataItemBase>();


        /// <summary>
        /// Reads the file. A file that cannot be read leaves the description invalid, without an error.
        /// </summary>
        public void LoadData(string filename)
        {
            m_Filename = filename;
            m_Items.Clear();

            // Any exception while loading or parsing lands in the catch, including one thrown by
            // an item's own LoadData.
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.Load(filename);

                // A different root element adds no items, so the file ends up invalid without an
                // exception.
                if (doc.DocumentElement.Name == clsDataFileConsts.CELEMENT_MAINDESCRIPTION)
                {
                    foreach (XmlNode n in doc.DocumentElement.ChildNodes)
                    {
                        clsDataItemBase item = null;

                        switch (n.Name)
                        {
                            case clsDataFileConsts.CELEMENT_COMPONENT: item = new clsDataItemComponent(); break;
                            case clsDataFileConsts.CELEMENT_LOCALINSTALL: item = new clsDataItemLocalInstall(); break;
                            case clsDataFileConsts.CELEMENT_INSTALL: item = new clsDataItemInstall(); break;
                        }

                        // Children with other names, such as comments or text nodes, match no case
                        // and are skipped.
                        if (item != null)
                        {
                            item.LoadData((XmlElement)n);
                            m_Items[n.Name] = item;
                        }
                    }
                }
            }
            catch (Exception)
            {
                // Items read before the failure are thrown away, so a half-read file can never
                // count as valid.
                m_Items.Clear();
            }

            // The switch's case labels are distinct constants, so three entries means COMPONENT,
            // LOCALINSTALL and INSTALL each appeared at least once.
            m_Valid = m_Items.Count == 3;
        }


        public T GetItem<T>(string name) where T : clsDataItemBase
        {
            clsDataItemBase item;
            m_Items.TryGetValue(name, out item);

            // Returns null when the name is absent or when the stored item is not a T.
            return item as T;
        }


        public bool Valid
        {
            get { return m_Valid; }
        }

        public string Filename
        {
            get { return m_Filename; }
        }

        public clsDataItemComponent Component
        {
            get { return GetItem<clsDataItemComponent>(clsDataFileConsts.CELEMENT_COMPONENT); }
        }

        public string Caption
        {
            // Without a COMPONENT element the caption is "".
            get { return Component == null ? "" : Component.Caption; }
        }
    }
}
