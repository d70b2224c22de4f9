// Stands in for the OEMFDTContainer runtime: the DTM catalogue (IDTMCatalog, OEMFDTContainer.Runtime.DTMCatalogData)
// and the type information of a device type (TypeInfoProvider). The catalogue finds installed DTMs by scanning
// the DTM folders: "DTMs" beside this assembly and every folder named under HKLM\SOFTWARE\FDT\DTMFolders.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using OEMFDTContainer.Runtime.Callbacks;
using OEMFDTContainer.Runtime.DTMCatalogData;
using OEMFDTContainer.Runtime.Hosting;

namespace OEMFDTContainer.Runtime.DTMCatalogData
{
    public class DTMEntry
    {
        public string ProgId { get; set; }
        public string DtmRootPath { get; set; }
        public string Version { get; set; }
        public string Date { get; set; }
        public string FdtXml { get; set; }
        internal string AssemblyPath; internal string TypeName;
    }
    public class VendorEntry { public string Name { get; set; } }
    public class ProtocolEntry { public Guid ProtocolId { get; set; } public string Name { get; set; } }
    public class DataSetFormatEntry { public Guid Id { get; set; } public string Description { get; set; } }
    public class SupportedDataSetFormatEntry { public Guid ID { get; set; } public string Description { get; set; } public string SupportLevel { get; set; } }
    public class HelpInfo { public string Label, Help, LCID, FileUrl, Parameters; }
    public class ProtocolIdEntry { public string Value; }
    public class DeviceIdentificationEntry { public ProtocolIdEntry ProtocolID; public string FDTXmlType, FdtXml; }
    public class DeviceClassificationEntry { public string Classification { get; set; } public string Domain { get; set; } public DeviceTypeInfoEntry[] DeviceTypes { get; set; } }

    public class CustomAttributeCollection
    {
        private readonly Dictionary<string, string> m_Items = new Dictionary<string, string>();
        public void Add(string key, string value, bool overwrite) { if (overwrite || !m_Items.ContainsKey(key)) m_Items[key] = value; }
        public string this[string key] { get { string v; m_Items.TryGetValue(key, out v); return v; } }
        public override string ToString() { return string.Join(";", m_Items.Select(i => i.Key + "=" + i.Value)); }
        internal void Load(string text) { foreach (string[] i in text.Split(';').Where(i => i.Length > 0).Select(i => i.Split(new[] { '=' }, 2))) Add(i[0], i[1], true); }
    }

    public class DeviceTypeInfoEntry
    {
        public Guid Id { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public string Date { get; set; }
        public string FDTXml { get; set; }
        public Version FdtVersion { get; set; }
        public VendorEntry Vendor { get; set; }
        public DTMEntry DTM { get; set; }
        public Icon DeviceIcon { get; set; }
        public ProtocolEntry[] SupportedProtocols { get; set; }
        public ProtocolEntry[] RequiredProtocols { get; set; }
        public DataSetFormatEntry CurrentDataSetFormatInfo { get; set; }
        public SupportedDataSetFormatEntry[] SupportedDataSetFormatInfos { get; set; }
        public DeviceClassificationEntry[] Classifications { get; set; }
        public HelpInfo[] HelpInfos { get; set; }
        public DeviceIdentificationEntry[] DeviceIdentifications { get; set; }
        public CustomAttributeCollection CustomAttributes { get; } = new CustomAttributeCollection();
        internal int Index; internal DtmDeviceType Source;
    }

    public class DTMTypeEntry
    {
        public DTMEntry DTM { get; set; }
        public DeviceTypeInfoEntry[] DeviceTypes { get; set; }
    }
}

namespace OEMFDTContainer.Runtime
{
    public delegate void DTMCatalogUpdatedEventHandler(object sender, string resultMessage);

    public class DTMCatalogEvents
    {
        public event DTMCatalogUpdatedEventHandler Updated;
        public event ProgressEventHandler Progress;
        internal void OnUpdated(object s, string m) { Updated?.Invoke(s, m); }
        internal void OnProgress(object s, int p, string m) { Progress?.Invoke(s, new ProgressEventArgs(p, m)); }
    }

    public interface IDTMCatalog : IDisposable
    {
        DTMCatalogEvents Events { get; }
        bool DTMInstallationChanged { get; }
        void Update();
        void StopUpdate();
        void Save();
        DTMTypeEntry[] DTMTypeQuery(string progId, string deviceType);
        Fdt.Dtm.DeviceIdentInfo[] DeviceIdentInfoByProtocolQuery(Guid deviceTypeId, Fdt.BusCategory busCategory);
    }

    internal class DTMCatalog : IDTMCatalog
    {
        private readonly IEnvironment m_Env;
        private List<DTMTypeEntry> m_Entries = new List<DTMTypeEntry>();
        private volatile bool m_Stop;
        public DTMCatalogEvents Events { get; } = new DTMCatalogEvents();

