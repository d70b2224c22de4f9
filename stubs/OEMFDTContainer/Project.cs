// Stands in for the OEMFDTContainer runtime: the frame project (IFrameProject) with its DTM instances (DTMs)
// and their topology, stored through the frame's IDBAdapter2.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using Fdt.Dtm.Functions;
using OEMFDTContainer.Runtime.Callbacks;
using OEMFDTContainer.Runtime.Data;
using OEMFDTContainer.Runtime.DTMCatalogData;
using OEMFDTContainer.Runtime.Exceptions;
using OEMFDTContainer.Runtime.Hosting;

namespace OEMFDTContainer.Runtime
{
    public delegate void DTMEventHandler(object sender, string dtmId);
    public delegate void DTMInvokeEventHandler(object sender, string dtmId, string invokeId);
    public delegate void DTMErrorEventHandler(object sender, string dtmId, string message);
    public delegate void DTMStateChangedEventHandler(object sender, string dtmId, DTMStateEnum dtmState, CommunicationError error);
    public delegate void DTMProgressEventHandler(object sender, string dtmId, int progress, string message, bool show);
    public delegate void DTMPrintEventHandler(object sender, string dtmId, string functionId);
    public delegate void DTMFinishedEventHandler(object sender, string dtmId, bool success);
    public delegate void DTMFunctionFinishedEventHandler(object sender, string dtmId, string functionId, bool success, FunctionResult functionResult);
    public delegate void TopologyNodeAddedEventHandler(object sender, string nodeId, string parentNodeId);
    public delegate void TopologyNodeMovedEventHandler(object sender, string nodeId, string fromTopologyNodeId, string fromChannelId, string toTopologyNodeId, string toChannelId);

    public class DTMEvents
    {
        public event DTMEventHandler DTMFunctionChanged, DTMDeviceTypeInfoChanged, DTMParameterChanged, DTMRemoved;
        public event DTMInvokeEventHandler DTMUiFunctionClosed, DTMUiFunctionOpened;
        public event DTMErrorEventHandler DTMError;
        public event DTMStateChangedEventHandler DTMStateChanged;
        public event DTMProgressEventHandler DTMProgress;
        public event DTMPrintEventHandler DTMPrint;
        public event DTMFinishedEventHandler DTMDownloadFinished, DTMUploadFinished;
        public event DTMFunctionFinishedEventHandler DTMFunctionFinished;
        internal void ParameterChanged(string id) { DTMParameterChanged?.Invoke(this, id); }
        internal void Removed(string id) { DTMRemoved?.Invoke(this, id); }
        internal void FunctionChanged(string id) { DTMFunctionChanged?.Invoke(this, id); }
        internal void Print(string id, string f) { DTMPrint?.Invoke(this, id, f); }
        internal void Progress(string id, int p, string m, bool show) { DTMProgress?.Invoke(this, id, p, m, show); }
        internal void UiOpened(string id, string inv) { DTMUiFunctionOpened?.Invoke(this, id, inv); }
        internal void UiClosed(string id, string inv) { DTMUiFunctionClosed?.Invoke(this, id, inv); }
        internal void Error(string id, string m) { DTMError?.Invoke(this, id, m); }
        internal void State(string id, DTMStateEnum s) { DTMStateChanged?.Invoke(this, id, s, null); }
        internal void Upload(string id, bool ok) { DTMUploadFinished?.Invoke(this, id, ok); }
        internal void Download(string id, bool ok) { DTMDownloadFinished?.Invoke(this, id, ok); }
        internal void FunctionFinished(string id, string f, bool ok) { DTMFunctionFinished?.Invoke(this, id, f, ok, new FunctionResult()); }
    }

    public class TopologyEvents
    {
        public event TopologyNodeAddedEventHandler NodeAdded;
        public event TopologyNodeMovedEventHandler NodeMoved;
        public event ProgressEventHandler Progress;
        internal void Added(string id, string parent) { NodeAdded?.Invoke(this, id, parent); }
        internal void Moved(string id, string fp, string fc, string tp, string tc) { NodeMoved?.Invoke(this, id, fp, fc, tp, tc); }
    }

    public interface IFrameProject
    {
        IDTMList DTMs { get; }
        ITopology Topology { get; }
        void SaveProject(bool saveAll);
        void ChangeCulture(CultureInfo culture);
        void DisposeRequest(bool force);
    }

