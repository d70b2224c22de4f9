/*
 * Keeps a list of device assignments and saves it as an XML file in the directory given to the
 * constructor. Each assignment pairs a catalogue match with the semantic ID list read from a
 * scanned device. The constructor loads the file at once and resolves each stored entry against
 * the supplied catalogue nodes. AddDeviceAssignment and RemoveDeviceAssignment edit the list in
 * memory and set a shared changed flag. SaveList rewrites the file only while that flag is set,
 * and Dispose calls it so that unsaved edits are written out.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Xml;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class clsDeviceAssignmentList : clsPWBaseClass
    {
        const string CQUANEVEL_ASSIGNMENTLIST_FILE = "PWScanAssignmentList.dat";
        const string CASSIGNMENTLIST_VERSION = "1";
        const string CROOT = "QuaneVelScanAssignmentList"; // xml
        const string CMAIN = "PWTopologyScan"; // xml
        const string CNODES = "Nodes"; // xml
        const string CNODE = "Node"; // xml
        const string CCREATORVERSION = "creatorVersion"; // xml
        const string CVERSION = "version"; // xml
        
        List<clsDeviceAssignment> m_List;
        string m_ListPath = "";
        /// <summary>
        /// Set by each successful add or remove and cleared after a save; SaveList and Dispose
        /// write only while it is set.
        /// </summary>
        bool m_Changed;

        public clsDeviceAssignmentList(string listpath, ReadOnlyCollection<IQuaneVelCatalogueNode> cataloguecol)
        {
            m_ListPath = listpath;
            m_List = new List<clsDeviceAssignment>();
            LoadScanAssignmentList(cataloguecol);
        }

        /// <summary>
        /// Pending changes are saved only on an explicit dispose. In both cases the list reference
        /// is dropped, so List returns null afterwards.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if ((m_List != null) && (m_Changed))
                {
                    SaveList();
                }
            }
            m_List = null;
            
            return base.Dispose(disposing);
        }

        /// <summary>
        /// A missing, unreadable or wrong-version file leaves the list empty and reports no error.
        /// An entry is kept only when its catalogue node is found in catnodcol by name and vendor
        /// and both of its SemanticData elements exist; other entries are skipped silently.
        /// </summary>
        void LoadScanAssignmentList(ReadOnlyCollection<IQuaneVelCatalogueNode> catnodcol)
        {
            string listfile;
            clsXml xmlfile = null;

            // The file name is appended directly to the path, so the path must already end with a
            // directory separator.
            listfile = m_ListPath + CQUANEVEL_ASSIGNMENTLIST_FILE;
            if (File.Exists(listfile))
            {
                xmlfile = new clsXml();
                xmlfile.XmlResolver = null;
                try
                {
                    xmlfile.Load(listfile);
                }
                catch
                {
                    xmlfile = null;
                }
                if (xmlfile != null)
                {
                    // A missing version attribute yields the empty default, which fails this check
                    // just like a different version, and the whole file is ignored.
                    if (xmlfile.GetInformation(CROOT + "/" + CMAIN + "/" + CVERSION, null, "") != CASSIGNMENTLIST_VERSION)
                        xmlfile = null;
                }
                if (xmlfile != null)
                {
                    XmlElement elem_root = null;
                    XmlElement elem_node = null;
                    elem_root = xmlfile.GetFirstElement(CROOT + "/" + CNODES, null);
                    if (elem_root != null)
                    {
                        XmlElement elem1 = null;
                        String name, vendor;
                        enumSupportLevel supplevel;
                        clsSemanticIdList semlist2 = null;
                        clsCatalogueMatch catmatch;
                        String supportlevelstr;

                        elem_node = xmlfile.GetFirstChildElement(elem_root);
                        while (elem_node != null)
                        {
                            elem1 = xmlfile.GetFirstElement("CatalogueNode", elem_node);
                            catmatch = null;
                            if (elem1 != null)
                            {
                                name = xmlfile.GetInformationByElement(elem1, "name", "");
                                vendor = xmlfile.GetInformationByElement(elem1, "vendor", "");
                                supportlevelstr = xmlfile.GetInformationByElement(elem1, "supportlevel", "");
                                if (supportlevelstr != "")
                                {
                                    try
                                    {
                                        // An absent or non-numeric value falls back to UserAdded:
                                        // "3" is cast to enum value 3, while "x" makes
                                        // Convert.ToInt32 throw and reaches the catch.
                                        supplevel = (enumSupportLevel)Convert.ToInt32(supportlevelstr);
                                    }
                                    catch
                                    {
                                        supplevel = enumSupportLevel.UserAdded;
                                    }
                                }
                                else
                                {
                                    supplevel = enumSupportLevel.UserAdded;
                                }

                                IQuaneVelCatalogueNode catnod = null;
                                // This is a linear search for the first node whose name and vendor
                                // both match. catnod is reset after each miss, so it stays null
                                // when nothing matches.
                                for (int i = 0; i < catnodcol.Count; i++)
                                {
                                    catnod = catnodcol[i];
                                    if (catnod.Name == name && catnod.Vendor == vendor)
                                        break;
                                    catnod = null;
                                }
                                if (catnod != null)
                                {
                                    // This SemanticData is nested in CatalogueNode and holds the
                                    // catalogue side's IDs, as SaveList writes them; the scanned
                                    // IDs are read from the Node element below.
                                    elem1 = xmlfile.GetFirstElement("SemanticData", elem1);
                                    if (elem1 != null)
                                    {
                                        catmatch = new clsCatalogueMatch(catnod, new clsSemanticIdList(elem1, new QuaneVelProtocol(Guid.Empty.ToString(), "")), supplevel);
                                    }
                                }
                            }

                            if (catmatch != null)
                            {
                                elem1 = xmlfile.GetFirstElement("SemanticData", elem_node);
                                if (elem1 != null)
                                {
                                    semlist2 = new clsSemanticIdList(elem1, new QuaneVelProtocol(Guid.Empty.ToString(), ""));
                                    // The match value is not stored in the file, so it is
                                    // recalculated from the catalogue list and the scanned list.
                                    catmatch.CalculateMatchValue(semlist2);
                                    m_List.Add(new clsDeviceAssignment(catmatch, semlist2, null));
                                }
                            }

                            elem_node = xmlfile.GetNextElement(elem_node);

                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns the live list, not a copy; edits made through it do not set the changed flag.
        /// </summary>
        public List<clsDeviceAssignment> List
        {
            get
            {
                return m_List;
            }
        }

        /// <summary>
        /// Keeps at most one assignment per device. The first entry whose scanned list
        /// IsEqualDevice reports as the same device is removed, and the new assignment is then
        /// appended at the end.
        /// </summary>
        public void AddDeviceAssignment(clsCatalogueMatch catmatch, clsSemanticIdList idlist)
        {
            foreach (clsDeviceAssignment devass in m_List)
            {
                if (devass.ScanSemanticIdList.IsEqualDevice(idlist, true))
                {
                    m_List.Remove(devass);
                    // The loop must stop right after Remove, because enumerating a List<T> after
                    // it has been modified throws InvalidOperationException.
                    break;
                }
            }

            m_List.Add(new clsDeviceAssignment(catmatch, idlist, null));
            m_Changed = true;
        }

        /// <summary>
        /// Returns true and marks the list changed only when the assignment is present; List.Remove
        /// removes the first element that Equals it.
        /// </summary>
        public bool RemoveDeviceAssignment(clsDeviceAssignment deviceassignment)
        {
            bool ret = false;

            if (m_List.Contains(deviceassignment))
            {
                m_List.Remove(deviceassignment);
                m_Changed = true;
                ret = true;
            }

            return ret;
        }
        
        /// <summary>
        /// When the list has changed, the whole file is replaced in the layout the loader reads
        /// back. That layout is a header element carrying Id, creatorVersion and the version "1"
        /// the loader requires, followed by a Nodes element with one Node per assignment.
        /// </summary>
        public void SaveList()
        {
            if (m_Changed)
            {
                XmlTextWriter xtw = null;
                XmlElement elem_root = null; 
            
                XmlDocument xmldoc = new XmlDocument();
                string file;
                XmlElement elem1 = null;
                XmlElement elem2 = null;
                XmlElement elem_node = null;
                IQuaneVelDescriptor dev = null;
                XmlAttribute attr = null;

                file = m_ListPath + CQUANEVEL_ASSIGNMENTLIST_FILE;

                // A null encoding makes XmlTextWriter write UTF-8, and any existing file at this
                // path is overwritten.
                xtw = new XmlTextWriter(file, null);
                xtw.Formatting = Formatting.Indented;
                xtw.Indentation = 2;

                elem1 = xmldoc.CreateElement(CROOT);
                xmldoc.AppendChild(elem1);

                dev = this;

                elem2 = xmldoc.CreateElement(CMAIN);

                attr = xmldoc.CreateAttribute("Id");
                attr.Value = dev.Id;
                elem2.Attributes.Append(attr);
                attr = xmldoc.CreateAttribute(CCREATORVERSION);
                attr.Value = dev.Version;
                elem2.Attributes.Append(attr);
                attr = xmldoc.CreateAttribute(CVERSION);
                attr.Value = CASSIGNMENTLIST_VERSION;
                elem2.Attributes.Append(attr);

                elem1.AppendChild(elem2);

                elem_root = xmldoc.CreateElement(CNODES);
                elem1.AppendChild(elem_root);

                foreach (clsDeviceAssignment devassmt in m_List)
                {
                    elem_node = xmldoc.CreateElement(CNODE);
                    elem_root.AppendChild(elem_node);
                    
                    // Name and vendor written here are the keys the loader matches against the
                    // catalogue.
                    elem1 = xmldoc.CreateElement("CatalogueNode");
                    elem_node.AppendChild(elem1);

                    attr = xmldoc.CreateAttribute("name");
                    attr.Value = devassmt.CatalogueMatch.CatalogueNode.Name;
                    elem1.Attributes.Append(attr);
                    attr = xmldoc.CreateAttribute("vendor");
                    attr.Value = devassmt.CatalogueMatch.CatalogueNode.Vendor;
                    elem1.Attributes.Append(attr);
                    attr = xmldoc.CreateAttribute("supportlevel");
                    // Stored as the enum's integer value, which the loader converts back with
                    // Convert.ToInt32.
                    attr.Value = ((int)(devassmt.CatalogueMatch.SupportLevel)).ToString();
                    elem1.Attributes.Append(attr);

                    elem2 = xmldoc.CreateElement("SemanticData");
                    // GetXml output is inserted as markup, so it must be a well-formed XML
                    // fragment.
                    elem2.InnerXml = devassmt.CatalogueMatch.SemanticIdList.GetXml();
                    elem1.AppendChild(elem2);

                    elem1 = xmldoc.CreateElement("SemanticData");
                    elem1.InnerXml = devassmt.ScanSemanticIdList.GetXml();
                    elem_node.AppendChild(elem1);
                    
                }
                xmldoc.Save(xtw);

                xtw.Close();
                clsFile.AllowAllAccess(file);
                // Clearing the flag makes any later SaveList or Dispose do nothing until the next
                // edit.
                m_Changed = false;
            }
        }
    }
}