        static DTMCatalog()
        {
            // a DTM loaded from its folder binds to the runtime and FDT assemblies already loaded
            AppDomain.CurrentDomain.AssemblyResolve += (s, e) => AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(a => a.FullName == e.Name);
        }

        internal DTMCatalog(IEnvironment env)
        {
            m_Env = env;
            byte[] saved = env?.Database?.LoadCatalogue();
            if (saved != null)
                m_Entries = Encoding.UTF8.GetString(saved).Split('\n').Where(l => l.Length > 0).Select(l => l.Split('|'))
                    .Where(p => p.Length > 2 && File.Exists(p[0])).Select(p => Restore(CreateEntry(p[0], p[1]), p)).Where(e => e != null).ToList();
        }

        /// <summary>Installed DTM classes: (assembly path, type name) of each IHostedDtm in the DTM folders.</summary>
        internal static List<string[]> FindInstalled()
        {
            var folders = new List<string> { Path.Combine(Path.GetDirectoryName(typeof(DTMCatalog).Assembly.Location), "DTMs") };
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\FDT\DTMFolders"))
                if (key != null) folders.AddRange(key.GetValueNames().Select(n => Convert.ToString(key.GetValue(n))));
            var found = new List<string[]>();
            foreach (string folder in folders.Where(Directory.Exists).Select(Path.GetFullPath).Distinct())
                foreach (string file in Directory.GetFiles(folder, "*.dll"))
                {
                    try
                    {
                        foreach (Type t in Assembly.LoadFrom(file).GetExportedTypes())
                            if (typeof(IHostedDtm).IsAssignableFrom(t) && !t.IsAbstract && t.GetConstructor(Type.EmptyTypes) != null)
                                found.Add(new[] { file, t.FullName });
                    }
                    catch (BadImageFormatException) { }
                }
            return found;
        }

        internal static Type GetDtmClass(DTMEntry dtm) { return Assembly.LoadFrom(dtm.AssemblyPath).GetType(dtm.TypeName, true); }

        private static DTMTypeEntry CreateEntry(string file, string typename)
        {
            var dtm = new DTMEntry { AssemblyPath = file, TypeName = typename, Date = File.GetLastWriteTime(file).ToString("yyyy-MM-dd") };
            Type t = GetDtmClass(dtm);
            bool fdt2 = typeof(Fdt.Dtm.IDtm).IsAssignableFrom(t);
            dtm.ProgId = fdt2 ? "" : t.FullName;
            dtm.DtmRootPath = fdt2 ? Path.GetDirectoryName(file) + "\\" + t.FullName : "";
            dtm.Version = t.Assembly.GetName().Version.ToString();
            DtmDeviceType[] types;
            using (var inst = (IHostedDtm)Activator.CreateInstance(t)) types = inst.DeviceTypes;
            var entries = new List<DeviceTypeInfoEntry>();
            for (int i = 0; i < types.Length; i++)
            {
                DtmDeviceType dt = types[i];
                var prot = new[] { new ProtocolEntry { ProtocolId = dt.Protocol, Name = dt.ProtocolName } };
                string xml = "<DTMDeviceTypes><DtmDeviceType name=\"" + dt.Name + "\"><DeviceTypeInformation deviceTypeInformation=\"" + dt.Description + "\" vendor=\"" + dt.Vendor + "\" version=\"" + dt.Version + "\"/></DtmDeviceType></DTMDeviceTypes>";
                entries.Add(new DeviceTypeInfoEntry
                {
                    Id = dt.Id, Name = dt.Name, Version = dt.Version, Date = dtm.Date, FDTXml = xml, Index = i, Source = dt,
                    FdtVersion = fdt2 ? new Version(2, 0, 0, 0) : new Version(1, 2, 1, 0), Vendor = new VendorEntry { Name = dt.Vendor }, DTM = dtm,
                    SupportedProtocols = dt.IsCommunication ? prot : new ProtocolEntry[0], RequiredProtocols = dt.IsCommunication ? new ProtocolEntry[0] : prot,
                    SupportedDataSetFormatInfos = new SupportedDataSetFormatEntry[0], Classifications = new DeviceClassificationEntry[0], HelpInfos = new HelpInfo[0],
                    DeviceIdentifications = new[] { new DeviceIdentificationEntry { ProtocolID = new ProtocolIdEntry { Value = dt.Protocol.ToString() }, FDTXmlType = "", FdtXml = "" } },
                });
            }
            dtm.FdtXml = string.Concat(entries.Select(e => e.FDTXml));
            return new DTMTypeEntry { DTM = dtm, DeviceTypes = entries.ToArray() };
        }

        // the custom attributes of each device type are kept in the catalogue file after "path|type"; a line without them is outdated
        private static DTMTypeEntry Restore(DTMTypeEntry e, string[] saved)
        {
            for (int i = 0; i < e.DeviceTypes.Length && i + 2 < saved.Length; i++) e.DeviceTypes[i].CustomAttributes.Load(saved[i + 2]);
            return e;
        }

        private static string Signature(IEnumerable<DTMEntry> dtms) { return string.Join("\n", dtms.Select(d => d.AssemblyPath + "|" + d.TypeName).OrderBy(s => s)); }