    public interface IDTMList : IEnumerable<IDTMListItem>
    {
        DTMEvents Events { get; }
        IDTMListItem this[string dtmId] { get; }
        bool Contains(string dtmId);
        IDTMListItem AddDtm(TypeInfoProvider typeInfo);
        IDTMListItem AddDtmWithData(Fdt12xTypeInfoProvider typeInfo, byte[] data);
        IDTMListItem AddDtmWithData(Fdt2TypeInfoProvider typeInfo, Guid formatId, List<DataSubsetProvider> subsets);
        void RemoveDTM(string dtmId, bool force);
        void DisposeDTM(string dtmId, bool force);
    }

    public interface IDTMListItem
    {
        string DTMID { get; }
        TypeInfoProvider DTMTypeInfo { get; }
        System.Drawing.Icon DeviceIcon { get; }
        IDTMProxy OpenDTM();
    }

    public interface IFdt2DTMListItem : IDTMListItem { }

    public interface ITopologyNode
    {
        string Id { get; }
        string GetCommChannelID(string parentNodeId);
    }

    public interface ITopologyNodeCollection : IEnumerable<ITopologyNode>
    {
        bool Contains(string nodeId);
        ITopologyNode this[string nodeId] { get; }
    }

    public interface ITopology
    {
        TopologyEvents Events { get; }
        ITopologyNodeCollection AllNodes { get; }
        ITopologyNode AddDTM(string dtmId, string parentDtmId, string channelId, bool validate);
        void RemoveDTM(string dtmId, string parentDtmId, bool removeFromProject);
    }

    internal class FrameProject : IFrameProject
    {
        internal readonly RuntimeFrame Frame;
        internal readonly IEnvironment Env;
        internal readonly ILogEventListener Log;
        private readonly DTMList m_DTMs;
        private readonly Topology m_Topology;

        internal FrameProject(RuntimeFrame frame, string name, IEnvironment env, ILogEventListener log)
        {
            Frame = frame; Env = env; Log = log;
            m_DTMs = new DTMList(this); m_Topology = new Topology(this);
        }
        public IDTMList DTMs { get { return m_DTMs; } }
        public ITopology Topology { get { return m_Topology; } }
        internal Topology Topo { get { return m_Topology; } }
        internal DTMList List { get { return m_DTMs; } }
        internal IDBAdapter2 Db { get { return Env?.Database; } }

        internal void Load()
        {
            if (Db == null) return;
            foreach (string row in Db.GetNames("DTMTable"))
            {
                string id = row.Substring(4);
                XElement eng = DtmEngineeringData.Parse(Db.GetValue("DTMTable/" + row + "/ENGINEERINGDATA") as string);
                if (eng == null) continue;
                DeviceTypeInfoEntry entry = Frame.Catalog?.Find(new Guid((string)eng.Attribute("DeviceType")))
                    ?? DTMCatalog.LoadEntry((string)eng.Attribute("Assembly"), (string)eng.Attribute("Class"), new Guid((string)eng.Attribute("DeviceType")));
                if (entry == null) continue;
                string inst = "DTMTable/" + row + "/DTMINSTANCEDATA_" + row + "/";
                byte[] data = Db.GetNames(inst.TrimEnd('/')).Where(n => n.StartsWith("DATA_")).Select(n => Db.GetValue(inst + n) as byte[]).FirstOrDefault();
                m_DTMs.Add(new DTMListItem(this, id, TypeInfoProvider.Create(entry), data, (string)eng.Attribute("Tag"), eng.Elements("BusAddress").Select(b => (string)b.Attribute("Address")).FirstOrDefault()));
            }
            foreach (string row in Db.GetNames("TopologyTable"))
            {
                var t = TopologyNodeEngineeringData.Deserialize(Db.GetValue("TopologyTable/" + row + "/ENGINEERINGDATA") as string);
                m_Topology.Nodes[t.NodeId] = new TopologyNode(t.NodeId, t.ParentNodes.FirstOrDefault(), t.ChannelIDs.FirstOrDefault());
            }
        }

