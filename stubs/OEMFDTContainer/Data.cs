// Stands in for the OEMFDTContainer runtime: its storage contract (IDBAdapter2, implemented by the frame) and
// the engineering data it keeps there (OEMFDTContainer.Runtime.Data). Project data lives under paths
// "DTMTable/DTM_<id>/...", "TopologyTable/TOPOLOGY_<id>/ENGINEERINGDATA" and "ENGINEERINGDATA".
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace OEMFDTContainer.Runtime.Data
{
    /// <summary>Storage the frame gives the runtime: the catalogue blob and a tree of named project values.</summary>
    public interface IDBAdapter2
    {
        byte[] LoadCatalogue();
        void SaveCatalogue(byte[] data);
        /// <summary>Value at a '/'-separated path, null when missing.</summary>
        object GetValue(string path);
        /// <summary>Sets the value at the path, creating missing items.</summary>
        void SetValue(string path, object value);
        /// <summary>Names of the items below the path ("" is the root).</summary>
        string[] GetNames(string path);
        bool Remove(string path);
    }

    /// <summary>One named data subset of a DTM instance (FDT 2 layout; FDT 1.2 uses one subset).</summary>
    public class DataSubsetProvider
    {
        public DataSubsetProvider(string name, byte[] data, string descriptor) { Name = name; Data = data; Descriptor = descriptor; }
        public string Name { get; private set; }
        public byte[] Data { get; private set; }
        public string Descriptor { get; private set; }
    }

    public class BusAddress
    {
        public BusAddress(string busAddressString, string busInformationXml) { BusAddressString = busAddressString; BusInformationXml = busInformationXml; }
        public string BusAddressString { get; private set; }
        public string BusInformationXml { get; private set; }
    }

    public class DtmEngineeringData
    {
        public string DtmId { get; set; }
        public TypeInfoProvider DeviceTypeInfo { get; set; }
        public TypeInfoProvider OriginalDeviceTypeInfo { get; set; }
        public string XmlParameterTag { get; set; }
        public BusAddress[] DeviceBusAddress { get; set; }

        public string Serialize()
        {
            var d = DeviceTypeInfo?.Entry;
            return new XElement("DtmEngineeringData", new XAttribute("DtmId", DtmId ?? ""), new XAttribute("Tag", XmlParameterTag ?? ""),
                new XAttribute("DeviceType", d == null ? "" : d.Id.ToString()), new XAttribute("Assembly", d == null ? "" : d.DTM.AssemblyPath),
                new XAttribute("Class", d == null ? "" : d.DTM.TypeName),
                (DeviceBusAddress ?? new BusAddress[0]).Select(b => new XElement("BusAddress", new XAttribute("Address", b.BusAddressString ?? ""), b.BusInformationXml ?? ""))).ToString();
        }

        internal static XElement Parse(string xml) { return string.IsNullOrEmpty(xml) ? null : XElement.Parse(xml); }
    }

    public enum TopologyNodeType { Default }

    public class TopologyNodeEngineeringData
    {
        public TopologyNodeEngineeringData(string nodeId) { NodeId = nodeId; }
        public string NodeId { get; private set; }
        public TopologyNodeType Type { get; set; }
        public List<string> ParentNodes { get; } = new List<string>();
        public List<string> ChannelIDs { get; } = new List<string>();
        public List<string> ChannelLabels { get; } = new List<string>();
        public List<string> ChildNodes { get; } = new List<string>();

        public string Serialize()
        {
            Func<string, List<string>, XElement> l = (n, v) => new XElement(n, v.Select(s => new XElement("Id", s)));
            return new XElement("TopologyNode", new XAttribute("Id", NodeId), new XAttribute("Type", Type), l("ParentNodes", ParentNodes),
                l("ChannelIDs", ChannelIDs), l("ChannelLabels", ChannelLabels), l("ChildNodes", ChildNodes)).ToString();
        }

        internal static TopologyNodeEngineeringData Deserialize(string xml)
        {
            XElement x = XElement.Parse(xml);
            var t = new TopologyNodeEngineeringData((string)x.Attribute("Id"));
            Action<string, List<string>> l = (n, v) => v.AddRange(x.Element(n).Elements().Select(e => e.Value));
            l("ParentNodes", t.ParentNodes); l("ChannelIDs", t.ChannelIDs); l("ChannelLabels", t.ChannelLabels); l("ChildNodes", t.ChildNodes);
            return t;
        }
    }

    public class ProjectEngineeringData
    {
        public List<string> RootNodes { get; } = new List<string>();
        public string Serialize() { return new XElement("Project", RootNodes.Select(s => new XElement("Id", s))).ToString(); }
    }
}
