/*
 * Shows a DTM's version data as a two-column property/value list. The constructor builds the list
 * with English headers. SetDtmInfo stores the language, relabels the headers and refills the rows
 * from the catalogue node's device entry. Headers and row labels are looked up in the language's
 * "DTMVersionInfo" section, and stay in English while no language is set.
 */
using System;
using System.Windows.Forms;
using PWID.Interfaces;
using PWUtil5;
using PWDO_FDT.Classes;

namespace PWDO_FDT.Controls
{
    /// <summary>
    /// DE: Liste der Versionsdaten eines DTMs (Info-Box des Katalogknotens)
    /// EN: List of the version data of a DTM (about box of the catalogue node)
    /// </summary>
    public class ctrlDTMVersionInfo : UserControl
    {
        private readonly ListView m_List = new ListView();
        /// <summary>
        /// Null until SetDtmInfo runs, and while it is null, headers and labels stay in English.
        /// </summary>
        private clsLanguage m_Language;

        public ctrlDTMVersionInfo()
        {
            m_List.Dock = DockStyle.Fill;
            m_List.View = View.Details;
            m_List.FullRowSelect = true;
            m_List.Columns.Add("", 150);
            m_List.Columns.Add("", 300);
            Controls.Add(m_List);
            SetLanuguage();
        }

        internal void SetLanuguage()
        {
            m_List.Columns[0].Text = m_Language == null ? "Property" : m_Language.GetString("DTMVersionInfo", "Property", "Property");
            m_List.Columns[1].Text = m_Language == null ? "Value" : m_Language.GetString("DTMVersionInfo", "Value", "Value");
        }

        /// <summary>Fills the list from the catalogue node's DTM entry (projectnode: its tag, when given).</summary>
        internal void SetDtmInfo(clsLanguage language, IQuaneVelCatalogueNode node, IQuaneVelProjectNode projectnode)
        {
            m_Language = language;
            SetLanuguage();
            // The node must be a clsCatalogueNode, or this cast throws InvalidCastException.
            var entry = ((clsCatalogueNode)node).DeviceInfoEntry;
            m_List.Items.Clear();
            Add("Device", entry.Name);
            Add("Device version", entry.Version);
            // When the entry has no vendor, the value is left empty rather than dereferencing
            // null.
            Add("Vendor", entry.Vendor != null ? entry.Vendor.Name : "");
            Add("DTM", entry.DTM.ProgId);
            Add("DTM version", entry.DTM.Version);
            Add("DTM date", entry.DTM.Date);
            Add("FDT version", Convert.ToString(entry.FdtVersion));
            if (projectnode != null)
                Add("Tag", projectnode.Tagname);
        }

        private void Add(string label, string value)
        {
            // The English label is both the lookup key and the fallback text, and a null value
            // shows as an empty cell.
            string text = m_Language == null ? label : m_Language.GetString("DTMVersionInfo", label, label);
            m_List.Items.Add(new ListViewItem(new[] { text, value ?? "" }));
        }
    }
}