        public void SaveProject(bool saveAll)
        {
            if (Db == null) return;
            foreach (string row in Db.GetNames("DTMTable")) if (!m_DTMs.Contains(row.Substring(4))) Db.Remove("DTMTable/" + row);
            foreach (string row in Db.GetNames("TopologyTable")) if (!m_Topology.Nodes.ContainsKey(row.Substring(9))) Db.Remove("TopologyTable/" + row);
            foreach (DTMListItem item in m_DTMs)
            {
                string row = "DTMTable/DTM_" + item.DTMID;
                var eng = new DtmEngineeringData { DtmId = item.DTMID, DeviceTypeInfo = item.DTMTypeInfo, OriginalDeviceTypeInfo = item.DTMTypeInfo, XmlParameterTag = item.Dtm.Tag, DeviceBusAddress = new[] { new BusAddress(item.Dtm.Address ?? "", "") } };
                Db.SetValue(row + "/ENGINEERINGDATA", eng.Serialize());
                string inst = row + "/DTMINSTANCEDATA_DTM_" + item.DTMID + "/";
                string subset = item.Is2 ? item.DTMTypeInfo.Entry.Id.ToString().ToUpper() : DTMListItem.Fdt12Subset;
                Db.SetValue(inst + "FORMATID", item.Is2 ? subset : Guid.Empty.ToString());
                Db.SetValue(inst + "DATA_" + subset, item.Dtm.Save());
                Db.SetValue(inst + "DESCRIPTOR_" + subset, "");
            }
            var prj = new ProjectEngineeringData();
            foreach (TopologyNode n in m_Topology.Nodes.Values)
            {
                var t = new TopologyNodeEngineeringData(n.Id) { Type = TopologyNodeType.Default };
                if (n.Parent != null) { t.ParentNodes.Add(n.Parent); t.ChannelIDs.Add(n.Channel); t.ChannelLabels.Add(n.Channel); } else prj.RootNodes.Add(n.Id);
                t.ChildNodes.AddRange(m_Topology.Nodes.Values.Where(c => c.Parent == n.Id).Select(c => c.Id));
                Db.SetValue("TopologyTable/TOPOLOGY_" + n.Id + "/ENGINEERINGDATA", t.Serialize());
            }
            Db.SetValue("ENGINEERINGDATA", prj.Serialize());
        }

        public void ChangeCulture(CultureInfo culture) { }

        public void DisposeRequest(bool force)
        {
            // Disposing the project releases its DTMs and takes them out of the project.
            foreach (DTMListItem item in m_DTMs.ToList()) { item.Release(); m_DTMs.Drop(item); }
        }
    }

    internal class DTMList : IDTMList
    {
        private readonly FrameProject m_Project;
        private readonly List<DTMListItem> m_Items = new List<DTMListItem>();
        internal DTMList(FrameProject p) { m_Project = p; }
        public DTMEvents Events { get; } = new DTMEvents();
        public IDTMListItem this[string dtmId] { get { return m_Items.First(i => i.DTMID == dtmId); } }
        public bool Contains(string dtmId) { return m_Items.Any(i => i.DTMID == dtmId); }
        internal void Add(DTMListItem item) { m_Items.Add(item); }
        internal void Drop(DTMListItem item) { m_Items.Remove(item); m_Project.Topo.Nodes.Remove(item.DTMID); }
        public IEnumerator<IDTMListItem> GetEnumerator() { return m_Items.Cast<IDTMListItem>().ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        private IDTMListItem New(TypeInfoProvider typeInfo, byte[] data)
        {
            if (typeInfo == null || !System.IO.File.Exists(typeInfo.Entry.DTM.AssemblyPath)) throw new DTMNotInstalledException(typeInfo?.Name);
            var item = new DTMListItem(m_Project, "{" + Guid.NewGuid().ToString().ToUpper() + "}", typeInfo, data, null, null);
            m_Items.Add(item);
            return item;
        }
        public IDTMListItem AddDtm(TypeInfoProvider typeInfo) { return New(typeInfo, null); }
        public IDTMListItem AddDtmWithData(Fdt12xTypeInfoProvider typeInfo, byte[] data) { return New(typeInfo, data); }
        public IDTMListItem AddDtmWithData(Fdt2TypeInfoProvider typeInfo, Guid formatId, List<DataSubsetProvider> subsets) { return New(typeInfo, subsets.Select(s => s.Data).FirstOrDefault()); }

        public void RemoveDTM(string dtmId, bool force)
        {
            DTMListItem item = m_Items.FirstOrDefault(i => i.DTMID == dtmId);
            if (item == null) { if (force) return; throw new DTMException("DTM " + dtmId + " not in project"); }
            item.Release();
            m_Items.Remove(item);
            m_Project.Topo.Nodes.Remove(dtmId);
            Events.Removed(dtmId);
        }

        public void DisposeDTM(string dtmId, bool force)
        {
            m_Items.FirstOrDefault(i => i.DTMID == dtmId)?.Release();
        }
    }