        public bool DTMInstallationChanged
        {
            get { return Signature(m_Entries.Select(e => e.DTM)) != string.Join("\n", FindInstalled().Select(p => p[0] + "|" + p[1]).OrderBy(s => s)); }
        }

        public void Update()
        {
            m_Stop = false;
            new Thread(() =>
            {
                var installed = FindInstalled();
                var entries = new List<DTMTypeEntry>();
                for (int i = 0; i < installed.Count && !m_Stop; i++)
                {
                    Events.OnProgress(this, i * 100 / installed.Count, installed[i][1]);
                    try { entries.Add(CreateEntry(installed[i][0], installed[i][1])); } catch (Exception) { }
                }
                if (m_Stop) return;
                m_Entries = entries;
                Events.OnProgress(this, 100, "");
                Events.OnUpdated(this, entries.Count + " DTMs");
            }) { IsBackground = true }.Start();
        }

        public void StopUpdate() { m_Stop = true; }

        public void Save()
        {
            m_Env?.Database?.SaveCatalogue(Encoding.UTF8.GetBytes(string.Join("\n", m_Entries.Select(e => e.DTM.AssemblyPath + "|" + e.DTM.TypeName + string.Concat(e.DeviceTypes.Select(d => "|" + d.CustomAttributes))))));
        }

        public DTMTypeEntry[] DTMTypeQuery(string progId, string deviceType)
        {
            return m_Entries.Where(e => (progId == "" || e.DTM.ProgId == progId) && (deviceType == "" || e.DeviceTypes.Any(d => d.Name == deviceType))).ToArray();
        }

        internal static DeviceTypeInfoEntry LoadEntry(string file, string typename, Guid deviceTypeId)
        {
            return File.Exists(file) ? CreateEntry(file, typename).DeviceTypes.FirstOrDefault(d => d.Id == deviceTypeId) : null;
        }

        internal DeviceTypeInfoEntry Find(Guid deviceTypeId) { return m_Entries.SelectMany(e => e.DeviceTypes).FirstOrDefault(d => d.Id == deviceTypeId); }

        public Fdt.Dtm.DeviceIdentInfo[] DeviceIdentInfoByProtocolQuery(Guid deviceTypeId, Fdt.BusCategory busCategory)
        {
            DeviceTypeInfoEntry d = Find(deviceTypeId);
            if (d == null || d.Source.Protocol != busCategory.ProtocolId) return null;
            Func<string, Fdt.Dtm.DeviceIdentValue<string>> v = s => new Fdt.Dtm.DeviceIdentValue<string> { Value = s };
            return new[] { new Fdt.Dtm.DeviceIdentInfo { SupportLevel = Fdt.Dtm.DeviceSupportLevel.SpecificSupport, DeviceTypeId = v(d.Source.DeviceTypeId ?? d.Name), ManufacturerId = v(d.Vendor.Name), SoftwareRevision = v(d.Version) } };
        }

        public void Dispose() { m_Stop = true; }
    }

    public enum FDTVersion { FdtVersion12 = 120, FdtVersion121 = 121, FdtVersion2 = 200 }
    public enum DTMDeviceState { Disconnected, Connected }

    public class DeviceBitmapCollection
    {
        public Bitmap GetBitmap(DTMDeviceState state) { return new Bitmap(16, 16); }
    }

    public class Fdt12XDeviceTypeVariant { public string Variant, VariantInfo, OrderCode; }
    public class Fdt2TypeInfo { public string Descriptor { get; set; } }

    /// <summary>Type information of one device type of an installed DTM.</summary>
    public abstract class TypeInfoProvider
    {
        internal DeviceTypeInfoEntry Entry;
        public string Name { get { return Entry.Name; } }
        public string Vendor { get { return Entry.Vendor.Name; } }
        public string Version { get { return Entry.Version; } }
        public FDTVersion SupportedFDTVersion { get { return Entry.FdtVersion.Major >= 2 ? FDTVersion.FdtVersion2 : FDTVersion.FdtVersion121; } }

        public static TypeInfoProvider Create(DeviceTypeInfoEntry entry)
        {
            TypeInfoProvider p = entry.FdtVersion.Major >= 2 ? (TypeInfoProvider)new Fdt2TypeInfoProvider() : new Fdt12xTypeInfoProvider();
            p.Entry = entry;
            return p;
        }
    }

    public class Fdt12xTypeInfoProvider : TypeInfoProvider
    {
        public DeviceBitmapCollection DeviceBitmaps { get; } = new DeviceBitmapCollection();
        public Fdt12XDeviceTypeVariant[] Fdt12XDeviceTypeVariants { get { return new Fdt12XDeviceTypeVariant[0]; } }
    }

    public class Fdt2TypeInfoProvider : TypeInfoProvider
    {
        public Fdt2TypeInfo Fdt2TypeInfo { get { return new Fdt2TypeInfo { Descriptor = Entry.Source.Description }; } }
    }
}
