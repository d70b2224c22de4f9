/*
 * Keeps, per protocol id, a table of semantic id descriptions that translates between the
 * Fdt20SemanticId and Fdt12SemanticId spellings and lists implicit ids for each spelling.
 * GetSemanticIdDescriptionList is the entry point: it upper-cases the id and returns one cached
 * instance per id from a static dictionary, building it on first request. The constructor fills
 * the tables only for six listed protocol ids. Any other id gets empty tables, so lookups return
 * their defaults.
 */
using System;
using System.Collections.Generic;

namespace PWBaseAddin.TopologyScan.Classes
{
    class clsSemanticIdDescriptionList
    {
        public readonly string ProtocolId;
        private List<clsSemanticIdDescription> m_SemanticIdDescList;

        private List<clsSemanticIdDescription> m_FDT2ImplicitSemanticIdList;
        private List<clsSemanticIdDescription> m_FDT12ImplicitSemanticIdList;

        /// <summary>
        /// Cache shared by all callers, keyed by the upper-cased protocol id so differently cased
        /// ids reach the same instance.
        /// </summary>
        private static Dictionary<string, clsSemanticIdDescriptionList> m_ProtocolList = new Dictionary<string, clsSemanticIdDescriptionList>();

        public static clsSemanticIdDescriptionList GetSemanticIdDescriptionList(string protocolid)
        {
            clsSemanticIdDescriptionList list = null;

            // protocolid must not be null; upper-casing also lets the upper-case ids in the
            // constructor's switch match.
            protocolid = protocolid.ToUpper();
            if (m_ProtocolList.ContainsKey(protocolid))
            {
                list = m_ProtocolList[protocolid];
            }
            else
            {
                list = new clsSemanticIdDescriptionList(protocolid);
                m_ProtocolList.Add(protocolid, list);
            }

            return list;
        }

        /// <summary>
        /// Called directly, the id is not upper-cased, so a lower-case form of a listed id falls to
        /// the default case and leaves all tables empty.
        /// </summary>
        public clsSemanticIdDescriptionList(string protocolid)
        {
            ProtocolId = protocolid;
            m_SemanticIdDescList = new List<clsSemanticIdDescription>();
            m_FDT2ImplicitSemanticIdList = new List<clsSemanticIdDescription>();
            m_FDT12ImplicitSemanticIdList = new List<clsSemanticIdDescription>();

            switch (ProtocolId)
            {
                case ("98503B8F-0FFB-4EB7-BB67-F4D6BD16DB8D")://"HART":
                case ("74D29D22-F752-40EF-A747-ACA72C791155")://"PROFIBUS_PA":
                case ("58001A08-C178-4A59-A76B-9EF9111CB83D")://"PROFIBUS_DP":
                case ("EF708CB7-A2A1-42AF-890C-15CEB680CC12")://"CIP_HART":
                case ("D122D172-F0C7-4B03-965B-512CD4C0871E")://"HART_12":
                case ("036D1498-387B-11D4-86E1-00E0987270B9")://"FF_H1":
                    // Each entry maps a spaced Fdt20 name to its Fdt12 name for
                    // GetFDT12SemanticId.
                    m_SemanticIdDescList.Add(new clsSemanticIdDescription("DeviceFlag", "Device Flags"));
                    m_SemanticIdDescList.Add(new clsSemanticIdDescription("DeviceCommandRevisionLevel", "Device Command Revision Level"));
                    m_SemanticIdDescList.Add(new clsSemanticIdDescription("IdBusProtocolVersion", "Bus Protocol Version"));

                    m_FDT12ImplicitSemanticIdList.Add(new clsSemanticIdDescription("PhysicalSignalingCode", "PhysicalSignalingCode", true, null, ".*"));
                    break;
                default:
                    break;
            }
        }

        public string GetFDT12SemanticId(string fdt2SemanticId)
        {
            // The default result strips all spaces, e.g. "Device Tag" becomes "DeviceTag"; a table
            // entry overrides it, so "Bus Protocol Version" becomes "IdBusProtocolVersion". The
            // lookup compares the unstripped argument, case-sensitively.
            string fdt12Semanticid = fdt2SemanticId.Replace(" ", "");

            foreach (clsSemanticIdDescription sem in m_SemanticIdDescList)
            {
                if (sem.Fdt20SemanticId == fdt2SemanticId)
                {
                    fdt12Semanticid = sem.Fdt12SemanticId;
                    break;
                }

            }

            return fdt12Semanticid;
        }

        /// <summary>
        /// Returns a new list, so callers can change it without touching the table, though the
        /// entries themselves are shared. With idvaluesflag null every entry is copied, otherwise
        /// only entries whose IdValuesFlag equals it.
        /// </summary>
        public List<clsSemanticIdDescription> GetFDT2ImplicitSemanticIdList(bool? idvaluesflag = null)
        {
            List<clsSemanticIdDescription> list = new List<clsSemanticIdDescription>();

            foreach (clsSemanticIdDescription id in m_FDT2ImplicitSemanticIdList)
            {
                if (idvaluesflag.HasValue)
                {
                    if (id.IdValuesFlag != (bool)idvaluesflag)
                        continue;
                }
                list.Add(id);
            }

            return list;
        }

        /// <summary>
        /// Same filtering as the Fdt2 variant, applied to the Fdt12 implicit list.
        /// </summary>
        public List<clsSemanticIdDescription> GetFDT12ImplicitSemanticIdList(bool? idvaluesflag = null)
        {
            List<clsSemanticIdDescription> list = new List<clsSemanticIdDescription>();

            foreach (clsSemanticIdDescription id in m_FDT12ImplicitSemanticIdList)
            {
                if (idvaluesflag.HasValue)
                {
                    if (id.IdValuesFlag != (bool)idvaluesflag)
                        continue;
                }
                list.Add(id);
            }

            return list;
        }
    }
}