    internal class TopologyNode : ITopologyNode
    {
        internal TopologyNode(string id, string parent, string channel) { Id = id; Parent = parent; Channel = channel; }
        public string Id { get; private set; }
        internal string Parent, Channel;
        public string GetCommChannelID(string parentNodeId) { return parentNodeId == Parent ? Channel : null; }
    }

    internal class Topology : ITopology, ITopologyNodeCollection
    {
        private readonly FrameProject m_Project;
        internal readonly Dictionary<string, TopologyNode> Nodes = new Dictionary<string, TopologyNode>();
        internal Topology(FrameProject p) { m_Project = p; }
        public TopologyEvents Events { get; } = new TopologyEvents();
        public ITopologyNodeCollection AllNodes { get { return this; } }
        public bool Contains(string nodeId) { return Nodes.ContainsKey(nodeId); }
        public ITopologyNode this[string nodeId] { get { return Nodes[nodeId]; } }
        public IEnumerator<ITopologyNode> GetEnumerator() { return Nodes.Values.Cast<ITopologyNode>().ToList().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }

        /// <summary>Places a DTM under a channel of its parent; with validate the protocols must fit.</summary>
        public ITopologyNode AddDTM(string dtmId, string parentDtmId, string channelId, bool validate)
        {
            if (!m_Project.DTMs.Contains(dtmId)) throw new DTMException("DTM " + dtmId + " not in project");
            if (parentDtmId != null)
            {
                var parent = (DTMListItem)m_Project.DTMs[parentDtmId];
                var child = (DTMListItem)m_Project.DTMs[dtmId];
                if (!parent.Type.Channels.Contains(channelId)) throw new DTMException("Channel " + channelId + " not found");
                if (validate && child.Type.Protocol != parent.Type.Protocol) throw new DTMException("Protocol of " + child.DTMTypeInfo.Name + " does not fit channel " + channelId);
            }
            var node = new TopologyNode(dtmId, parentDtmId, channelId);
            Nodes[dtmId] = node;
            Events.Added(dtmId, parentDtmId);
            return node;
        }

        public void RemoveDTM(string dtmId, string parentDtmId, bool removeFromProject)
        {
            if (Nodes.Values.Any(n => n.Parent == dtmId)) throw new DTMException("DTM " + dtmId + " has children");
            Nodes.Remove(dtmId);
        }

        internal DTMListItem ParentOf(string dtmId)
        {
            TopologyNode n;
            return Nodes.TryGetValue(dtmId, out n) && n.Parent != null && m_Project.DTMs.Contains(n.Parent) ? (DTMListItem)m_Project.DTMs[n.Parent] : null;
        }
        internal string ChannelOf(string dtmId) { TopologyNode n; return Nodes.TryGetValue(dtmId, out n) ? n.Channel : null; }

        /// <summary>Puts a placed DTM under another parent's channel (the protocols must fit) and tells of the move.</summary>
        internal bool Move(string dtmId, string parentDtmId, string channelId)
        {
            TopologyNode n;
            if (!Nodes.TryGetValue(dtmId, out n) || n.Parent == null || !m_Project.DTMs.Contains(parentDtmId)) return false;
            var parent = (DTMListItem)m_Project.DTMs[parentDtmId];
            if (!parent.Type.Channels.Contains(channelId) || ((DTMListItem)m_Project.DTMs[dtmId]).Type.Protocol != parent.Type.Protocol) return false;
            string fromParent = n.Parent, fromChannel = n.Channel;
            n.Parent = parentDtmId; n.Channel = channelId;
            Events.Moved(dtmId, fromParent, fromChannel, parentDtmId, channelId);
            return true;
        }
    }
}
