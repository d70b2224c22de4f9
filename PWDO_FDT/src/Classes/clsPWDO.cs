using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Xml;
using Fdt.Dtm.Functions;
using Jigfdt.Fdt100;
using Microsoft.Win32;
using OEMFDTContainer.Runtime;
using OEMFDTContainer.Runtime.Callbacks;
using OEMFDTContainer.Runtime.Data;
using OEMFDTContainer.Runtime.DTMCatalogData;
using OEMFDTContainer.Runtime.Exceptions;
using PWDO_FDT.Classes.Helpers;
using PWDO_FDT.Controls;
using PWID.Classes;
using PWID.EventArgs;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;
using PWUtil5.Resources;
using DTMDialog = OEMFDTContainer.Runtime.Callbacks.DTMDialog;

namespace PWDO_FDT.Classes {
    /// <summary>
    /// Plug-in object the host application loads as its device component. It owns the FDT runtime
    /// frame, the driver catalogue and the one frame project that backs every device and channel
    /// node. It also serves as the FDT environment (windows, dialogs, logging) the runtime calls
    /// back into.
    /// </summary>
    public class clsPWDO : clsPWBase, IDTMCallbackInterceptor, IQuaneVelDeviceInt, IQuaneVelDescriptor, IEnvironment, ILogEventListener, IEnvironmentGui {

        #region enumeration and delegates

        /// <summary>
        /// Signature matching CCNewFrameProject, so that method can be invoked through a delegate
        /// with the same boolean first-create flag.
        /// </summary>
        private delegate void DelegateCCNewFrameProject(bool initialflag);
        private delegate void DelegateOnCreateNode(IQuaneVelProjectNode node, bool success);
        private delegate void DelegateOnDeleteNode(IQuaneVelProjectNode node, bool success);
        private delegate void DelegateOnGetCatalogueNodes();
        #endregion

        #region defines

        /// <summary>
        /// Field names of the legacy node record. ActionCreatePersistentObjectFromPW4Data reads
        /// them with PWDataReader and writes them again with PWDataWriter under the same names, so
        /// renaming one changes both the format it accepts and the format it stores.
        /// </summary>
        private const string CPROJNODE_PW4_ID = "Id";
        private const string CPROJNODE_PW4_TYPE = "NodeType";
        private const string CPROJNODE_PW4_CREATIONDATE = "CreationDate";
        private const string CPROJNODE_PW4_CHANGEDATE = "ChangeDate";
        private const string CPROJNODE_PW4_CAPTION = "Caption";
        private const string CPROJNODE_PW4_TAGNAME = "Tagname";
        private const string CPROJNODE_PW4_ADDRESS = "Address";
        private const string CPROJNODE_PW4_COMMENT = "Comment";
        /// <summary>
        /// Base names of numbered pairs. The importer appends 1, 2, 3 and so on, so the stored
        /// fields are DataId1/Data1, DataId2/Data2, up to the first empty DataId.
        /// </summary>
        private const string CPROJNODE_PW4_DATAID = "DataId";
        private const string CPROJNODE_PW4_DATA = "Data";
        private const string CPROJNODE_PW4_VENDOR = "Vendor";
        private const string CPROJNODE_PW4_CLASSNAME = "Classname";
        private const string CPROJNODE_PW4_NAME = "Name";
        private const string CPROJNODE_PW4_SINGLECHANNEL = "SingleChannel";
        /// <summary>
        /// Key of the byte stream that holds the legacy DTM instance data. The importer copies it
        /// into the DTM table item that CreateNode reads for an FDT 1.2 paste.
        /// </summary>
        private const string CPROJNODE_PW4_DTM_DATASTREAM = "DtmDataStream";
        /// <summary>
        /// Node type markers. NODE marks a device and is also the default when a legacy record has
        /// no type. Any other type text is stored as CHANNEL, and ActionCreateNodeFromBlob tests an
        /// item's Value against NODE to choose between device and channel.
        /// </summary>
        private const string CNODETYPE_PW4_NODE = "NODE";
        private const string CNODETYPE_PW4_CHANNEL = "CHANNEL";
        /// <summary>
        /// Milliseconds that Monitor.TryEnter waits for m_ActionLockObject. If another action still
        /// holds the lock after 5 s, the new one fails with QuaneVelExceptionFunctionAlreadyRunning
        /// instead of queueing.
        /// </summary>
        private const int CLOCKTIMEOUT = 5000;
        #endregion

        #region private member

        /// <summary>
        /// Custom-attribute key under which FillCatalogueEntries stores each catalogue id.
        /// ActionCreateCatalogueNodeFromBlob reads the same key back, so both places must use this
        /// one value.
        /// </summary>
        private string CCUSTATTR_CATID = "CATID";
        /// <summary>
        /// Subscriber lists behind the explicit IQuaneVelDeviceInt events. The add and remove
        /// accessors change them under a lock on this instance, and OnCreatedNode, OnDeleteNode and
        /// OnMoveNode copy them into a local before invoking.
        /// </summary>
        private EventHandler<QuaneVelEventProjectNodeArgs> m_CreatedNodeEvent = null;
        private EventHandler<QuaneVelEventProjectNodeArgs> m_DeletedNodeEvent = null;
        private EventHandler<QuaneVelEventActionMoveProjectNodeArgs> m_MovedNodeEvent = null;
        /// <summary>
        /// Catalogue built by FillCatalogueEntries. Each rebuild creates a new list, so a read-only
        /// wrapper handed out earlier keeps showing the older list it was made from.
        /// </summary>
        private List<IQuaneVelCatalogueNode> m_CatNodeCol = null;
        /// <summary>
        /// One clsDtmBehavior per driver key, created on demand by GetDtmBehavior. The dictionary
        /// object itself is the lock for lookups and inserts.
        /// </summary>
        private Dictionary<string, clsDtmBehavior> m_DtmBehaviorCol = null;
        /// <summary>
        /// Translatable labels keyed by label key. Classification keys are stored lower-cased. The
        /// dictionary is filled in ActionInitialise with default texts, and SetLanguage replaces
        /// each Label from the language file.
        /// </summary>
        private Dictionary<string, clsLabel> m_LabelCol = null;
        /// <summary>
        /// Channel display settings read from the local-machine registry in ActionInitialise. They
        /// stay false unless the registry value is YES in any letter case.
        /// </summary>
        private bool m_ChannelVisibleOnCreation = false;
        private bool m_DisplaySingleChannel = false;
        /// <summary>
        /// Language object for the PWFDTLNG strings. Its SelectedLCID is the culture that
        /// CCNewFrameProject applies to a newly opened or created frame project, and it is also the
        /// value of the Language property.
        /// </summary>
        private clsLanguage m_MainLanguage = null;
        /// <summary>
        /// System information from the UI kernel. It supplies the FDT XML schema path patched into
        /// the runtime configuration and the common settings path used for the catalogue file.
        /// </summary>
        private IQuaneVelSystemInformation m_QuaneVel = null;
        /// <summary>
        /// UI kernel used to show windows, modal dialogs and message boxes on behalf of the DTMs.
        /// It is set in ActionInitialise from the kernel's UserInterface.
        /// </summary>
        private IQuaneVelUIKernel m_PWPOUiKernel = null;
        /// <summary>
        /// Host kernel passed to BeginInitialise. Its Project is searched for the node whose id
        /// equals a DTM id, and its Catalogue, Database, ErrorHandler and Log are used throughout
        /// the class.
        /// </summary>
        private IQuaneVelKernel m_PWBO = null;
        /// <summary>
        /// Host persistent item that backs the frame project. It is set in
        /// Database_AddPersistentObject and handed to the database adapter in CCNewFrameProject
        /// before a project is opened or created.
        /// </summary>
        private IQuaneVelPersistentDataItem m_PersistentDataItem = null;
        /// <summary>
        /// FDT runtime frame. It stays null when it is not started or when starting fails;
        /// CCNewFrameProject and TerminateCommonComponent test it for null before using it.
        /// </summary>
        private IRuntimeFrame m_CCRuntimeFrame = null;
        /// <summary>
        /// Driver catalogue opened in database-only mode. FillCatalogueEntries and
        /// ActionCreateCatalogueNodeFromBlob query its device types, and CatalogueUpdateRequired
        /// reads its installation-changed flag.
        /// </summary>
        private IDTMCatalog m_CCDtmCatalog = null;
        /// <summary>
        /// Cache of device type entries keyed by their CATID attribute.
        /// ActionCreateCatalogueNodeFromBlob fills it once, and the dictionary is also used as the
        /// lock around that fill.
        /// </summary>
        private Dictionary<string, DeviceTypeInfoEntry> m_CCDeviceTypeCol = null;
        /// <summary>
        /// Database adapter that the runtime reaches through IEnvironment.Database. It is built
        /// with the path of PWFDTCONTAINER.CAT under the common settings path and receives the
        /// current persistent item before each project open or create.
        /// </summary>
        private DbAdapter.DBAdapter2 m_CCDbAdapter = null;
        /// <summary>
        /// The single frame project that holds every DTM. CCNewFrameProject subscribes all DTM and
        /// topology handlers to it, and CCCloseFrameProject removes those same subscriptions before
        /// the reference is dropped.
        /// </summary>
        private IFrameProject m_CCFrameProject = null;
        /// <summary>
        /// Set while this class itself adds a DTM to the topology. The NodeAdded handler skips
        /// implicit node creation while it is true, so the same node is not added twice.
        /// </summary>
        private bool m_TopologyAddActive = false;
        /// <summary>
        /// Set while ActionDeleteNode removes a DTM. The DTMRemoved handler then does nothing,
        /// because the delete action is already tearing the nodes down.
        /// </summary>
        private bool m_TopologyRemoveActive = false;
        /// <summary>
        /// Set during SaveFrameProject so that parameter-changed events raised by the save itself
        /// are not forwarded to the project nodes.
        /// </summary>
        private bool m_FrameProjectSaveActive = false;
        /// <summary>
        /// Wrapper object per DTM id, returned to the runtime by GetEnvironment. The dictionary
        /// itself serves as the lock, and ActionDeleteNode removes a device's entry once its DTM
        /// has been removed.
        /// </summary>
        private Dictionary<string, clsFDTContainer> m_FDTContainerList = null;
        private IDTMStatemachineManipulator m_StateMachine = null;
        /// <summary>
        /// Created on first use through the XmlTransformer property, which passes this instance to
        /// the constructor.
        /// </summary>
        private clsXmlTransformer m_XmlTransformer = null;
        /// <summary>
        /// Incremented each time a dialog, message box or error is shown to the user. CreateNode
        /// compares it before and after, and a null result after a dialog counts as a user cancel.
        /// </summary>
        private int m_DialogTriggerCount = 0;
        /// <summary>
        /// Callbacks for UI functions that fail to close, keyed "&lt;dtmId&gt;_&lt;functionId&gt;".
        /// NotifyUiFunctionFailedToClose looks them up under m_LockObject and then calls the
        /// callback outside that lock.
        /// </summary>
        private Dictionary<string, Func<bool, bool>> m_UICloseFailCallbackList = null;
        /// <summary>
        /// Guards m_UICloseFailCallbackList and the lazy creation of m_XmlTransformer.
        /// </summary>
        private Object m_LockObject = new Object();
        /// <summary>
        /// Serialises the structural actions: create, delete, destroy, exchange and legacy import.
        /// Move, language and register actions do not take it.
        /// </summary>
        private Object m_ActionLockObject = new Object();
        /// <summary>
        /// Name of the action holding m_ActionLockObject. A caller that times out gets it in its
        /// error text.
        /// </summary>
        private string m_LockedAction = "";
        /// <summary>
        /// Id of the node being deleted, non-empty only inside ActionDeleteNode. While set,
        /// parameter-changed events are dropped.
        /// </summary>
        private string m_RemoveId = "";
        /// <summary>
        /// Id of the device that a node is being created under, exposed through
        /// CurrentCreationParent. CreateNode sets it and always resets it to "" on exit, also when
        /// it throws.
        /// </summary>
        private string m_CurrentCreationParent = "";
        #endregion

        #region construction

        /// <summary>
        /// Only the callback list is built here. Every other collection is created in
        /// ActionInitialise, so members used before initialisation see null.
        /// </summary>
        public clsPWDO() {
            // Because this list exists from construction, AddUICloseFailCallback,
            // RemoveUICloseFailCallback and NotifyUiFunctionFailedToClose work even before
            // ActionInitialise has run.
            m_UICloseFailCallbackList = new Dictionary<string, Func<bool, bool>>();
        }

        /// <summary>
        /// Drops references only. The runtime frame, catalogue and database adapter are released in
        /// TerminateCommonComponent, not here.
        /// </summary>
        protected override Boolean Dispose(Boolean disposing) {
            // Returns false only when clearing the references throws; the exception is shown
            // through PWDebug and not passed on.
            Boolean success = false;

            try {
                PWDebug.TraceIn();

                // After these assignments, the PWBO and PWPOUiKernel properties return null, so
                // code that runs later and relies on them must not be reached.
                m_CatNodeCol = null;
                m_CCRuntimeFrame = null;
                m_CCDeviceTypeCol = null;
                m_CCFrameProject = null;
                m_DtmBehaviorCol = null;
                m_PWPOUiKernel = null;
                m_PWBO = null;
                m_LabelCol = null;

                success = true;

                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
            return success;
        }

        #endregion

        #region internal properties

        /// <summary>
        /// Registers what to call when a DTM user-interface function fails to close. The key is
        /// "&lt;systemtag&gt;_&lt;functionid&gt;" and must match the
        /// "&lt;dtmId&gt;_&lt;FunctionId&gt;" key built in NotifyUiFunctionFailedToClose.
        /// Registering the same key again replaces the earlier callback.
        /// </summary>
        internal void AddUICloseFailCallback(string systemtag, string functionid, Func<bool, bool> failcallback) {
            string nkey;

            lock (m_LockObject) {
                nkey = systemtag + "_" + functionid;
                if (m_UICloseFailCallbackList.ContainsKey(nkey)) {
                    m_UICloseFailCallbackList.Remove(nkey);
                }
                m_UICloseFailCallbackList.Add(nkey, failcallback);
            }
        }

        /// <summary>
        /// Removing a key that is not registered does nothing.
        /// </summary>
        internal void RemoveUICloseFailCallback(string systemtag, string functionid) {
            string nkey;

            lock (m_LockObject) {
                nkey = systemtag + "_" + functionid;
                if (m_UICloseFailCallbackList.ContainsKey(nkey)) {
                    m_UICloseFailCallbackList.Remove(nkey);
                }
            }
        }

        /// <summary>
        /// The flag is cleared in finally, so a failing save never leaves parameter-changed
        /// forwarding switched off.
        /// </summary>
        internal void SaveFrameProject() {
            // Set before SaveProject is called, so DTMParameterChanged events raised while the
            // frame project writes itself are not forwarded to project nodes.
            m_FrameProjectSaveActive = true;
            try {
                try {
                    // The argument true is passed to the frame project's SaveProject unchanged.
                    // m_CCFrameProject must already exist; this method does not test it for null.
                    m_CCFrameProject.SaveProject(true);
                }
                catch (Exception e) {
                    throw e;
                }
            }
            finally {
                m_FrameProjectSaveActive = false;
            }
        }

        /// <summary>
        /// The container is looked up under the dictionary lock, but AddObserver is called after
        /// the lock is released, so the container's own work never runs while the dictionary lock
        /// is held. Returns false for an unknown DTM id.
        /// </summary>
        internal bool AddObserver(string id, object observer) {
            // Returns false when no wrapper is registered under the id, for example before the
            // runtime has asked GetEnvironment for that DTM.
            bool success = false;
            clsFDTContainer fC = null;

            lock (m_FDTContainerList) {
                if (m_FDTContainerList.ContainsKey(id)) {
                    fC = m_FDTContainerList[id];
                }
            }
            if (fC != null) {
                // The wrapper receives the same DTM id along with the observer and decides the
                // result itself.
                success = fC.AddObserver(id, observer);
            }
            return success;
        }

        /// <summary>
        /// Same locking pattern as AddObserver. Returns false for an unknown DTM id.
        /// </summary>
        internal bool DeleteObserver(string id, object observer) {
            bool success = false;
            clsFDTContainer fC = null;

            lock (m_FDTContainerList) {
                if (m_FDTContainerList.ContainsKey(id)) {
                    fC = m_FDTContainerList[id];
                }
            }
            if (fC != null) {
                success = fC.DeleteObserver(id, observer);
            }
            return success;
        }

        /// <summary>
        /// The prefix is applied first and then the optional lower-casing. Example:
        /// GetLabel("Flow", true, "classificationId_") looks up "classificationid_flow", which
        /// matches the lower-cased keys added in ActionInitialise. An unknown key returns the
        /// unprefixed input key unchanged.
        /// </summary>
        internal string GetLabel(string key, bool lcaseflag = false, string prefix = "") {
            // m_LabelCol must exist, so this method works only after ActionInitialise has filled
            // the label dictionary.
            string retvalue = key;
            clsLabel lab = null;

            key = prefix + key;
            if (lcaseflag) {
                key = key.ToLower(CultureInfo.InvariantCulture);
            }
            // TryGetValue leaves lab null on a miss, so the fallback in retvalue stands.
            m_LabelCol.TryGetValue(key, out lab);
            if (lab != null) {
                retvalue = lab.Label;
            }

            return retvalue;
        }

        /// <summary>
        /// Rebuilds the catalogue from every device type of every installed DTM and gives each
        /// entry a unique id. A device type with an empty GUID gets a fresh id. When two DTMs
        /// report the same GUID, the first keeps it and the later one gets a fresh id, so ids stay
        /// unique within one run. On an exception the list built so far is returned.
        /// </summary>
        internal ReadOnlyCollection<IQuaneVelCatalogueNode> FillCatalogueEntries() {
            // Example: one DTM reporting two device types with GUIDs G1 and G2, plus a second DTM
            // also reporting G1, gives three catalogue nodes with ids "{G1}", "{G2}" and a fresh
            // id.
            try {
                PWDebug.TraceIn();

                DTMTypeEntry[] dtmentries;
                clsCatalogueNode catnode = null;
                // Holds only ids derived from device type GUIDs; ids freshly generated by clsGuid
                // are not added to it.
                List<String> catids = new List<string>();

                // An exception from this query happens before the list is replaced, so the
                // previous catalogue list, or the empty one from ActionInitialise, is what gets
                // returned.
                dtmentries = m_CCDtmCatalog.DTMTypeQuery("", "");
                PWDebug.ShowData(this, 2, "CATNODE ANZ = " + dtmentries.Length.ToString());
                // From here on an exception returns this new list holding only the entries added
                // so far.
                m_CatNodeCol = new List<IQuaneVelCatalogueNode>();
                for (int dti = 0; dti < dtmentries.Length; dti++) {
                    DTMTypeEntry dtmentry = dtmentries[dti];
                    for (int di = 0; di < dtmentry.DeviceTypes.Length; di++) {
                        DeviceTypeInfoEntry cnod = dtmentry.DeviceTypes[di];
                        string id;

                        if (cnod.Id == Guid.Empty) {
                            // A device type without a GUID still gets an entry, but its id is
                            // generated again on each rebuild, so a blob saved with the old id no
                            // longer finds it.
                            id = clsGuid.GetGuid(false);
                        } else {
                            // Example: a device type GUID becomes "{" + GUID in upper case + "}",
                            // the same brace form that clsGuid produces elsewhere in this class.
                            id = "{" + cnod.Id.ToString().ToUpper() + "}";
                            if (catids.Contains(id)) {
                                PWDebug.ShowData(this, 1, "CATNODE " + cnod.Name + " ID " + id + " already uses by other dtm");
                                id = clsGuid.GetGuid(false);
                            } else {
                                catids.Add(id);
                            }
                        }
                        PWDebug.ShowData(this, 2, "CATNODE = " + cnod.Name + " ID = " + id);
                        // The id is written into the device type's own attributes. This lets a
                        // catalogue node saved as a blob be matched back to this entry in
                        // ActionCreateCatalogueNodeFromBlob.
                        cnod.CustomAttributes.Add(CCUSTATTR_CATID, id, true);
                        // The catalogue node is built from this class, the device type entry and
                        // the chosen id.
                        catnode = new clsCatalogueNode(this, cnod, id);
                        m_CatNodeCol.Add(catnode);
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
            // The read-only wrapper reflects this list until the next call to FillCatalogueEntries
            // replaces m_CatNodeCol.
            return m_CatNodeCol.AsReadOnly();
        }

        /// <summary>
        /// One behaviour object per driver, created on first request and reused afterwards. The key
        /// is the ProgId. Drivers without one are keyed by their root path with '\' replaced by
        /// '_', e.g. "C:\Dtm\A" becomes "C:_Dtm_A".
        /// </summary>
        internal clsDtmBehavior GetDtmBehavior(IQuaneVelCatalogueNode catnode) {
            string nkey;
            clsDtmBehavior dtmBehavior = null;

            // The whole get-or-create step runs under the dictionary lock, so two threads asking
            // for the same driver receive the same object.
            lock (m_DtmBehaviorCol) {
                nkey = catnode.ProgId;
                if (string.IsNullOrEmpty(nkey)) {
                    nkey = catnode.DtmRootPath.Replace("\\", "_");
                }
                if (m_DtmBehaviorCol.ContainsKey(nkey)) {
                    dtmBehavior = m_DtmBehaviorCol[nkey];
                } else {
                    // The behaviour object is built from the key, the catalogue node's FDT device
                    // type and the host system information.
                    dtmBehavior = new clsDtmBehavior(nkey, catnode.FDTDeviceType, m_QuaneVel);
                    m_DtmBehaviorCol.Add(nkey, dtmBehavior);
                }
            }
            return dtmBehavior;
        }

        /// <summary>
        /// Empty except while CreateNode runs; then it holds the id of the device the new node goes
        /// under, which for a channel parent is the channel's owning device.
        /// </summary>
        internal string CurrentCreationParent {
            get {
                return m_CurrentCreationParent;
            }
        }

        internal IDTMCatalog CCDtmCatalog {
            get {
                return m_CCDtmCatalog;
            }
        }

        internal IQuaneVelUIKernel PWPOUiKernel {
            get {
                return m_PWPOUiKernel;
            }
        }
        internal IQuaneVelKernel PWBO {
            get {
                return m_PWBO;
            }
        }
        internal clsLanguage PWMainLanguage {
            get {
                return m_MainLanguage;
            }
        }

        /// <summary>
        /// Both flags are set only in ActionInitialise, from registry values, and do not change
        /// afterwards within this class.
        /// </summary>
        internal bool DisplaySingleChannel {
            get {
                return m_DisplaySingleChannel;
            }
        }

        internal bool ChannelVisibleOnCreation {
            get {
                return m_ChannelVisibleOnCreation;
            }
        }

        internal IQuaneVelPersistentDataItem PWPersistentData {
            get {
                return m_PersistentDataItem;
            }
        }

        /// <summary>
        /// Created lazily under m_LockObject, so concurrent first calls still get one shared
        /// instance.
        /// </summary>
        internal clsXmlTransformer XmlTransformer {
            get {
                lock (m_LockObject) {
                    if (m_XmlTransformer == null) {
                        m_XmlTransformer = new clsXmlTransformer(this);
                    }
                }

                // Returned outside the lock; once created, the field is not reset anywhere in this
                // class, so later reads see the same instance.
                return m_XmlTransformer;
            }
        }

        #endregion

        #region private common component


        /// <summary>
        /// Initialiserung "Common Component Runtime-Frame"
        /// </summary>
        /// <returns></returns>
        private bool InitializeCommonComponent() {
            // A DebugRuntimeFrame.dll.config beside the assembly wins over the embedded
            // configuration. Either way, the FDTXMLSchemas entry must exist, because its value is
            // overwritten with the host's schema path; without it initialisation fails.
            bool success = false;
            // Filled from the debug file or the embedded resource; stays empty when neither is
            // available, and success then stays false.
            string runtimeconf = "";
            string configfile;

            // Check existing debug configuration file in application path
            configfile = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "DebugRuntimeFrame.dll.config");
            // The debug file is read as text and only parsed by LoadXml below; malformed XML
            // throws out of this method into the exception handling of ActionInitialise.
            if (File.Exists(configfile)) {
                using (StreamReader sr = new StreamReader(configfile)) {
                    runtimeconf = sr.ReadToEnd();
                    sr.Close();
                }
                success = true;
                // The host error handler receives a note naming the configuration file, so the use
                // of the debug file is visible to the user.
                PWBO.ErrorHandler.BeginAdd(clsGuid.GetGuid(false), this, "CommonComponent uses configuration file <" + configfile + ">", null, null);
            } else {
                // Check embedded resource
                using (Stream sr = Assembly.GetExecutingAssembly().GetManifestResourceStream("PWDO_FDT.Resources.RuntimeFrame.dll.config")) {
                    if (sr != null) {
                        using (StreamReader srct = new StreamReader(sr)) {
                            runtimeconf = srct.ReadToEnd();
                        };
                        success = true;
                    }
                }
            }
            // success is reset here and only set again once the schema path entry has been
            // patched.
            if (success) {
                XmlDocument doc = null;
                XmlElement elem = null;

                // Initialisierung für Common Component
                success = false;
                doc = new XmlDocument();
                // LoadXml throws on invalid configuration text; the exception leaves this method
                // and becomes the result of ActionInitialise.
                doc.LoadXml(runtimeconf);

                // The XPath requires exactly configuration/appSettings/directorypaths/add with key
                // FDTXMLSchemas; an entry anywhere else is not found and initialisation fails.
                elem = doc.SelectSingleNode("/configuration/appSettings/directorypaths/add[@key=\"FDTXMLSchemas\"]") as System.Xml.XmlElement;
                if ((elem != null) && elem.HasAttribute("value")) {
                    // Example: whatever path the configuration held is replaced by
                    // m_QuaneVel.XMLSchemaPath, so the runtime always reads the schemas from the
                    // host's location.
                    elem.Attributes["value"].Value = m_QuaneVel.XMLSchemaPath;
                    success = true;
                }
                if (success) {
                    UserInformation ui = null;

                    // The patched document, not the original text, is passed to the factory, so
                    // the schema path change takes effect.
                    m_CCRuntimeFrame = RuntimeFactory.CreateRuntimeFrame(doc.InnerXml);
                    ui = new UserInformation();
                    // All runtime sessions use this fixed user name; only the role below changes
                    // with the host user.
                    ui.UserName = "QuaneVel";
                    // Host roles map one-to-one onto runtime roles. Any role not listed falls back
                    // to Administrator.
                    switch (m_PWBO.UserRole) {
                        case QuaneVelEnumUserRole.Administrator:
                            ui.UserRole = UserRoleEnum.Administrator;
                            break;
                        case QuaneVelEnumUserRole.Maintenance:
                            ui.UserRole = UserRoleEnum.Maintainer;
                            break;
                        case QuaneVelEnumUserRole.Operator:
                            ui.UserRole = UserRoleEnum.Worker;
                            break;
                        case QuaneVelEnumUserRole.Engineer:
                            ui.UserRole = UserRoleEnum.Project;
                            break;
                        case QuaneVelEnumUserRole.ProjectmanagerExtend:
                            ui.UserRole = UserRoleEnum.ProjectExtended;
                            break;
                        case QuaneVelEnumUserRole.Service:
                            ui.UserRole = UserRoleEnum.Service;
                            break;
                        default:
                            ui.UserRole = UserRoleEnum.Administrator;
                            break;
                    }
                    // The runtime is started in the Project operation phase, whatever the host
                    // user's role.
                    ui.OperationPhase = OperationPhaseEnum.Project;
                    try {
                        // This object is passed both as the environment and as the log listener,
                        // so runtime callbacks and log events arrive at the interface
                        // implementations further down.
                        m_CCRuntimeFrame.Start(this, ui, this);
                    }
                    catch (Exception ex) {
                        PWDebug.ShowException(ex, "Initialize CommonComponent");
                        success = false;
                    }
                }
            }
            if (success) {
                // Frame progress reports are subscribed here; RuntimeFrame_Progress receives them
                // without further handling.
                m_CCRuntimeFrame.Events.Progress += RuntimeFrame_Progress;

                // The catalogue is opened in database-only mode through this adapter, so the
                // adapter must exist before GetDTMCatalog is called.
                m_CCDbAdapter = new DbAdapter.DBAdapter2(m_PWBO, m_MainLanguage, m_QuaneVel.CommonAppSettingsPath + "PWFDTCONTAINER.CAT");
                // The catalogue is requested in database-only mode with this class passed in as
                // well, after the adapter exists.
                m_CCDtmCatalog = m_CCRuntimeFrame.GetDTMCatalog(DataAccessModeEnum.DatabaseOnly, this);
            }
            // On any failure everything created so far is released and the fields are nulled. The
            // rest of the class treats a null m_CCRuntimeFrame as "no FDT runtime".
            if (!success) {
                if (m_CCDtmCatalog != null) {
                    m_CCDtmCatalog.Dispose();
                }
                m_CCDtmCatalog = null;
                if (m_CCDbAdapter != null) {
                    m_CCDbAdapter.Dispose();
                    m_CCDbAdapter = null;
                }
                m_CCRuntimeFrame = null;
            }
            return success;
        }

        /// <summary>
        /// Neues Frame-Project anlegen/öffnen
        /// </summary>
        /// <param name="initialcreate"></param>
        private void CCNewFrameProject(bool initialcreate) {
            // Without a running runtime frame nothing happens, and m_CCFrameProject keeps whatever
            // it held.
            if (m_CCRuntimeFrame != null) {
                if (!initialcreate) {
                    // An empty persistent item has nothing to open, so even a reload after a
                    // database update creates a fresh project.
                    initialcreate = (m_PersistentDataItem.Items.Count == 0);
                }
                // The adapter must point at the current persistent item before OpenProject or
                // CreateProject is called below.
                m_CCDbAdapter.SetPersistentDataItem(m_PersistentDataItem);
                // Closing first detaches the event handlers from the old project before the field
                // is overwritten.
                CCCloseFrameProject();
                m_CCFrameProject = null;
                if (!initialcreate) {
                    UserInformation[] modules = null;

                    try {
                        // If opening fails, the failure is only logged and the code below falls
                        // back to creating a new empty project under the same name.
                        m_CCFrameProject = m_CCRuntimeFrame.OpenProject("CC.PRJ", this, DataAccessModeEnum.DatabaseAndFileSystem, out modules, this);
                    } catch (System.Exception e) {
                        PWDebug.ShowData(this, 1, "IRuntimeFrame->OpenProject failed: " + e.Message);
                    }
                    if (m_CCFrameProject != null) {
                        IQuaneVelProjectNode parent;

                        // Reconnects existing host project nodes to the reopened DTM list items by
                        // matching DTM id. DTMs with no clsProjectNode of that id are left
                        // unlinked.
                        foreach (IDTMListItem dtmitem in m_CCFrameProject.DTMs) {
                            // The DTM id serves as the host node id. This pairing is how every
                            // handler in this class finds the node for a DTM event.
                            parent = m_PWBO.Project.GetProjectNode(dtmitem.DTMID);
                            if (parent is clsProjectNode) {
                                (parent as clsProjectNode).SetDTMListItem(dtmitem, true);
                            }
                        }
                    } else {
                        m_CCFrameProject = null;
                    }
                }
                // Reached on an initial create, on an empty persistent item, or after opening
                // failed. If creating fails as well, the failure is only logged, m_CCFrameProject
                // stays null and no handlers are wired.
                if (m_CCFrameProject == null) {
                    try {
                        m_CCFrameProject = m_CCRuntimeFrame.CreateProject("CC.PRJ", this, this);
                    }
                    catch (System.Exception e) {
                        PWDebug.ShowData(this, 1, "IRuntimeFrame->CreateProject failed: " + e.Message);
                    }
                }

                if (m_CCFrameProject != null) {
                    try {
                        // A language the DTMs do not support is ignored, and the project keeps its
                        // current culture.
                        m_CCFrameProject.ChangeCulture(new CultureInfo(m_MainLanguage.SelectedLCID));
                    } catch (DTMLanguageNotSupportedException) {
                    }

                    //Eventhandler

                    // Topology-Events
                    m_CCFrameProject.Topology.Events.NodeAdded += CCFrameProject_TopologyEvents_NodeAdded;
                    m_CCFrameProject.Topology.Events.NodeMoved += CCFrameProject_TopologyEvents_NodeMoved;
                    m_CCFrameProject.Topology.Events.Progress += CCFrameProject_TopologyEvents_Progress;

                    // DTM-Events
                    m_CCFrameProject.DTMs.Events.DTMFunctionChanged += CCFrameProject_DTMFunctionChanged;
                    m_CCFrameProject.DTMs.Events.DTMUiFunctionClosed += CCFrameProject_DTMUiFunctionClosed;
                    m_CCFrameProject.DTMs.Events.DTMFunctionFinished += CCFrameProject_DTMFunctionFinished;
                    m_CCFrameProject.DTMs.Events.DTMUiFunctionOpened += CCFrameProject_DTMUiFunctionOpened;

                    m_CCFrameProject.DTMs.Events.DTMError += CCFrameProject_DTMsEvents_DTMError;
                    m_CCFrameProject.DTMs.Events.DTMParameterChanged += CCFrameProject_DTMsEvents_DTMParameterChanged;
                    m_CCFrameProject.DTMs.Events.DTMRemoved += CCFrameProject_DTMsEvents_DTMRemoved;
                    m_CCFrameProject.DTMs.Events.DTMStateChanged += CCFrameProject_DTMsEvents_DTMStateChanged;
                    m_CCFrameProject.DTMs.Events.DTMProgress += CCFrameProject_DTMsEvents_DTMProgress;
                    m_CCFrameProject.DTMs.Events.DTMPrint += CCFrameProject_DTMsEvents_DTMPrint;
                    m_CCFrameProject.DTMs.Events.DTMDownloadFinished += CCFrameProject_DTMsEvents_DTMDownloadFinished;
                    m_CCFrameProject.DTMs.Events.DTMUploadFinished += CCFrameProject_DTMsEvents_DTMUploadFinished;
                    m_CCFrameProject.DTMs.Events.DTMDeviceTypeInfoChanged += CCFrameProject_DTMsEvents_DTMDeviceTypeInfoChanged;
                }
            }
        }

        /// <summary>
        /// Common-Component Frame-Project schliessen
        /// </summary>
        private void CCCloseFrameProject() {
            // The null tests on Topology and DTMs let a partly built project still be detached
            // without throwing.
            if (m_CCFrameProject != null) {
                if (m_CCFrameProject.Topology != null) {
                    m_CCFrameProject.Topology.Events.NodeAdded -= CCFrameProject_TopologyEvents_NodeAdded;
                    m_CCFrameProject.Topology.Events.NodeMoved -= CCFrameProject_TopologyEvents_NodeMoved;
                    m_CCFrameProject.Topology.Events.Progress -= CCFrameProject_TopologyEvents_Progress;

                }
                if (m_CCFrameProject.DTMs != null) {
                    m_CCFrameProject.DTMs.Events.DTMFunctionChanged -= CCFrameProject_DTMFunctionChanged;
                    m_CCFrameProject.DTMs.Events.DTMUiFunctionClosed -= CCFrameProject_DTMUiFunctionClosed;
                    m_CCFrameProject.DTMs.Events.DTMFunctionFinished -= CCFrameProject_DTMFunctionFinished;
                    m_CCFrameProject.DTMs.Events.DTMUiFunctionOpened -= CCFrameProject_DTMUiFunctionOpened;

                    m_CCFrameProject.DTMs.Events.DTMError -= CCFrameProject_DTMsEvents_DTMError;
                    m_CCFrameProject.DTMs.Events.DTMParameterChanged -= CCFrameProject_DTMsEvents_DTMParameterChanged;
                    m_CCFrameProject.DTMs.Events.DTMRemoved -= CCFrameProject_DTMsEvents_DTMRemoved;
                    m_CCFrameProject.DTMs.Events.DTMStateChanged -= CCFrameProject_DTMsEvents_DTMStateChanged;
                    m_CCFrameProject.DTMs.Events.DTMProgress -= CCFrameProject_DTMsEvents_DTMProgress;
                    m_CCFrameProject.DTMs.Events.DTMPrint -= CCFrameProject_DTMsEvents_DTMPrint;
                    m_CCFrameProject.DTMs.Events.DTMDownloadFinished -= CCFrameProject_DTMsEvents_DTMDownloadFinished;
                    m_CCFrameProject.DTMs.Events.DTMUploadFinished -= CCFrameProject_DTMsEvents_DTMUploadFinished;
                    m_CCFrameProject.DTMs.Events.DTMDeviceTypeInfoChanged -= CCFrameProject_DTMsEvents_DTMDeviceTypeInfoChanged;
                }
                // The field is cleared, so a second call finds null and does nothing.
                m_CCFrameProject = null;
            }
        }

        /// <summary>
        /// Common-Component(Frame) stoppen
        /// </summary>
        /// <returns></returns>
        private bool TerminateCommonComponent() {
            // Stays false only when a step below throws; the exception is swallowed.
            bool success = false;

            if (m_CCRuntimeFrame != null) {
                try {
                    // Order: project handlers first, then the database adapter and the catalogue,
                    // then the runtime frame itself.
                    CCCloseFrameProject();
                    if (m_CCDbAdapter != null) {
                        m_CCDbAdapter.Dispose();
                        m_CCDbAdapter = null;
                    }
                    if (m_CCDtmCatalog != null) {
                        m_CCDtmCatalog.Dispose();
                        m_CCDtmCatalog = null;
                    }
                    m_CCRuntimeFrame.DisposeRequest(false); // False = Mit Benutzerbestätigung
                    m_CCRuntimeFrame = null;
                    // If any step threw, success stays false and the fields not yet cleared keep
                    // their values.
                    success = true;
                }
                catch (Exception) {
                }
            } else {
                // With no runtime frame there is nothing to stop, which counts as success.
                success = true;
            }
            return success;
        }
        #endregion

        #region Eventhandler 
        /// <summary>
        /// Subscribed in InitializeCommonComponent; progress reports from the frame are received
        /// here and not passed on.
        /// </summary>
        private void RuntimeFrame_Progress(object sender, ProgressEventArgs args) {
        }

        #endregion

        #region  private function

        /// <summary>
        /// The handler is copied to a local before the null check, so an unsubscription on another
        /// thread between check and call cannot cause a null call. Exceptions thrown by subscribers
        /// are traced and not passed on.
        /// </summary>
        internal void OnCreatedNode(IQuaneVelProjectNode node) {
            // Called for every device node built by AddNodeToProject, for channels created by
            // CreateChannel, and for channels built from a DTM in AddChildNodesToProject.
            try {
                PWDebug.TraceIn();
                EventHandler<QuaneVelEventProjectNodeArgs> handler = m_CreatedNodeEvent;

                if (handler != null) {
                    // Subscribers run on the caller's thread and, for the structural actions,
                    // while the caller still holds m_ActionLockObject.
                    handler(this, new QuaneVelEventProjectNodeArgs(node));
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Same copy-then-invoke pattern as OnCreatedNode, for the deleted event. DeleteNode calls
        /// it before the node is disposed.
        /// </summary>
        private void OnDeleteNode(IQuaneVelProjectNode node) {
            try {
                PWDebug.TraceIn();
                EventHandler<QuaneVelEventProjectNodeArgs> handler = m_DeletedNodeEvent;

                if (handler != null) {
                    handler(this, new QuaneVelEventProjectNodeArgs(node));
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Raised with an empty id, success true and no window, only after the node has been
        /// re-parented in the tree.
        /// </summary>
        private void OnMoveNode(IQuaneVelProjectNode node, IQuaneVelProjectNode oldparentnode, IQuaneVelProjectNode newparentnode) {
            try {
                PWDebug.TraceIn();
                EventHandler<QuaneVelEventActionMoveProjectNodeArgs> handler = m_MovedNodeEvent;

                if (handler != null) {
                    handler(this, new QuaneVelEventActionMoveProjectNodeArgs("", true, null, node, oldparentnode, newparentnode));
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// The counter wraps from 1000 back to 0. Callers only test it for inequality, so a step
        /// from 999 to 0 still counts as a change; 1000 dialogs within one creation would look like
        /// none.
        /// </summary>
        private void TriggerDialogTriggerCount() {
            // Example: 999 is incremented to 1000 and reset to 0, so the counter stays in the
            // range 0 to 999.
            m_DialogTriggerCount++;
            if (m_DialogTriggerCount >= 1000) {
                m_DialogTriggerCount = 0;
            }
        }

        private void SetLanguage(int languageid) {
            // Language file section under which every label text is looked up.
            string lngsection = "PWDO_FDT";

            m_MainLanguage.SetLanguageLcid(languageid, false);
            foreach (var lab in m_LabelCol.Values) {
                // Lookups use lab.Key. For classification labels that key keeps its original mixed
                // case, even though the dictionary key is lower-cased. DefaultLabel is the
                // fallback when the language file has no entry.
                lab.Label = m_MainLanguage.GetString(lngsection, lab.Key, lab.DefaultLabel);
            }
            // Without a frame project only the labels change; CCNewFrameProject applies
            // m_MainLanguage.SelectedLCID when the project is opened or created later.
            if (m_CCFrameProject != null) {
                try {
                    m_CCFrameProject.ChangeCulture(new CultureInfo(languageid));
                } catch (DTMLanguageNotSupportedException) {
                }
            }
        }

        /// <summary>
        /// Walks upward past channel nodes and returns the first non-channel ancestor, following
        /// only the first parent at each level. Returns null for a root node or a chain that
        /// consists only of channels.
        /// </summary>
        private IQuaneVelProjectNode GetParentNode(IQuaneVelProjectNode node) {
            IQuaneVelProjectNode parentnode = null, help;
            ReadOnlyCollection<IQuaneVelProjectNode> parents;

            parents = node.Parents;
            // Example: device D with channel C holding device E gives D for E. A chain of channels
            // with no device above gives null.
            while (parents.Count > 0) {
                help = parents[0];
                if (help.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel) {
                    parents = help.Parents;
                } else {
                    parentnode = help;
                    break;
                }
            }
            return parentnode;
        }

        /// <summary>
        /// A clipboard node's own catalogue entry replaces catnode. At root level, creation is
        /// allowed only if the driver requires no protocol. Under a parent, at least one required
        /// protocol id must appear in the parent's supported protocols, so a driver with an empty
        /// required list cannot be placed under a parent.
        /// </summary>
        private bool IsCreateAllowed(IQuaneVelProjectNode parent, IQuaneVelCatalogueNode catnode, IQuaneVelClipboardNode clipnode) {
            bool success = false;
            if (clipnode != null) {
                // The clipboard node's catalogue object takes precedence even when a catalogue
                // node was also passed.
                catnode = clipnode.CatalogueObject;
                success = true;
            } else if (catnode != null) {
                success = true;
            }
            if (success) {
                if (parent == null) {
                    // Example: a driver that requires protocol P is refused at root level and
                    // allowed under a parent whose catalogue entry supports P.
                    if (catnode.RequiredProtocols.Count > 0) {
                        success = false;
                    }
                } else {
                    success = false;
                    foreach (var prot in catnode.RequiredProtocols) {
                        // The parent's own catalogue entry supplies the supported protocols, for a
                        // device parent as well as for a channel parent.
                        foreach (var myprot in parent.CatalogueObject.SupportedProtocols) {
                            if (myprot.Id == prot.Id) {
                                success = true;
                                break;
                            }
                        }
                        if (success) {
                            break;
                        }
                    }
                }
            }
            return success;
        }

        /// <summary>
        /// Builds a channel node under parentprojnod with the parent's protocol list. The name
        /// comes from the clipboard node, or is "" when restoring from persistent data. The node is
        /// announced and the result is completed before returning.
        /// </summary>
        private void CreateChannel(AsyncResult<IQuaneVelProjectNode> result, IQuaneVelProjectNode parentprojnod, IQuaneVelClipboardNode clipnode, IQuaneVelPersistentDataItem persistentdata) {
            IQuaneVelProjectNode newprojnod = null;
            // The parent must implement IQuaneVelProjectNodeInt; otherwise this is null and the
            // BeginOnAddChild call below throws.
            IQuaneVelProjectNodeInt parentprojnodint = (parentprojnod as IQuaneVelProjectNodeInt);
            IAsyncResult asregcname = null;
            string devname = "";

            if (clipnode != null) {
                devname = clipnode.DeviceName;
            }
            // The channel takes over the parent catalogue entry's full list of supported
            // protocols. The third argument is the channel's device name, the same position that
            // AddChildNodesToProject fills with the runtime channel id.
            newprojnod = new clsProjectNodeChannel(parentprojnod as clsProjectNode, this, devname, parentprojnod.CatalogueObject.SupportedProtocols, false, false, persistentdata);

            // EndOnAddChild is called only when BeginOnAddChild returned a result.
            asregcname = parentprojnodint.BeginOnAddChild(newprojnod, null, null);
            if (asregcname != null) parentprojnodint.EndOnAddChild(asregcname);

            OnCreatedNode(newprojnod);
            // The result is completed here, so the calling actions must not complete it again on
            // success; they only complete it on an error.
            result.SetAsCompleted(newprojnod, false);
        }

        /// <summary>
        /// Creates a device node and its DTM. Three sources are possible: a fresh catalogue entry
        /// (clipnode and persistentdata null), a clipboard copy (clipnode set), or stored project
        /// data (persistentdata set). A fresh or clipboard DTM is added to the frame project,
        /// placed in the topology under the chosen channel, and rolled back when any step fails.
        /// Stored data only rebuilds the host node, because the DTM already exists in the reopened
        /// frame project. Errors are collected and rethrown after m_CurrentCreationParent has been
        /// reset.
        /// </summary>
        private void CreateNode(AsyncResult<IQuaneVelProjectNode> result, IQuaneVelProjectNode parentprojnod, IQuaneVelCatalogueNode cataloguenode, IQuaneVelClipboardNode clipnode, IQuaneVelPersistentDataItem persistentdata, bool clipboardrootnode, bool triggersetdeviceaddress = true) {
            // Holds the error to throw once m_CurrentCreationParent has been reset.
            Exception ex = null;

            try {
                PWDebug.TraceIn();
                // A catalogue node of another type gives null here, and nothing is created; the
                // method then completes with null, or with a user cancel if a dialog was shown
                // meanwhile.
                clsCatalogueNode catnode = cataloguenode as clsCatalogueNode;
                bool success = false;
                IQuaneVelProjectNode projnod = null;
                // Snapshot used at the end to tell "user cancelled in a dialog" apart from a plain
                // failure.
                int dialogcount = m_DialogTriggerCount;

                if (catnode != null) {
                    IDTMListItem dtmitem = null;

                    if (persistentdata == null) {
                        // The kind of provider returned here decides below whether a pasted driver
                        // is restored as FDT 1.2 or FDT 2.
                        TypeInfoProvider typeInfoProvider = TypeInfoProvider.Create(catnode.DeviceInfoEntry);
                        ReadOnlyCollection<IQuaneVelProjectNode> parents;

                        if (parentprojnod != null) {
                            // For a channel parent, the owning device is recorded as the creation
                            // parent, not the channel.
                            if (parentprojnod.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel) {
                                parents = parentprojnod.Parents;
                                if (parents != null) {
                                    if (parents.Count > 0) {
                                        // A channel parent without parents leaves
                                        // m_CurrentCreationParent empty.
                                        m_CurrentCreationParent = parents[0].Id;
                                    }
                                }
                            } else {
                                m_CurrentCreationParent = parentprojnod.Id;
                            }
                        }
                        if (clipnode != null) {
                            // FDT 1.2 drivers are restored from one stored byte stream. FDT 2
                            // drivers are restored from a format id plus named data subsets, as
                            // handled in the next branch. The item names follow the layout written
                            // by ActionCreatePersistentObjectFromPW4Data.
                            if (typeInfoProvider is Fdt12xTypeInfoProvider) {
                                try {
                                    IQuaneVelPersistentDataItem dtmitem1, dtmitem2, dtmitem3;
                                    byte[] data;

                                    // Example: for clipboard id X the path is DTM_X, then
                                    // DTMINSTANCEDATA_DTM_X, then the fixed DATA_ item. A missing
                                    // item anywhere on that path leaves dtmitem null.
                                    dtmitem1 = clipnode.PersistentData.GetItem("DTM_" + clipnode.Id);
                                    if (dtmitem1 != null) {
                                        dtmitem2 = dtmitem1.GetItem("DTMINSTANCEDATA_DTM_" + clipnode.Id);
                                        if (dtmitem2 != null) {
                                            dtmitem3 = dtmitem2.GetItem("DATA_51CEA9DB-B5F5-4BE0-9B38-87E728EF7D88");
                                            if (dtmitem3 != null) {
                                                // A value that is not a byte array gives null, and
                                                // no DTM is added.
                                                data = dtmitem3.Value as byte[];
                                                if (data != null) {
                                                    dtmitem = m_CCFrameProject.DTMs.AddDtmWithData(typeInfoProvider as Fdt12xTypeInfoProvider, data);
                                                }
                                            }
                                        }
                                    }
                                    if (dtmitem == null) {
                                        // Paste failures are only logged. CreateNode then
                                        // completes with null or with a user cancel, not with an
                                        // error.
                                        PWDebug.ShowData(1, "Cliboard AddItem failed: Invalid persistent data");
                                    }
                                }
                                catch (Exception e) {
                                    PWDebug.ShowData(1, "IFrameProject->AddDTM failed: " + e.Message);
                                }
                            } else if (typeInfoProvider is Fdt2TypeInfoProvider) {
                                try {
                                    IQuaneVelPersistentDataItem dtmitem1, dtmitem2, dtmitem3, dtmitem4;
                                    Guid formatid;
                                    List<DataSubsetProvider> subsets;
                                    string subname;

                                    dtmitem1 = clipnode.PersistentData.GetItem("DTM_" + clipnode.Id);
                                    if (dtmitem1 != null) {
                                        dtmitem2 = dtmitem1.GetItem("DTMINSTANCEDATA_DTM_" + clipnode.Id);
                                        if (dtmitem2 != null) {
                                            dtmitem3 = dtmitem2.GetItem("FORMATID");
                                            if (dtmitem3 != null) {
                                                // A FORMATID value that is not a valid GUID string
                                                // throws here and is logged by the catch below, so
                                                // the paste yields no DTM.
                                                formatid = new Guid(dtmitem3.Value as string);
                                                subsets = new List<DataSubsetProvider>();
                                                // Only items whose names start with DATA_ become
                                                // subsets. FORMATID and the DESCRIPTOR_ items are
                                                // skipped in this pass.
                                                foreach (IQuaneVelPersistentDataItem itemdata in dtmitem2.Items) {
                                                    if (itemdata.Name.StartsWith("DATA_")) {
                                                        // Each "DATA_x" item is paired with "DESCRIPTOR_x",
                                                        // e.g. "DATA_AB" with "DESCRIPTOR_AB" under subset
                                                        // name "AB". A data item without a descriptor is
                                                        // skipped.
                                                        subname = itemdata.Name.Substring(5);
                                                        dtmitem4 = dtmitem2.GetItem("DESCRIPTOR_" + subname);
                                                        if (dtmitem4 != null) {
                                                            // The data value must be a byte array and the
                                                            // descriptor a string; a value of any other type is
                                                            // passed on as null.
                                                            subsets.Add(new DataSubsetProvider(subname, itemdata.Value as byte[], dtmitem4.Value as string));
                                                        }
                                                    }
                                                }
                                                // AddDtmWithData is called even when no subset was
                                                // found, with an empty list.
                                                dtmitem = m_CCFrameProject.DTMs.AddDtmWithData(typeInfoProvider as Fdt2TypeInfoProvider, formatid, subsets);
                                            }
                                        }
                                    }
                                    if (dtmitem == null) {
                                        PWDebug.ShowData(1, "Cliboard AddItem failed: Invalid persistent data");
                                    }
                                }
                                catch (Exception e) {
                                    PWDebug.ShowData(1, "IFrameProject->AddDTM failed: " + e.Message);
                                }
                            } else {
                                // A provider of any other kind creates nothing; the failure is
                                // only logged.
                                PWDebug.ShowData(1, "Unsoupported Type Info Provider");
                            }
                        } else {
                            try {
                                // A fresh DTM is created from the type information alone, with no
                                // stored data.
                                dtmitem = m_CCFrameProject.DTMs.AddDtm(typeInfoProvider);
                            }
                            catch (DTMNotInstalledException) {
                                // A missing driver installation becomes a localised user message
                                // that names the catalogue entry, instead of the raw runtime
                                // exception.
                                ex = new QuaneVelExceptionUserMessage(modMessage.GetMessage(m_MainLanguage, enumMessage.DtmNotInstalled, cataloguenode.Name));
                            }
                            catch (Exception e) {
                                // Any other add failure is kept as the error to throw and is also
                                // logged.
                                ex = e;
                                PWDebug.ShowData(1, "IFrameProject->AddDTM failed: " + e.Message);
                            }
                        }
                        if (dtmitem != null) {
                            ITopology topology;
                            clsProjectNode topdevice;
                            ITopologyNode topnode;
                            string topparentname, topdevname;
                            ReadOnlyCollection<IQuaneVelProjectNode> chactprojnods;

                            topology = m_CCFrameProject.Topology;
                            topdevice = null;

                            // A DTM the topology already knows is not placed again, and success
                            // stays false, so it is removed by the forced removal below.
                            if (!topology.AllNodes.Contains(dtmitem.DTMID)) {
                                topnode = null;
                                topparentname = null;
                                topdevname = null;

                                if (parentprojnod != null) {
                                    if (parentprojnod.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel) {
                                        // For a channel parent, the topology parent is the
                                        // channel's owning device and the channel is named by the
                                        // channel node's DeviceName.
                                        topdevice = parentprojnod.Parents[0] as clsProjectNode;
                                        topdevname = parentprojnod.DeviceName;
                                    } else {
                                        chactprojnods = parentprojnod.Children;
                                        // For a device parent: a single channel is used directly.
                                        // With several, only channels sharing a protocol with the
                                        // driver's requirements are offered, and the user chooses
                                        // when more than one qualifies.
                                        if (chactprojnods.Count == 1) {
                                            // With a single child, that channel is used without
                                            // checking its protocols against the driver's
                                            // requirements.
                                            topdevname = chactprojnods[0].DeviceName;
                                        } else {
                                            List<IQuaneVelProjectNode> chprojnods = new List<IQuaneVelProjectNode>();
                                            ReadOnlyCollection<QuaneVelProtocol> reqprots = cataloguenode.RequiredProtocols;
                                            ReadOnlyCollection<QuaneVelProtocol> prots;
                                            bool ext;

                                            foreach (IQuaneVelProjectNode chprojnod in chactprojnods) {
                                                prots = chprojnod.CatalogueObject.SupportedProtocols;
                                                ext = false;
                                                foreach (QuaneVelProtocol myprot in prots) {
                                                    foreach (QuaneVelProtocol reqprot in reqprots) {
                                                        if (myprot.Id == reqprot.Id) {
                                                            ext = true;
                                                            break;
                                                        }
                                                    }
                                                    if (ext) {
                                                        break;
                                                    }
                                                }
                                                if (ext) {
                                                    chprojnods.Add(chprojnod);
                                                }
                                            }
                                            // With no protocol match, including a device that has
                                            // no children, topdevname stays null. That is not "",
                                            // so it does not count as a cancel: the device stays
                                            // the parent and AddDTM receives a null channel name.
                                            if (chprojnods.Count > 0) {
                                                if (chprojnods.Count == 1) {
                                                    topdevname = chprojnods[0].DeviceName;
                                                } else {
                                                    using (var chselector = new clsDTMChannelSelector(this, chprojnods.AsReadOnly())) {
                                                        // The selector is disposed as soon as the user has
                                                        // chosen. Its return value is matched against the
                                                        // channels' DeviceName below.
                                                        topdevname = chselector.SelectChannel();
                                                    }
                                                }
                                            }
                                        }
                                        // "" from the selector means the user closed it without
                                        // choosing.
                                        if (topdevname == "") {
                                            ex = new QuaneVelExceptionUserCancel();
                                        } else {
                                            topdevice = parentprojnod as clsProjectNode;
                                            foreach (IQuaneVelProjectNode chprojnod in parentprojnod.Children) {
                                                if (chprojnod.DeviceName == topdevname) {
                                                    // From here on the node is created under the chosen
                                                    // channel, not under the device.
                                                    parentprojnod = chprojnod;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                    // A parent that is not a clsProjectNode cannot give a topology
                                    // parent id, so placement fails. Root-level nodes need no
                                    // topology parent.
                                    if (topdevice != null) {
                                        // The topology parent is named by the owning device's DTM
                                        // id.
                                        topparentname = topdevice.DTMListItem.DTMID;
                                        success = true;
                                    }
                                } else {
                                    success = true;
                                }
                                if (success) {
                                    bool validateadd = true;

                                    // Only pasted children, not the pasted root, follow the
                                    // driver's own setting for validating the topology add.
                                    if (clipnode != null && !clipboardrootnode) {
                                        // The cast assumes the clipboard node's catalogue object
                                        // is a clsCatalogueNode.
                                        validateadd = (clipnode.CatalogueObject as clsCatalogueNode).DtmBehavior.ClipboardValidateAdd;
                                    }
                                    // The host node is created before the topology add.
                                    // m_TopologyAddActive keeps the NodeAdded event raised by
                                    // AddDTM from creating a second node for the same DTM.
                                    projnod = AddNodeToProject(parentprojnod, cataloguenode, dtmitem, persistentdata);
                                    m_TopologyAddActive = true;
                                    try {
                                        // For a root node, topparentname and topdevname are both
                                        // null.
                                        topnode = topology.AddDTM(dtmitem.DTMID, topparentname, topdevname, validateadd);
                                    }
                                    catch (Exception e) {
                                        PWDebug.ShowData(1, "ITopologyNode->AddDTM failed: " + e.Message);
                                    }
                                    // An exception from AddDTM and a null topology node both count
                                    // as failure, which leads to the forced removal below and the
                                    // rollback of the host node.
                                    success = (topnode != null);
                                    if (success && clipnode == null) {
                                        // Channel nodes are built from the DTM only for fresh
                                        // creations; clipboard copies bring their channels through
                                        // separate paste calls.
                                        AddChildNodesToProject(projnod);
                                    }
                                    m_TopologyAddActive = false;
                                    // The tag and the bus address are only set once the node is
                                    // placed in the topology.
                                    if (success && persistentdata == null) {
                                        IDTMProxy dtmProxy;

                                        // An empty tag is filled from the DTM's own tag or, if
                                        // that is empty too, from the catalogue name. The second
                                        // SetTagname argument distinguishes the two sources.
                                        if (projnod.Tagname == "") {
                                            // The proxy is opened only to read the DTM's tag and
                                            // is disposed when the using block ends.
                                            dtmProxy = dtmitem.OpenDTM();
                                            using (dtmProxy) {
                                                if (dtmProxy.TAG == "") {
                                                    (projnod as clsProjectNode).SetTagname(cataloguenode.Name, true);
                                                } else {
                                                    (projnod as clsProjectNode).SetTagname(dtmProxy.TAG, false);
                                                }
                                            }
                                        }
                                        if (triggersetdeviceaddress && clipnode == null) {
                                            if (topdevice != null) {
                                                // Bus addresses are assigned only through FDT 2 or
                                                // later parents, and only for fresh creations when
                                                // the caller asked for it.
                                                if (topdevice.DTMListItem.DTMTypeInfo.SupportedFDTVersion >= FDTVersion.FdtVersion2) {
                                                    clsCCProxyWrapper parentwrp = topdevice.GetProxyWrapper();
                                                    using (parentwrp) {
                                                        IDTMProxy parentProxy = parentwrp.GetProxy();
                                                        if (parentProxy != null) {
                                                            // The parent is asked to assign a bus address to
                                                            // this one child id only.
                                                            parentProxy.SetChildBusAddresses(new string[] { dtmitem.DTMID });
                                                        }
                                                    }
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                            // Any failure after the DTM was added removes it forcibly, so the
                            // frame project keeps no DTM without a host node.
                            if (success == false) {
                                try {
                                    // The second argument true forces the removal; if even that
                                    // throws, the failure is only logged.
                                    m_CCFrameProject.DTMs.RemoveDTM(dtmitem.DTMID, true);
                                }
                                catch (Exception e) {
                                    PWDebug.ShowData(1, "Force IFrameProject->RemoveDTM failed: " + e.Message);
                                }
                            }
                        }
                    } else {
                        // Restoring from stored data: dtmitem is still null here, so the host node
                        // is built from the catalogue entry and the persistent data alone.
                        projnod = AddNodeToProject(parentprojnod, cataloguenode, dtmitem, persistentdata);
                        if (projnod != null) {
                            // Channels are built from the node's DTM list item; a node that has no
                            // list item yet gets no channels here.
                            AddChildNodesToProject(projnod);
                            success = true;
                        }
                    }
                    // Rollback deletes child channels before the device node itself.
                    if (!success) {
                        if (projnod != null) {
                            foreach (IQuaneVelProjectNode pnod in projnod.Children) {
                                DeleteNode(pnod, null);
                            }
                            DeleteNode(projnod, null);
                            projnod = null;
                        }
                    }
                }
                if (ex == null) {
                    // No node and at least one dialog shown means the user cancelled. No node and
                    // no dialog completes with a null result instead of an error.
                    if ((projnod == null) && (dialogcount != m_DialogTriggerCount)) {
                        ex = new QuaneVelExceptionUserCancel();
                    } else {
                        result.SetAsCompleted(projnod, false);
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                ex = e;
                PWDebug.ShowException(e);
            }
            m_CurrentCreationParent = "";
            if (ex != null) {
                // Rethrown here rather than at the point of failure, so the creation parent is
                // reset on every path.
                throw ex;
            }
        }

        /// <summary>
        /// The deleted event is raised before Dispose, so listeners still see an intact node.
        /// result may be null for internal calls.
        /// </summary>
        internal void DeleteNode(IQuaneVelProjectNode node, AsyncResult<bool> result) {
            try {
                PWDebug.TraceIn();

                // The deleted event is raised first. The node is then disposed through
                // IDisposable; a node that does not implement it makes that call throw, and the
                // exception is traced below.
                OnDeleteNode(node);
                (node as IDisposable).Dispose();
                result?.SetAsCompleted(true, false);
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Creates the host node, registers it as a child of the parent when the parent supports
        /// that, and announces it. Root nodes skip the child registration.
        /// </summary>
        private IQuaneVelProjectNode AddNodeToProject(IQuaneVelProjectNode parentprojnod, IQuaneVelCatalogueNode cataloguenode, IDTMListItem dtmitem, IQuaneVelPersistentDataItem persistentdata) {
            IQuaneVelProjectNode projnod = null;
            IQuaneVelProjectNodeInt asparentprojnod = parentprojnod as IQuaneVelProjectNodeInt;
            IAsyncResult asregname = null;

            // The node is built from the catalogue entry, the parent, this class, the DTM list
            // item (null when restoring) and the stored data.
            projnod = new clsProjectNode(cataloguenode, parentprojnod, this, dtmitem, persistentdata);
            if (asparentprojnod != null) {
                asregname = asparentprojnod.BeginOnAddChild(projnod, null, null);
                if (asregname != null) asparentprojnod.EndOnAddChild(asregname);
            }
            // Announced only after the parent has accepted it as a child.
            OnCreatedNode(projnod);
            return projnod;
        }

        /// <summary>
        /// Builds one channel node for each communication channel the DTM reports, with that
        /// channel's protocols, and registers each one with the device node. A node that is not a
        /// clsProjectNode, or that has no DTM list item, gets no channels.
        /// </summary>
        private void AddChildNodesToProject(IQuaneVelProjectNode projnod) {
            clsProjectNode projnodex = projnod as clsProjectNode;

            if (projnodex != null) {
                IDTMListItem ldtmitem = projnodex.DTMListItem;

                if (ldtmitem != null) {
                    IDTMProxy ldtmprxy;

                    // A DTM proxy is opened for the channel query and disposed when the using
                    // block ends.
                    ldtmprxy = ldtmitem.OpenDTM();

                    using (ldtmprxy) {
                        bool bchn = false;
                        IQuaneVelProjectNodeInt asparentnodeint = projnod as IQuaneVelProjectNodeInt;

                        foreach (CommChannelInfo chninfo in ldtmprxy.CommChannelInfos) {
                            List<QuaneVelProtocol> protocols = new List<QuaneVelProtocol>();

                            bchn = true;
                            foreach (Fdt.BusCategory protinfo in chninfo.SupportedProtocols) {
                                // Example: a protocol with id G and name N becomes a
                                // QuaneVelProtocol built from G.ToString() and N.
                                protocols.Add(new QuaneVelProtocol(protinfo.ProtocolId.ToString(), protinfo.ProtocolName));
                            }
                            // The single-channel flag is true only when the DTM reports exactly
                            // one channel.
                            var laschnnod = new clsProjectNodeChannel(projnodex, this, chninfo.Id, protocols.AsReadOnly(), (ldtmprxy.CommChannelInfos.Count == 1), false, null);
                            IAsyncResult asregname = asparentnodeint.BeginOnAddChild(laschnnod, null, null);
                            if (asregname != null) asparentnodeint.EndOnAddChild(asregname);
                        }

                        // A DTM with no channels still triggers one add-child call with null, so
                        // the parent is notified either way.
                        if (!bchn) {
                            IAsyncResult asregname = asparentnodeint.BeginOnAddChild(null, null, null);
                            if (asregname != null) asparentnodeint.EndOnAddChild(asregname);
                        }
                    }
                    // Created events for the channels are raised only after all of them have been
                    // attached.
                    foreach (IQuaneVelProjectNode child in projnod.Children) {
                        OnCreatedNode(child);
                    }
                }
            }
        }

        /// <summary>
        /// Creates a host node for a DTM that entered the topology without this class adding it.
        /// The catalogue entry is matched by name and vendor; an exact version match wins,
        /// otherwise the last same-name, same-vendor entry found is used. The node is placed under
        /// the parent's channel whose name the topology reports. Every missing piece is logged, and
        /// then nothing is created.
        /// </summary>
        private void AddImplicitNodeToProject(string parentnodeid, string nodeid) {
            // A node that already exists is left alone, which also covers events for DTMs this
            // class created itself.
            if (m_PWBO.Project.GetProjectNode(nodeid) == null) {
                // The parent is looked up by the id the topology reports and must be a
                // clsProjectNode.
                clsProjectNode parentnode = m_PWBO.Project.GetProjectNode(parentnodeid) as clsProjectNode;
                IQuaneVelProjectNode parentchnnode = null;
                IDTMListItem dtmitem = null;
                IQuaneVelCatalogueNode cnode = null;
                string chnname = "";

                if (parentnode != null) {
                    // The DTM must already be in the frame project's DTM list; otherwise the event
                    // is only logged.
                    if (m_CCFrameProject.DTMs.Contains(nodeid)) {
                        ITopology topology = m_CCFrameProject.Topology;
                        string dvcname = "";

                        dtmitem = m_CCFrameProject.DTMs[nodeid];
                        dvcname = dtmitem.DTMTypeInfo.Name;
                        foreach (IQuaneVelCatalogueNode catnode in m_PWBO.Catalogue.Collection) {
                            // Example: entries A version 1 and A version 2 from the same vendor,
                            // with the DTM reporting version 2, give version 2. If the DTM reports
                            // version 3, the later matching entry in catalogue order is used.
                            if (catnode.Name == dvcname) {
                                if (catnode.Vendor == dtmitem.DTMTypeInfo.Vendor) {
                                    if (catnode.DeviceTypeVersion == dtmitem.DTMTypeInfo.Version) {
                                        cnode = catnode;
                                        break;
                                    } else {
                                        cnode = catnode;
                                    }
                                }
                            }
                        }
                        if (cnode != null) {
                            if (topology.AllNodes.Contains(nodeid)) {
                                ITopologyNode topnod = topology.AllNodes[nodeid];

                                // The topology gives the channel name under the parent's id; that
                                // value is compared with the channels' DeviceName.
                                chnname = topnod.GetCommChannelID(parentnodeid);
                                if (string.IsNullOrEmpty(chnname)) {
                                    PWDebug.ShowData(1, "TopologyEvents->NodeAdded: Parent Channel information not available");
                                } else {
                                    foreach (IQuaneVelProjectNode chnnod in parentnode.Children) {
                                        if (chnnod.DeviceName == chnname) {
                                            parentchnnode = chnnod;
                                            break;
                                        }
                                    }
                                    if (parentchnnode == null) {
                                        PWDebug.ShowData(1, "TopologyEvents->NodeAdded: Parent Channel not found");
                                    }
                                }
                            } else {
                                PWDebug.ShowData(1, "TopologyEvents->NodeAdded: New node not found");
                            }
                        } else {
                            PWDebug.ShowData(1, "TopologyEvents->NodeAdded: Associated catalogue node not found");
                        }
                    } else {
                        PWDebug.ShowData(1, "TopologyEvents->NodeAdded: Listitem not found");
                    }
                } else {
                    PWDebug.ShowData(1, "TopologyEvents->NodeAdded: Parent not found");
                }
                if (parentchnnode != null) {
                    IQuaneVelProjectNode projnod;

                    // The list item from the frame project is passed, so the new host node is tied
                    // to the DTM that already exists.
                    projnod = AddNodeToProject(parentchnnode, cnode, dtmitem, null);
                    if (projnod != null) {
                        // Same tag rule as in CreateNode: the DTM's own tag first, the catalogue
                        // name when that is empty.
                        if (projnod.Tagname == "") {
                            IDTMProxy dtmProxy;

                            dtmProxy = (projnod as clsProjectNode).DTMListItem.OpenDTM();
                            using (dtmProxy) {
                                if (dtmProxy.TAG == "") {
                                    (projnod as clsProjectNode).SetTagname(cnode.Name, true);
                                } else {
                                    (projnod as clsProjectNode).SetTagname(dtmProxy.TAG, false);
                                }
                            }
                        }
                        AddChildNodesToProject(projnod);
                    }
                }
            }
        }
        #endregion

        #region  IPWDescriptor Property
        protected override string IQuaneVelInfomation_Name {
            get {
                // Name, id and object type by which the host identifies this plug-in. The same id
                // string also selects the registry key read in ActionInitialise.
                return "PWDO_FDT";
            }
        }
        protected override string IQuaneVelDescriptor_id {
            get {
                return "{D9E8F758-745C-4729-B2A4-27BB838FA48D}";
            }
        }
        protected override QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp {
            get {
                return QuaneVelEnumObjectTyp.Device;
            }
        }
        #endregion

        #region  IQuaneVelDeviceInt Interface
        /// <summary>
        /// False while no catalogue exists; otherwise whatever the catalogue reports about changed
        /// DTM installations.
        /// </summary>
        bool IQuaneVelDeviceInt.CatalogueUpdateRequired {
            get {
                bool catalogueupdaterequired = false;

                if (m_CCDtmCatalog != null) {
                    catalogueupdaterequired = m_CCDtmCatalog.DTMInstallationChanged;
                }
                return catalogueupdaterequired;
            }
        }


        /// <summary>
        /// Completes the catalogue scan's icon swap. ActionGetCatalogueNodes moved "Icons" to
        /// "Icons.SAV" before scanning. On success the backup is deleted; on failure it is moved
        /// back, restoring the previous icons.
        /// </summary>
        private void ActionCatalogueScanFinished(object state) {
            // Result1 carries the scan outcome passed to BeginCatalogueScanFinished.
            try {
                PWDebug.TraceIn();
                ActionParameterResult1<bool> param = (ActionParameterResult1<bool>)state;
                AsyncResultNoResult result = (AsyncResultNoResult)param.AsyncResult;
                System.Exception ex = null;
                bool success = param.Result1;

                try {
                    // Same path as in ActionGetCatalogueNodes; the two must agree, or the backup
                    // is not found.
                    string iconspath = Path.Combine(m_PWPOUiKernel.SystemInformation.CommonAppSettingsPath, "Icons"); ;
                    string inactivpath = iconspath + ".SAV";

                    // No backup means there was no Icons folder before the scan, so there is
                    // nothing to delete or restore.
                    if (Directory.Exists(inactivpath)) {
                        if (success) {
                            Directory.Delete(inactivpath, true);
                        } else {
                            // Directory.Move throws when an Icons folder exists again at the
                            // destination; that exception becomes the result.
                            Directory.Move(inactivpath, iconspath);
                        }
                    }
                } catch (System.Exception e) {
                    ex = e;
                }
                // Completes with the file-system exception, or with null when the swap worked or
                // no backup existed.
                result.SetAsCompleted(ex, false);
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// The scan outcome is carried as Result1 of the action parameter.
        /// </summary>
        System.IAsyncResult IQuaneVelDeviceInt.BeginCatalogueScanFinished(AsyncCallback callback, object state, bool success) {
            ActionParameterResult1<bool> param = new ActionParameterResult1<bool>(new AsyncResultNoResult(callback, state), "", success);

            return AsyncResultFactory.StartAction(param, ActionCatalogueScanFinished);
        }

        void IQuaneVelDeviceInt.EndCatalogueScanFinished(IAsyncResult asyncResult) {
            AsyncResultFactory.EndAction(asyncResult);
        }

        /// <summary>
        /// Turns a catalogue node saved as text back into a clsCatalogueNode. The saved DeviceId is
        /// looked up in a CATID-keyed cache of device type entries, which is filled from the
        /// catalogue on the first call.
        /// </summary>
        private void ActionCreateCatalogueNodeFromBlob(object state) {
            try {
                PWDebug.TraceIn();
                ActionParameterResult1<string> param = (ActionParameterResult1<string>)state;
                AsyncResult<IQuaneVelCatalogueNode> result = (AsyncResult<IQuaneVelCatalogueNode>)param.AsyncResult;
                Exception ex = null;
                IQuaneVelCatalogueNode cnode = null;

                try {
                    string cid = "";
                    DTMTypeEntry[] dtmentries;

                    // only initial call of DTMTypeQuery allow in async mode
                    lock (m_CCDeviceTypeCol) {
                        // The cache is filled once, keyed by the CATID attribute that
                        // FillCatalogueEntries wrote. Those ids are unique, so Add does not meet
                        // duplicate keys. A later catalogue rebuild does not refresh it.
                        if (m_CCDeviceTypeCol.Count == 0) {
                            dtmentries = m_CCDtmCatalog.DTMTypeQuery("", "");

                            foreach (DTMTypeEntry dtmentry in dtmentries) {
                                foreach (DeviceTypeInfoEntry dtmentrye in dtmentry.DeviceTypes) {
                                    // FillCatalogueEntries must have run first, because it writes
                                    // the CATID attribute read here.
                                    cid = dtmentrye.CustomAttributes[CCUSTATTR_CATID];
                                    m_CCDeviceTypeCol.Add(cid, dtmentrye);
                                }
                            }
                        }
                    }

                    // The blob is UTF-8 text read by PWDataReader. A missing "DeviceId" or an id
                    // not in the cache completes with a null node, not an error.
                    MemoryStream stream = new MemoryStream(Encoding.UTF8.GetBytes(param.Result1));
                    PWDataReader dbase = new PWDataReader(stream, true);
                    if (dbase.GetValue("DeviceId", out cid, "")) {
                        DeviceTypeInfoEntry dtmentry = null;

                        // The lookup runs outside the lock; after its first fill the cache is not
                        // changed anywhere in this class.
                        m_CCDeviceTypeCol.TryGetValue(cid, out dtmentry);
                        if (dtmentry != null) {
                            // The reader is passed to the new node together with the device type
                            // entry and the id.
                            cnode = new clsCatalogueNode(this, dtmentry, cid, dbase);
                        }
                    }
                } catch (Exception e) {
                    PWDebug.TraceActionException(this, e);
                    ex = e;
                }
                if (ex != null) {
                    result.SetAsCompleted(ex, false);
                } else {
                    result.SetAsCompleted(cnode, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginCreateCatalogueNodeFromBlob(string data, System.AsyncCallback callback, object state) {
            ActionParameterResult1<string> param = new ActionParameterResult1<string>(new AsyncResult<IQuaneVelCatalogueNode>(callback, state), "", data);

            return AsyncResultFactory.StartAction(param, ActionCreateCatalogueNodeFromBlob);
        }

        IQuaneVelCatalogueNode IQuaneVelDeviceInt.EndCreateCatalogueNodeFromBlob(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<IQuaneVelCatalogueNode>(asyncResult);
        }

        /// <summary>
        /// Creates a node from a catalogue entry under a parent, or at root level when the parent
        /// is null.
        /// </summary>
        private void ActionCreateNode(object state) {
            try {
                PWDebug.TraceIn();
                ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelCatalogueNode, bool> param = (ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelCatalogueNode, bool>)state;
                AsyncResult<IQuaneVelProjectNode> result = (AsyncResult<IQuaneVelProjectNode>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                // Pattern shared by the locked actions: wait up to CLOCKTIMEOUT for the action
                // lock, record the action name, run, release, then complete the result. CreateNode
                // completes the result itself on success, so it is completed here only with an
                // error or, when creation is not allowed, with null.
                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Create node";
                    try {
                        // A refused placement ends with a null result, not an error.
                        success = IsCreateAllowed(param.Result1, param.Result2, null);
                        if (success) {
                            // Result3 tells CreateNode whether to assign the bus address of a
                            // fresh device.
                            CreateNode(result, param.Result1, param.Result2, null, null, false, param.Result3);
                        }
                    } catch (System.Exception e) {
                        exception = e;
                    }
                    // Reached on every path, because the catch above takes every exception.
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    // The message names the action that currently holds the lock.
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else if (!success) {
                    result.SetAsCompleted(null, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }
        System.IAsyncResult IQuaneVelDeviceInt.BeginCreateNode(IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cataloguenode, bool triggersetdeviceaddress, AsyncCallback callback, object state) {
            ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelCatalogueNode, bool> param = new ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelCatalogueNode, bool>(new AsyncResult<IQuaneVelProjectNode>(callback, state), "", parent, cataloguenode, triggersetdeviceaddress);

            return AsyncResultFactory.StartAction(param, ActionCreateNode);
        }
        IQuaneVelProjectNode IQuaneVelDeviceInt.EndCreateNode(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<IQuaneVelProjectNode>(asyncResult);
        }
        /// <summary>
        /// Subscriptions are added and removed under a lock on this instance; OnCreatedNode copies
        /// the field before invoking it.
        /// </summary>
        event EventHandler<QuaneVelEventProjectNodeArgs> IQuaneVelDeviceInt.CreatedNodeEvent {
            add {
                lock (this) {
                    m_CreatedNodeEvent += value;
                }
            }
            remove {
                lock (this) {
                    m_CreatedNodeEvent -= value;
                }
            }
        }

        /// <summary>
        /// Restores a device or channel node from the host's stored project data under the given
        /// parent.
        /// </summary>
        private void ActionCreateNodeFromBlob(object state) {
            try {
                PWDebug.TraceIn();
                var param = (ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelPersistentDataItem>)state;
                AsyncResult<IQuaneVelProjectNode> result = (AsyncResult<IQuaneVelProjectNode>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Create node from saved data";
                    try {
                        var persistentdata = param.Result2;

                        // Stored items whose Value is "NODE" are devices; anything else is
                        // restored as a channel.
                        if (persistentdata.Value as string == CNODETYPE_PW4_NODE) {
                            string prgid = "", name = "", dtmid = "";
                            IQuaneVelPersistentDataItem dtmitem;
                            IQuaneVelCatalogueNode cnode = null;

                            // ProgId, DtmRootPath and Name match the items that
                            // ActionCreatePersistentObjectFromPW4Data writes for a device.
                            dtmitem = persistentdata.GetItem("ProgId");
                            if (dtmitem != null) {
                                prgid = dtmitem.Value as string;
                            }
                            dtmitem = persistentdata.GetItem("DtmRootPath");
                            if (dtmitem != null) {
                                var dtmroot = dtmitem.Value as string;
                            }
                            dtmitem = persistentdata.GetItem(CPROJNODE_PW4_NAME);
                            if (dtmitem != null) {
                                name = dtmitem.Value as string;
                            }
                            dtmitem = persistentdata.GetItem("DtmId");
                            if (dtmitem != null) {
                                dtmid = dtmitem.Value as string;
                            }
                            // A stored device without a name cannot be matched and is reported to
                            // the user as an invalid project file.
                            if (string.IsNullOrEmpty(name)) {
                                throw new QuaneVelExceptionUserMessage(modMessage.GetMessage(m_MainLanguage, enumMessage.InvalidProjectFile));
                            }
                            foreach (IQuaneVelCatalogueNode catnode in PWBO.Catalogue.Collection) {
                                // An entry matches by name, or by catalogue id when one is stored.
                                // It must also have the stored ProgId either as its ProgId or as
                                // its root path, because root-path drivers were saved under that
                                // field.
                                if ((catnode.Name == name) || (dtmid != "" && dtmid == catnode.Id)) {
                                    if ((catnode.ProgId == prgid) || (catnode.DtmRootPath == prgid)) {
                                        cnode = catnode;
                                        break;
                                    }
                                }
                            }
                            // With no match, the user is told which stored name has no catalogue
                            // entry.
                            if (cnode == null) {
                                throw new QuaneVelExceptionUserMessage(modMessage.GetMessage(m_MainLanguage, enumMessage.CatalogueEntryNotFound, name));
                            }
                            // The stored data is passed as persistentdata, so CreateNode only
                            // rebuilds the host node and does not add a new DTM.
                            CreateNode(result, param.Result1, cnode, null, param.Result2, false);
                            success = true;
                        } else {
                            // A channel needs no catalogue match; it is rebuilt from the parent's
                            // protocols and its persistent data.
                            CreateChannel(result, param.Result1, null, persistentdata);
                            success = true;
                        }
                    } catch (Exception e) {
                        exception = e;
                    }
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else if (!success) {
                    result.SetAsCompleted(null, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginCreateNodeFromBlob(IQuaneVelProjectNode parentnode, IQuaneVelPersistentDataItem data, System.AsyncCallback callback, object state) {
            ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelPersistentDataItem> param = new ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelPersistentDataItem>(new AsyncResult<IQuaneVelProjectNode>(callback, state), "", parentnode, data);

            return AsyncResultFactory.StartAction(param, ActionCreateNodeFromBlob);
        }

        IQuaneVelProjectNode IQuaneVelDeviceInt.EndCreateNodeFromBlob(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<IQuaneVelProjectNode>(asyncResult);
        }

        /// <summary>
        /// Pastes one clipboard node under a parent: a device goes through CreateNode with its own
        /// catalogue entry, any other node type becomes a channel.
        /// </summary>
        private void ActionCreateNodeFromClipboard(object state) {
            try {
                PWDebug.TraceIn();

                ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelClipboardNode, bool> param = (ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelClipboardNode, bool>)state;
                AsyncResult<IQuaneVelProjectNode> result = (AsyncResult<IQuaneVelProjectNode>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Create node from clipboard";
                    try {
                        var clipboarddata = param.Result2;

                        if (clipboarddata.NodeTyp == QuaneVelEnumProjectNodeTyp.Device) {
                            // Result3 tells CreateNode whether this is the pasted root node; the
                            // bus-address flag keeps its default.
                            CreateNode(result, param.Result1, clipboarddata.CatalogueObject, clipboarddata, null, param.Result3);
                        } else {
                            CreateChannel(result, param.Result1, clipboarddata, null);
                        }
                        // CreateNode or CreateChannel has completed the result when no exception
                        // was thrown, so success only stops the null completion below.
                        success = true;

                    } catch (Exception e) {
                        exception = e;
                    }
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else if (!success) {
                    result.SetAsCompleted(null, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginCreateNodeFromClipboard(IQuaneVelProjectNode parentnode, IQuaneVelClipboardNode clipnode, bool rootnode, System.AsyncCallback callback, object state) {
            ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelClipboardNode, bool> param = new ActionParameterResult3<IQuaneVelProjectNode, IQuaneVelClipboardNode, bool>(new AsyncResult<IQuaneVelProjectNode>(callback, state), "", parentnode, clipnode, rootnode);

            return AsyncResultFactory.StartAction(param, ActionCreateNodeFromClipboard);
        }

        IQuaneVelProjectNode IQuaneVelDeviceInt.EndCreateNodeFromClipboard(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<IQuaneVelProjectNode>(asyncResult);
        }
        /// <summary>
        /// Converts one node of a legacy project into the current persistent layout. Result1 is the
        /// target item, Result2 the node's DTM id, Result4 the parent DTM id, Result5 the parent
        /// channel name, Result6 the child DTM ids and Result7 the legacy data text. A null target
        /// item means the project root: only the root node list is written.
        /// </summary>
        private void ActionCreatePersistentObjectFromPW4Data(object state) {
            try {
                PWDebug.TraceIn();
                var param = (ActionParameterResult7<IQuaneVelPersistentDataItem, string, string, string, string, ReadOnlyCollection<string>, string>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Create node from PW4 data";
                    try {
                        IQuaneVelPersistentDataItem ldataitem = param.Result1;

                        if (ldataitem != null) {
                            // The legacy record text is read as UTF-8 bytes.
                            using (var inmemstream = new MemoryStream(Encoding.UTF8.GetBytes(param.Result7))) {
                                using (var clstream = new PWDataReader(inmemstream, true)) {
                                    string nodetype = "", capt = "", prgid = "", name = "", tagname = "", clsid = "";

                                    // A missing type defaults to NODE. Every other value is
                                    // normalised to CHANNEL.
                                    clstream.GetValue(CPROJNODE_PW4_TYPE, out nodetype, CNODETYPE_PW4_NODE);
                                    if (nodetype == CNODETYPE_PW4_NODE) {
                                        nodetype = CNODETYPE_PW4_NODE;
                                    } else {
                                        nodetype = CNODETYPE_PW4_CHANNEL;
                                    }

                                    // The legacy class name is read as a ProgID and may be
                                    // replaced below.
                                    clstream.GetValue(CPROJNODE_PW4_CLASSNAME, out prgid, "");
                                    // The class name is resolved through the registry (ProgID,
                                    // then CLSID, then VersionIndependentProgID). If either lookup
                                    // is empty, the stored class name is kept.
                                    clsid = Convert.ToString(clsRegistry.GetRegValue(Registry.ClassesRoot, prgid, "Clsid", "", ""));
                                    // Example: class name P whose CLSID entry lists
                                    // VersionIndependentProgID Q is stored as Q; with no Clsid
                                    // under P, P is kept.
                                    if (!string.IsNullOrEmpty(clsid)) {
                                        var tmp = Convert.ToString(clsRegistry.GetRegValue(Registry.ClassesRoot, @"CLSID\" + clsid, "VersionIndependentProgID", "", ""));

                                        if (!string.IsNullOrEmpty(tmp)) {
                                            prgid = tmp;
                                        }
                                    }
                                    clstream.GetValue(CPROJNODE_PW4_NAME, out name, "");
                                    clstream.GetValue(CPROJNODE_PW4_TAGNAME, out tagname, "");
                                    if (nodetype == CNODETYPE_PW4_NODE) {
                                        byte[] dtmdatasream = null;
                                        // Result2 is this node's DTM id; it names every table item
                                        // written below.
                                        string dtmid = param.Result2;

                                        PWID.Interfaces.IQuaneVelPersistentDataItem dtmitem1 = null, dtmitem2, dtmitem3;
                                        DtmEngineeringData dtmengdata = new DtmEngineeringData();
                                        clsCatalogueNode catnode = null;

                                        // DTMTable and TopologyTable are created on first use and
                                        // shared by all imported nodes.
                                        dtmitem1 = m_PersistentDataItem.GetItem("DTMTable");
                                        if (dtmitem1 == null) {
                                            dtmitem1 = m_PersistentDataItem.AddItem("DTMTable", null);
                                        }
                                        // Writes the DTM instance data under the same item names
                                        // that CreateNode reads for an FDT 1.2 paste: "DTM_<id>"
                                        // then "DTMINSTANCEDATA_DTM_<id>".
                                        dtmitem2 = dtmitem1.AddItem("DTM_" + dtmid, null);
                                        dtmitem3 = dtmitem2.AddItem("DTMINSTANCEDATA_DTM_" + dtmid, null);
                                        dtmitem3.AddItem("FORMATID", "00000000-0000-0000-0000-000000000000");
                                        clstream.GetValue(CPROJNODE_PW4_DTM_DATASTREAM, out dtmdatasream);
                                        dtmitem3.AddItem("DATA_51CEA9DB-B5F5-4BE0-9B38-87E728EF7D88", dtmdatasream);
                                        dtmitem3.AddItem("DESCRIPTOR_51CEA9DB-B5F5-4BE0-9B38-87E728EF7D88", "");

                                        dtmengdata.DtmId = dtmid;
                                        // Needs an exact name and resolved-ProgId match. Without
                                        // one, empty engineering data is stored.
                                        foreach (IQuaneVelCatalogueNode catnode1 in m_PWBO.Catalogue.Collection) {
                                            // Matching uses the resolved ProgId, so a class name
                                            // that the registry does not resolve must equal the
                                            // catalogue ProgId exactly.
                                            if (catnode1.Name == name && catnode1.ProgId == prgid) {
                                                catnode = catnode1 as clsCatalogueNode;
                                                break;
                                            }
                                        }
                                        if (catnode != null) {
                                            dtmengdata.DeviceTypeInfo = catnode.TypeInfoProvider;
                                            dtmengdata.OriginalDeviceTypeInfo = catnode.TypeInfoProvider;
                                            // The legacy tag becomes the DTM's parameter tag.
                                            dtmengdata.XmlParameterTag = tagname;
                                            // One empty bus address is stored, so the driver
                                            // starts without a configured address.
                                            dtmengdata.DeviceBusAddress = new BusAddress[] { new BusAddress("", "") };
                                            // Serialised engineering data is stored beside the
                                            // instance data under ENGINEERINGDATA.
                                            dtmitem2.AddItem("ENGINEERINGDATA", dtmengdata.Serialize());
                                        } else {
                                            dtmitem2.AddItem("ENGINEERINGDATA", "");
                                        }

                                        IQuaneVelPersistentDataItem dtmitem4 = null;
                                        // The topology record holds the parent DTM and channel,
                                        // when given, and every child DTM id, so the topology can
                                        // be rebuilt when the frame project opens.
                                        TopologyNodeEngineeringData topnodedata = new TopologyNodeEngineeringData(dtmid);

                                        dtmitem4 = m_PersistentDataItem.GetItem("TopologyTable");
                                        if (dtmitem4 == null) {
                                            dtmitem4 = m_PersistentDataItem.AddItem("TopologyTable", null);
                                        }
                                        // Example: DTM id X gets TopologyTable, then TOPOLOGY_X,
                                        // then ENGINEERINGDATA.
                                        dtmitem2 = dtmitem4.AddItem("TOPOLOGY_" + dtmid, null);
                                        topnodedata.Type = TopologyNodeType.Default;
                                        // Result4 is the parent DTM id and is recorded only when
                                        // non-empty.
                                        if (!string.IsNullOrEmpty(param.Result4)) {
                                            topnodedata.ParentNodes.Add(param.Result4);
                                        }
                                        if (!string.IsNullOrEmpty(param.Result5)) {
                                            // The channel name serves as both the channel's id and
                                            // its label.
                                            topnodedata.ChannelIDs.Add(param.Result5);
                                            topnodedata.ChannelLabels.Add(param.Result5);
                                        }
                                        // Result6 must not be null; otherwise the loop throws and
                                        // the import ends with that exception.
                                        foreach (string chnodid in param.Result6) {
                                            topnodedata.ChildNodes.Add(chnodid);
                                        }
                                        dtmitem2.AddItem("ENGINEERINGDATA", topnodedata.Serialize());
                                    }

                                    using (var outmemstream = new MemoryStream()) {
                                        // The node type is passed to the writer as the record
                                        // type.
                                        using (var dbase2 = new PWDataWriter(outmemstream, nodetype, "50")) {
                                            DateTime date = System.DateTime.MinValue;
                                            string vl = "";
                                            bool blsglchn = false;
                                            int pairindex = 1;

                                            // Missing dates default to the time of import.
                                            clstream.GetValue(CPROJNODE_PW4_CREATIONDATE, out date, System.DateTime.Now);
                                            dbase2.AddData(CPROJNODE_PW4_CREATIONDATE, date);

                                            clstream.GetValue(CPROJNODE_PW4_CHANGEDATE, out date, System.DateTime.Now);
                                            dbase2.AddData(CPROJNODE_PW4_CHANGEDATE, date);

                                            if (nodetype == CNODETYPE_PW4_NODE) {
                                                // Device records keep caption, tag and address;
                                                // channel records keep name and the single-channel
                                                // flag instead.
                                                clstream.GetValue(CPROJNODE_PW4_CAPTION, out vl, "");
                                                dbase2.AddData(CPROJNODE_PW4_CAPTION, vl);

                                                // The tag read earlier is reused rather than read
                                                // again.
                                                dbase2.AddData(CPROJNODE_PW4_TAGNAME, tagname);

                                                clstream.GetValue(CPROJNODE_PW4_ADDRESS, out vl, "");
                                                dbase2.AddData(CPROJNODE_PW4_ADDRESS, vl);
                                            } else {
                                                clstream.GetValue(CPROJNODE_PW4_NAME, out vl, "");
                                                dbase2.AddData(CPROJNODE_PW4_NAME, vl);

                                                clstream.GetValue(CPROJNODE_PW4_SINGLECHANNEL, out blsglchn, false);
                                                dbase2.AddData(CPROJNODE_PW4_SINGLECHANNEL, blsglchn);
                                            }

                                            // The comment is kept for both node types.
                                            clstream.GetValue(CPROJNODE_PW4_COMMENT, out vl, "");
                                            dbase2.AddData(CPROJNODE_PW4_COMMENT, vl);

                                            // Copies numbered pairs DataId1/Data1, DataId2/Data2,
                                            // and so on, stopping at the first empty DataId.
                                            // Example: DataId1 and DataId2 present and DataId3
                                            // empty copies two pairs.
                                            while (true) {
                                                clstream.GetValue(CPROJNODE_PW4_DATAID + pairindex.ToString(), out vl, "");
                                                if (string.IsNullOrEmpty(vl)) {
                                                    break;
                                                }
                                                dbase2.AddData(CPROJNODE_PW4_DATAID + pairindex.ToString(), vl);

                                                clstream.GetValue(CPROJNODE_PW4_DATA + pairindex.ToString(), out vl, "");
                                                // A missing Data value is written as an empty text,
                                                // so each DataId keeps its partner.
                                                dbase2.AddData(CPROJNODE_PW4_DATA + pairindex.ToString(), vl);

                                                pairindex++;
                                            }

                                            // This Value is what ActionCreateNodeFromBlob tests to
                                            // choose between device and channel.
                                            ldataitem.Value = nodetype;

                                            if (nodetype == CNODETYPE_PW4_NODE) {
                                                // An empty DtmRootPath is stored, so later matching
                                                // relies on the ProgId.
                                                ldataitem.AddItem("ProgId", prgid);
                                                ldataitem.AddItem("DtmRootPath", "");
                                                ldataitem.AddItem(CPROJNODE_PW4_NAME, name);
                                                clstream.GetValue(CPROJNODE_PW4_VENDOR, out vl, "");
                                                // The vendor is copied from the legacy record, or
                                                // written empty when it is absent.
                                                ldataitem.AddItem(CPROJNODE_PW4_VENDOR, vl);
                                            }

                                            // Closed before ToArray, so everything written reaches
                                            // the stream before it is read back as text.
                                            dbase2.Close();
                                            // The rewritten record is stored as UTF-8 text under
                                            // Data, next to the lookup items.
                                            ldataitem.AddItem(CPROJNODE_PW4_DATA, Encoding.UTF8.GetString(outmemstream.ToArray()));
                                        }
                                    }
                                }
                            }
                        } else {
                            ProjectEngineeringData prjengdata = new ProjectEngineeringData();

                            foreach (string sSubNodeID in param.Result6) {
                                prjengdata.RootNodes.Add(sSubNodeID);
                            }
                            // Added directly to the persistent item that backs the frame project,
                            // next to DTMTable and TopologyTable.
                            m_PersistentDataItem.AddItem("ENGINEERINGDATA", prjengdata.Serialize());
                        }
                        success = true;
                    } catch (System.Exception e) {
                        exception = e;
                    }
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    // Completes with true on success; failures reach the caller as exceptions, not
                    // as false.
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }
        System.IAsyncResult IQuaneVelDeviceInt.BeginCreatePersistentObjectFromPW4Data(IQuaneVelPersistentDataItem dataitem, string id, string parentid, string parentdtmid, string parentchannelname, ReadOnlyCollection<string> childrendtmidsstring, string data, AsyncCallback callback, object state) {
            ActionParameterResult7<IQuaneVelPersistentDataItem, string, string, string, string, ReadOnlyCollection<string>, string> param = new ActionParameterResult7<IQuaneVelPersistentDataItem, string, string, string, string, ReadOnlyCollection<string>, string>(new AsyncResult<bool>(callback, state), "", dataitem, id, parentid, parentdtmid, parentchannelname, childrendtmidsstring, data);

            return AsyncResultFactory.StartAction(param, ActionCreatePersistentObjectFromPW4Data);
        }
        bool IQuaneVelDeviceInt.EndCreatePersistentObjectFromPW4Data(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        /// <summary>
        /// Deletes a device or channel node. For a device: its DTM is removed from the topology,
        /// then removed permanently (deletepermanent) or only disposed. A failed removal is retried
        /// forcibly and only logged. Its container entry is dropped, then its channels and the node
        /// are deleted. A failed topology removal aborts the delete and is reported. The two flags
        /// stop the DTM events triggered here from acting on the same node again.
        /// </summary>
        private void ActionDeleteNode(object state) {
            try {
                PWDebug.TraceIn();
                var param = (ActionParameterResult2<IQuaneVelProjectNode, bool>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Delete Node";
                    var projectnode = param.Result1;

                    // Both flags are set before any removal, so DTMRemoved and DTMParameterChanged
                    // events raised by the steps below are ignored.
                    m_TopologyRemoveActive = true;
                    m_RemoveId = projectnode.Id;
                    try {
                        if (projectnode is clsProjectNode) {
                            clsProjectNode projdev = projectnode as clsProjectNode;

                            // The node may refuse; then nothing is removed and the action
                            // completes with false.
                            success = projdev.PrepareDeleteNode();
                            if (success && projdev.DTMListItem != null) {
                                // The topology parent is the nearest non-channel ancestor, or null
                                // for a root device.
                                var topdevice = GetParentNode(projectnode);
                                string toptopdev = null;

                                if (topdevice != null) {
                                    toptopdev = topdevice.Id;
                                }
                                bool frmprj = param.Result2;

                                try {
                                    // The third argument passes the deletepermanent flag to the
                                    // topology removal as well.
                                    m_CCFrameProject.Topology.RemoveDTM(projectnode.Id, toptopdev, frmprj);
                                } catch (Exception e1) {
                                    // A topology failure goes to the host error list and stops the
                                    // delete; the DTM and the node stay.
                                    m_PWBO.ErrorHandler.BeginAdd(clsGuid.GetGuid(false), this, modMessage.GetMessage(m_MainLanguage, enumMessage.DeleteDtmFailed, e1.Message), null, null);
                                    success = false;
                                }
                                if (success) {
                                    try {
                                        if (frmprj) {
                                            m_CCFrameProject.DTMs.RemoveDTM(projectnode.Id, false);
                                        } else {
                                            m_CCFrameProject.DTMs.DisposeDTM(projectnode.Id, false);
                                        }
                                    } catch (Exception e1) {
                                        m_PWBO.Log.BeginAdd(clsGuid.GetGuid(false), this, null, QuaneVelEnumLogTyp.Ignore, "Remove dtm failed, remove dtm will be forced (Error=" + e1.Message + ")", null, null);
                                        try {
                                            if (frmprj) {
                                                m_CCFrameProject.DTMs.RemoveDTM(projectnode.Id, true);
                                            } else {
                                                m_CCFrameProject.DTMs.DisposeDTM(projectnode.Id, true);
                                            }
                                        } catch (Exception ex1) {
                                            m_PWBO.Log.BeginAdd(clsGuid.GetGuid(false), this, null, QuaneVelEnumLogTyp.Ignore, "Force Remove dtm failed (Error=" + ex1.Message + ")", null, null);
                                        }
                                    }
                                    // Monitor.Enter with a ref flag, so the lock is released only
                                    // if it was actually taken.
                                    bool lckflg = false;

                                    try {
                                        System.Threading.Monitor.Enter(m_FDTContainerList, ref lckflg);
                                        if (m_FDTContainerList.ContainsKey(projectnode.Id)) {
                                            m_FDTContainerList.Remove(projectnode.Id);
                                        }
                                    } finally {
                                        if (lckflg) {
                                            System.Threading.Monitor.Exit(m_FDTContainerList);
                                        }
                                    }
                                }
                            }

                            if (success) {
                                // Only children that are clsProjectNodeChannel are prepared and
                                // deleted; other children are left in place.
                                foreach (IQuaneVelProjectNode channelnode in projectnode.Children) {
                                    if (channelnode is clsProjectNodeChannel) {
                                        ((clsProjectNodeChannel)channelnode).PrepareDeleteNode();
                                        DeleteNode(channelnode, null);
                                    }
                                }
                            }
                        } else {
                            // Any node that is not a clsProjectNode must be a channel; the cast
                            // throws otherwise and the exception becomes the result.
                            success = ((clsProjectNodeChannel)projectnode).PrepareDeleteNode();
                        }
                        if (success) {
                            // A node that refused preparation, or whose topology removal failed,
                            // is not deleted.
                            DeleteNode(projectnode, null);
                        }
                    } catch (System.Exception e) {
                        exception = e;
                    }
                    // Reset on every path while the action lock is still held.
                    m_RemoveId = "";
                    m_TopologyRemoveActive = false;
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginDeleteNode(IQuaneVelProjectNode node, bool deletepermanent, System.AsyncCallback callback, object state) {
            ActionParameterResult2<IQuaneVelProjectNode, bool> param = new ActionParameterResult2<IQuaneVelProjectNode, bool>(new AsyncResult<bool>(callback, state), "", node, deletepermanent);

            return AsyncResultFactory.StartAction(param, ActionDeleteNode);
        }

        bool IQuaneVelDeviceInt.EndDeleteNode(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        event EventHandler<QuaneVelEventProjectNodeArgs> IQuaneVelDeviceInt.DeletedNodeEvent {
            add {
                lock (this) {
                    m_DeletedNodeEvent += value;
                }
            }
            remove {
                lock (this) {
                    m_DeletedNodeEvent -= value;
                }
            }
        }

        /// <summary>
        /// Tears down all device nodes and the frame project. Devices are collected first, so
        /// deleting them does not change the collection being walked. If the frame project keeps a
        /// DTM after DisposeRequest, its node's deletion is cancelled instead of deleting the node.
        /// </summary>
        private void ActionDestroyProject(object state) {
            try {
                PWDebug.TraceIn();
                var param = (ActionParameterResult1<bool>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;
                bool success = false;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Destroy project";
                    try {
                        List<clsProjectNode> devicenodes = new List<clsProjectNode>();

                        try {
                            // Walked from last to first. The cast keeps only device nodes, so
                            // channels and other node types are skipped.
                            for (int itm = m_PWBO.Project.Collection.Count - 1; itm >= 0; itm--) {
                                clsProjectNode devicenode = m_PWBO.Project.Collection[itm] as clsProjectNode;

                                if (devicenode != null) {
                                    devicenodes.Add(devicenode);
                                }
                            }
                            foreach (var devicenode in devicenodes) {
                                // Every collected device is prepared before the frame project is
                                // asked to close.
                                devicenode.PrepareDeleteNode();
                            }
                        } catch (System.Exception e) {
                            PWDebug.ShowData(this, 1, "Error on preparing removing project nodes: " + e.Message);
                        }
                        if (m_CCFrameProject != null) {
                            try {
                                // Result1 is the caller's force flag, passed through to the frame
                                // project.
                                m_CCFrameProject.DisposeRequest(param.Result1);
                                success = true;
                            } catch (System.Exception e) {
                                exception = e;
                            }
                        } else {
                            success = true;
                        }

                        // Runs whether or not DisposeRequest succeeded; an exception here is only
                        // logged and leaves the remaining devices as they are.
                        try {
                            foreach (clsProjectNode devicenode in devicenodes) {
                                if ((m_CCFrameProject.DTMs != null) && m_CCFrameProject.DTMs.Contains(devicenode.Id)) {
                                    devicenode.CancelDeleteNode();
                                } else {
                                    ReadOnlyCollection<IQuaneVelProjectNode> chcollection = devicenode.Children;

                                    if (chcollection != null) {
                                        // The cast assumes each child of a device is a channel.
                                        foreach (IQuaneVelProjectNode chnode in chcollection) {
                                            ((clsProjectNodeChannel)chnode).PrepareDeleteNode();
                                            DeleteNode(chnode, null);
                                        }
                                    }
                                    DeleteNode(devicenode, null);
                                }
                            }
                        } catch (System.Exception e) {
                            PWDebug.ShowData(this, 1, "Error on removing project nodes: " + e.Message);
                        }
                    } catch (System.Exception e) {
                        exception = e;
                    }
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginDestroyProject(bool force, System.AsyncCallback callback, object state) {
            ActionParameterResult1<bool> param = new ActionParameterResult1<bool>(new AsyncResult<bool>(callback, state), "", force);

            return AsyncResultFactory.StartAction(param, ActionDestroyProject);
        }

        bool IQuaneVelDeviceInt.EndDestroyProject(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// Replaces a project node's driver with another catalogue entry through
        /// clsActionExchangeDevice, which is started while the action lock is held.
        /// </summary>
        private void ActionExchangeProjectNode(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelCatalogueNode>)state;
                AsyncResult<IQuaneVelProjectNode> result = (AsyncResult<IQuaneVelProjectNode>)param.AsyncResult;
                Exception exception = null;

                if (System.Threading.Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT)) {
                    m_LockedAction = "Exchange project node";
                    try {
                        clsActionExchangeDevice actionexchangedevice = new clsActionExchangeDevice(PWPOUiKernel, this, param.Result1, param.Result2, result);

                        // The exchange object stays alive only when it started; a failed start
                        // disposes it here.
                        success = actionexchangedevice.StartAction();
                        if (!success) {
                            actionexchangedevice.Dispose();
                        }
                    } catch (System.Exception e) {
                        exception = e;
                    }
                    System.Threading.Monitor.Exit(m_ActionLockObject);
                } else {
                    exception = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }
                // A started exchange completes the result itself later. Only a failed start
                // completes it here, and then always with null: an exception thrown while starting
                // is reported as a null result, not as an error.
                if (!success) {
                    result.SetAsCompleted(null, false);
                } else if (exception != null) {
                    result.SetAsCompleted(exception, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginExchangeProjectNode(IQuaneVelProjectNode prjnod, IQuaneVelCatalogueNode cataloguenod, AsyncCallback callback, object state) {
            ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelCatalogueNode> param = new ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelCatalogueNode>(new AsyncResult<IQuaneVelProjectNode>(callback, state), "", prjnod, cataloguenod);

            return AsyncResultFactory.StartAction(param, ActionExchangeProjectNode);
        }

        IQuaneVelProjectNode IQuaneVelDeviceInt.EndExchangeProjectNode(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<IQuaneVelProjectNode>(asyncResult);
        }

        /// <summary>
        /// Moves "Icons" aside as "Icons.SAV", replacing any older backup, before the scan starts.
        /// The scan action completes the result; EndCatalogueScanFinished later deletes or restores
        /// the backup.
        /// </summary>
        private void ActionGetCatalogueNodes(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult1<CancellationToken>)state;
                AsyncResult<ReadOnlyCollection<IQuaneVelCatalogueNode>> result = (AsyncResult<ReadOnlyCollection<IQuaneVelCatalogueNode>>)param.AsyncResult;
                Exception exception = null;

                try {
                    string iconspath = Path.Combine(m_PWPOUiKernel.SystemInformation.CommonAppSettingsPath, "Icons");
                    string inactivpath;

                    if (Directory.Exists(iconspath)) {
                        inactivpath = iconspath + ".SAV";
                        if (Directory.Exists(inactivpath)) {
                            // An older backup is deleted first, because Directory.Move throws when
                            // the target exists.
                            Directory.Delete(inactivpath, true);
                        }
                        Directory.Move(iconspath, inactivpath);
                    }

                    // The cancellation token from BeginGetCatalogueNodes and a localised search
                    // text are handed to the scan.
                    var getcatalognodes = new clsActionGetCatalogNodes(this, result, param.Result1, m_MainLanguage.GetString("clsPWDO", "Search", "Suche FDT DTMs ..."));
                    getcatalognodes.StartAction();
                    success = true;
                } catch (System.Exception e) {
                    exception = e;
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else if (!success) {
                    result.SetAsCompleted(null, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginGetCatalogueNodes(CancellationToken canceltoken, AsyncCallback callback, object state) {
            ActionParameterResult1<CancellationToken> param = new ActionParameterResult1<CancellationToken>(new AsyncResult<ReadOnlyCollection<IQuaneVelCatalogueNode>>(callback, state), "", canceltoken);

            return AsyncResultFactory.StartAction(param, ActionGetCatalogueNodes);
        }

        ReadOnlyCollection<IQuaneVelCatalogueNode> IQuaneVelDeviceInt.EndGetCatalogueNodes(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndAction<ReadOnlyCollection<IQuaneVelCatalogueNode>>(asyncResult);
        }

        /// <summary>
        /// Runs on the host GUI thread (see BeginInitialise). Creates all collections and labels,
        /// reads the channel display settings, starts the FDT runtime and registers with the host
        /// database. The frame project itself is created only when the persistent object arrives in
        /// Database_AddPersistentObject. A failed runtime start still registers with the database
        /// and completes with false, not with an exception.
        /// </summary>
        private void ActionInitialise(object state) {
            try {
                // Initialisierung (globale Ressourcen)
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult1<IQuaneVelKernel>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;

                try {
                    // The kernel, its UI interface and its system information are stored first,
                    // because the language object and the registry path are built from them.
                    m_PWBO = param.Result1;
                    m_PWPOUiKernel = m_PWBO.UserInterface;
                    m_FDTContainerList = new Dictionary<string, clsFDTContainer>();


                    m_QuaneVel = m_PWPOUiKernel.SystemInformation;
                    m_MainLanguage = new clsLanguage(m_QuaneVel, "PWFDTLNG", "PWFDTENG.CHM");
                    m_CatNodeCol = new List<IQuaneVelCatalogueNode>();
                    // Collections that serve as locks elsewhere are created here, before any
                    // action or runtime callback can use them.
                    m_CCDeviceTypeCol = new Dictionary<string, DeviceTypeInfoEntry>();
                    m_DtmBehaviorCol = new Dictionary<string, clsDtmBehavior>();

                    {
                        string keyid;

                        // German defaults, replaced by SetLanguage. Classification keys are stored
                        // lower-cased, so GetLabel must be called with lcaseflag true for them.
                        m_LabelCol = new Dictionary<string, clsLabel>();
                        m_LabelCol.Add("HideChannels", new clsLabel("HideChannels", "Kanäle nicht anzeigen"));
                        m_LabelCol.Add("ShowChannels", new clsLabel("ShowChannels", "Kanäle anzeigen"));
                        m_LabelCol.Add("Channels", new clsLabel("Channels", "Kanäle"));
                        m_LabelCol.Add("ScanMenue", new clsLabel("ScanMenue", "Busteilnehmerliste"));
                        m_LabelCol.Add("pwParameter", new clsLabel("pwParameter", "&Parameter"));

                        // Example: the application id Offline gives the key "fdtOffline".
                        keyid = "fdt" + Fdt.ApplicationId.Offline.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "S&ollwert"));
                        keyid = "fdt" + Fdt.ApplicationId.AssetManagement.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Asset Management"));
                        keyid = "fdt" + Fdt.ApplicationId.AuditTrail.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Audit &Trail"));
                        keyid = "fdt" + Fdt.ApplicationId.Calibration.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Kalibrierung"));
                        keyid = "fdt" + Fdt.ApplicationId.Configuration.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Konfiguration"));
                        keyid = "fdt" + Fdt.ApplicationId.Diagnosis.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Diagnose"));
                        keyid = "fdt" + Fdt.ApplicationId.DoSimulation.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Simulation"));
                        keyid = "fdt" + Fdt.ApplicationId.Identification.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Identifizieren"));
                        keyid = "fdt" + Fdt.ApplicationId.MainOperation.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "&Hauptoperation"));
                        keyid = "fdt" + Fdt.ApplicationId.Management.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Netzwerk &Management"));
                        keyid = "fdt" + Fdt.ApplicationId.MeasuredValue.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Mess&wert"));
                        keyid = "fdt" + Fdt.ApplicationId.OfflineCompare.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Offline &Vergleich"));
                        keyid = "fdt" + Fdt.ApplicationId.OfflineParameterize.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Offline &Parametrierung"));
                        keyid = "fdt" + Fdt.ApplicationId.OnlineCompare.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Online &Vergleich"));
                        keyid = "fdt" + Fdt.ApplicationId.OnlineParameterize.ToString();
                        m_LabelCol.Add(keyid, new clsLabel(keyid, "Online &Parametrierung"));

                        keyid = "classificationId_flow";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Durchfluss"));
                        keyid = "classificationId_level";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Niveau"));
                        keyid = "classificationId_pressure";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Druck"));
                        keyid = "classificationId_temperature";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Temperatur"));
                        // Ventil
                        keyid = "classificationId_valve";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Ventil"));
                        keyid = "classificationId_positioner";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Stellungsregler"));
                        keyid = "classificationId_actuator";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Stellglied"));

                        // Motion
                        keyid = "classificationId_nc_rc";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Numerischer Controller"));
                        keyid = "classificationId_encoder";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Kodierer"));
                        keyid = "classificationId_speedDrive";
                        // Example: "classificationId_speedDrive" is stored under
                        // "classificationid_speeddrive", while the label keeps the original key
                        // for language lookups.
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Antrieb"));
                        keyid = "classificationId_hmi";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Benutzerinterface"));

                        // E/A
                        keyid = "classificationId_analogInput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Analog Eingang"));
                        keyid = "classificationId_analogOutput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Analog Ausgang"));
                        keyid = "classificationId_digitalInput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Digital Eingang"));
                        keyid = "classificationId_digitalOutput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Digital Ausgang"));

                        keyid = "classificationId_electrochemicalAnalyser";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Elektrochem. Analysegerät"));
                        keyid = "classificationId_dtmSpecific";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "DTM spezifisch"));
                        keyid = "classificationId_FDT";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "FDT"));
                        keyid = "classificationId_Universal";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Universal"));
                        keyid = "classificationId_Analyser";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Analysator"));
                        keyid = "classificationId_RemoteIO";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Remote I/O"));
                        keyid = "classificationId_AnalogCombinedIO";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Analog kombinierte I/O"));
                        keyid = "classificationId_DigitalCombinedIO";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Digital kombinierte I/O"));
                        keyid = "classificationId_Recorder";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Aufzeichner"));
                        keyid = "classificationId_Controller";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Regler"));
                        keyid = "classificationId_Angle";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Winkel"));
                        keyid = "classificationId_LimitSwitch";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Endschalter"));
                        keyid = "classificationId_Converter";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Konverter"));
                        keyid = "classificationId_Motor";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Motor"));
                        keyid = "classificationId_Switchboard";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Schalttafel"));
                        keyid = "classificationId_CircuitBreaker";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Trennschalter"));
                        keyid = "classificationId_PowerMonitoring";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Netzüberwachung"));
                        keyid = "classificationId_DistributionPanel";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Verteiler"));
                        keyid = "classificationId_Contactor";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Kontaktgeber"));
                        keyid = "classificationId_ProtectionStarter";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Motorschutzschalter"));
                        keyid = "classificationId_SoftStarter";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Sanftanlasser"));
                        keyid = "classificationId_Drive";
                        // Dictionary.Add throws on a duplicate key, so a classification id
                        // repeated in this list would make initialisation fail.
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Antrieb"));
                        keyid = "classificationId_AxisControl";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Axis control"));
                        keyid = "classificationId_MotorControlCenter";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Motor-Control-Center"));
                        keyid = "classificationId_ControlValve";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Regelventil"));
                        keyid = "classificationId_Electrical";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Elektrisch"));
                        keyid = "classificationId_Density";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Dichte"));
                        keyid = "classificationId_Quality";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Quality"));
                        keyid = "classificationId_SpeedOrRotaryFrequency";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Speed or rotary frequency"));
                        keyid = "classificationId_Radiation";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Strahlung"));
                        keyid = "classificationId_WeightMass";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Gewichtsmasse"));
                        keyid = "classificationId_DistanceOrPositionPresence";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Distance or position presence"));
                        keyid = "classificationId_PushButton";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Taster"));
                        keyid = "classificationId_Joystick";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Joystick"));
                        keyid = "classificationId_Keypad";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Tastenfeld"));
                        keyid = "classificationId_PilotLight";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Kontrolllampe"));
                        keyid = "classificationId_StackLight";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Stacklight"));
                        keyid = "classificationId_Display";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Anzeige"));
                        keyid = "classificationId_CombinedButtonsAndLights";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Combined buttons and lights"));
                        keyid = "classificationId_OperatorStation";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Leitstation"));
                        keyid = "classificationId_GeneralInput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Allgemeiner Eingang"));
                        keyid = "classificationId_GeneralOutput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Allgemeiner Ausgang"));
                        keyid = "classificationId_CombinedInputOutput";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Kombinierter Ein-/Ausgang"));
                        keyid = "classificationId_Relay";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Relais"));
                        keyid = "classificationId_Timer";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Zeitgeber"));
                        keyid = "classificationId_Scanner";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Scanner"));
                        keyid = "classificationId_ProgrammableController";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Programmable controller"));
                        keyid = "classificationId_CommunicationAdapter";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Kommunications-Adapter"));
                        keyid = "classificationId_Gateway";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "Gateway"));

                        keyid = "classificationId_notSpecified";
                        m_LabelCol.Add(keyid.ToLower(CultureInfo.InvariantCulture), new clsLabel(keyid, "nicht festgelegt"));
                    }
                    // The local-machine registry path from the system information is combined with
                    // the plug-in id string to read both channel settings, with NO as the default.
                    string cregpath = m_QuaneVel.LocalMachineRegistryPath;
                    string cregvalue;

                    // Any case of "YES" enables the setting; any other value, including a missing
                    // one, disables it.
                    cregvalue = clsRegistry.GetRegValueString(Registry.LocalMachine, cregpath + "\\PWDO\\", "{D9E8F758-745C-4729-B2A4-27BB838FA48D}", "DisplaySingleChannel", "NO");
                    // Example: "yes" and "Yes" enable the flag; "1" does not.
                    m_DisplaySingleChannel = (cregvalue.ToUpper() == "YES") ? true : false;
                    cregvalue = clsRegistry.GetRegValueString(Registry.LocalMachine, cregpath + "\\PWDO\\", "{D9E8F758-745C-4729-B2A4-27BB838FA48D}", "ChannelVisibleOnCreation", "NO");
                    m_ChannelVisibleOnCreation = (cregvalue.ToUpper() == "YES") ? true : false;

                    // jetzt noch Common Component Runtime-Frame starten und verbinden
                    success = InitializeCommonComponent();
                    m_PWBO.Database.BeginAddPersistentObject(this, Database_AddPersistentObject, null);
                    // The save and update handlers are removed again in ActionTerminate.
                    m_PWBO.Database.BeforeSaveEvent += Database_BeforeSaveEvent;
                    m_PWBO.Database.UpdatedEvent += Database_UpdatedEvent;

                    // Runs last, so all labels exist before they are translated.
                    SetLanguage(PWPOUiKernel.Language);
                } catch (System.Exception e) {
                    exception = e;
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }
        System.IAsyncResult IQuaneVelDeviceInt.BeginInitialise(IQuaneVelKernel kernel, AsyncCallback callback, object state) {
            // The factory is initialised with the kernel before the first action is started.
            AsyncResultFactory.Initialize(kernel);
            ActionParameterResult1<IQuaneVelKernel> param = new ActionParameterResult1<IQuaneVelKernel>(new AsyncResult<bool>(callback, state), "", kernel);

            return AsyncResultFactory.StartAction(param, ActionInitialise, kernel.UserInterface.GUIThreadInvoker);
        }
        bool IQuaneVelDeviceInt.EndInitialise(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        int IQuaneVelDeviceInt.Language {
            get {
                // Valid only after ActionInitialise has created m_MainLanguage.
                return m_MainLanguage.SelectedLCID;
            }
        }

        /// <summary>
        /// Moves a device to a new parent. The DTM is removed from the topology under its old
        /// device and then added again, and the host tree is re-parented only after both steps
        /// succeed. The channel is chosen like in CreateNode: the channel itself, the only channel,
        /// the only protocol match, or the user's choice. Does not take the action lock.
        /// </summary>
        void ActionMoveNode(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelProjectNode>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;

                try {
                    IQuaneVelProjectNode projectnode = param.Result1;
                    IQuaneVelProjectNode newparentnode = param.Result2;
                    // The old channel is the node's first parent; the old device is its first
                    // non-channel ancestor.
                    IQuaneVelProjectNode topdeviceold = GetParentNode(projectnode), chnnodeold = null, topdevicenodenew = newparentnode;
                    IQuaneVelProjectNode chnnodenew = null;
                    string chnname = null;

                    // Fails without an error when the node has no non-channel ancestor or no new
                    // parent is given.
                    success = (topdeviceold != null && newparentnode != null);
                    if (success) {
                        chnnodeold = projectnode.Parents[0];
                        if (newparentnode.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel) {
                            chnname = newparentnode.DeviceName;
                            chnnodenew = newparentnode;
                            // For a channel target, the target's first parent is the new topology
                            // device.
                            topdevicenodenew = newparentnode.Parents[0];
                        } else {
                            var chlist = newparentnode.Children;

                            // Example: a device with channels A and B, where only B supports a
                            // required protocol, takes the node into B without asking the user.
                            if (chlist.Count == 1) {
                                chnname = chlist[0].DeviceName;
                                chnnodenew = chlist[0];
                            } else {
                                List<IQuaneVelProjectNode> chnnods = new List<IQuaneVelProjectNode>();
                                ReadOnlyCollection<QuaneVelProtocol> reqprot = projectnode.CatalogueObject.RequiredProtocols;
                                ReadOnlyCollection<QuaneVelProtocol> prot;
                                bool chadd;

                                foreach (IQuaneVelProjectNode chnnod in chlist) {
                                    prot = chnnod.CatalogueObject.SupportedProtocols;
                                    chadd = false;
                                    foreach (QuaneVelProtocol p in prot) {
                                        foreach (QuaneVelProtocol rp in reqprot) {
                                            if (p.Id == rp.Id) {
                                                chadd = true;
                                                break;
                                            }
                                        }
                                        if (chadd) {
                                            break;
                                        }
                                    }
                                    if (chadd) {
                                        chnnods.Add(chnnod);
                                    }
                                }
                                if (chnnods.Count > 0) {
                                    if (chnnods.Count == 1) {
                                        chnname = chnnods[0].DeviceName;
                                        chnnodenew = chnnods[0];
                                    } else {
                                        using (var chsel = new clsDTMChannelSelector(this, chnnods.AsReadOnly())) {
                                            chnname = chsel.SelectChannel();
                                        }
                                        success = !string.IsNullOrEmpty(chnname);
                                        if (!success) {
                                            exception = new QuaneVelExceptionUserCancel();
                                        } else {
                                            foreach (IQuaneVelProjectNode chnnod in chnnods) {
                                                if (chnnod.DeviceName == chnname) {
                                                    chnnodenew = chnnod;
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                    if (success) {
                        try {
                            m_CCFrameProject.Topology.RemoveDTM(projectnode.Id, topdeviceold.Id, false);
                        } catch (Exception e) {
                            exception = e;
                            success = false;
                        }
                    }
                    if (success) {
                        // Suppresses implicit node creation from the NodeAdded event raised by
                        // this add.
                        m_TopologyAddActive = true;
                        try {
                            // The last argument true validates the add, as CreateNode does for
                            // fresh nodes.
                            var topnode = m_CCFrameProject.Topology.AddDTM(projectnode.Id, topdevicenodenew.Id, chnname, true);

                            success = (topnode != null);
                        } catch (Exception e) {
                            exception = e;
                            success = false;
                        }
                        m_TopologyAddActive = false;
                    }
                    if (success) {
                        IAsyncResult ass = null;

                        // The host tree is changed only after the topology has accepted the move.
                        ass = ((IQuaneVelProjectNodeInt)chnnodeold).BeginOnRemoveChild(projectnode, null, null);

                        ((IQuaneVelProjectNodeInt)chnnodeold).EndOnRemoveChild(ass);

                        ass = ((IQuaneVelProjectNodeInt)chnnodenew).BeginOnAddChild(projectnode, null, null);
                        ((IQuaneVelProjectNodeInt)chnnodenew).EndOnAddChild(ass);

                        (projectnode as clsProjectNode).SetParentNode(chnnodenew);
                    }
                } catch (Exception e) {
                    exception = e;
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginMoveNode(IQuaneVelProjectNode node, IQuaneVelProjectNode newparentnode, System.AsyncCallback callback, object state) {
            ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelProjectNode> param = new ActionParameterResult2<IQuaneVelProjectNode, IQuaneVelProjectNode>(new AsyncResult<bool>(callback, state), "", node, newparentnode);

            return AsyncResultFactory.StartAction(param, ActionMoveNode);
        }

        bool IQuaneVelDeviceInt.EndMoveNode(System.IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }
        event EventHandler<QuaneVelEventActionMoveProjectNodeArgs> IQuaneVelDeviceInt.MovedNodeEvent {
            add {
                lock (this) {
                    m_MovedNodeEvent += value;
                }
            }
            remove {
                lock (this) {
                    m_MovedNodeEvent -= value;
                }
            }
        }

        void ActionRegisterType(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult1<Type>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;

                try {
                    // The type's GUID is what gets registered; m_CCRuntimeFrame must be running
                    // for this call.
                    m_CCRuntimeFrame.RegisterPrivateInterface(param.Result1.GUID);
                    success = true;
                } catch (System.Exception e) {
                    exception = e;
                }

                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginRegisterType(Type type, AsyncCallback callback, object state) {
            ActionParameterResult1<Type> param = new ActionParameterResult1<Type>(new AsyncResult<bool>(callback, state), "", type);

            return AsyncResultFactory.StartAction(param, ActionRegisterType);
        }

        bool IQuaneVelDeviceInt.EndRegisterType(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        private void ActionSetLanguage(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameterResult1<int>)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;

                try {
                    SetLanguage(param.Result1);
                    success = true;
                } catch (System.Exception e) {
                    exception = e;
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        System.IAsyncResult IQuaneVelDeviceInt.BeginSetLanguage(int languageid, AsyncCallback callback, object state) {
            ActionParameterResult1<int> param = new ActionParameterResult1<int>(new AsyncResult<bool>(callback, state), "", languageid);

            return AsyncResultFactory.StartAction(param, ActionSetLanguage);
        }

        bool IQuaneVelDeviceInt.EndSetLanguage(IAsyncResult asyncResult) {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        void ActionTerminate(object state) {
            try {
                PWDebug.TraceIn();
                bool success = false;
                var param = (ActionParameter)state;
                AsyncResult<bool> result = (AsyncResult<bool>)param.AsyncResult;
                Exception exception = null;

                try {
                    // The persistent object is removed without waiting for the result.
                    m_PWBO.Database.BeginRemovePersistentObject(this, null, null);
                    m_PWBO.Database.BeforeSaveEvent -= Database_BeforeSaveEvent;
                    m_PWBO.Database.UpdatedEvent -= Database_UpdatedEvent;
                    success = TerminateCommonComponent();
                } catch (System.Exception e) {
                    exception = e;
                }
                if (exception != null) {
                    result.SetAsCompleted(exception, false);
                } else {
                    result.SetAsCompleted(success, false);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }
        /// <summary>
        /// The factory is shut down before the terminate action is started.
        /// </summary>
        System.IAsyncResult IQuaneVelDeviceInt.BeginTerminate(AsyncCallback callback, object state) {
            AsyncResultFactory.Terminate();
            ActionParameter param = new ActionParameter(new AsyncResult<bool>(callback, state), "");

            return AsyncResultFactory.StartAction(param, ActionTerminate);
        }
        void IQuaneVelDeviceInt.EndTerminate(IAsyncResult asyncResult) {
            // The boolean result is discarded by this void End method.
            AsyncResultFactory.EndActionBool(asyncResult);
        }
        #endregion

        #region IDTMCallbackInterceptor implementation

        /// <summary>
        /// Keeps one wrapper per DTM id. A repeated request rebinds the existing wrapper to the new
        /// runtime container, so observers registered on it survive.
        /// </summary>
        IFdtContainer IDTMCallbackInterceptor.GetEnvironment(string dtmId, IFdtContainer fdtContainer) {
            clsFDTContainer fdtContainerW = null;
            bool lockflg = false;

            try {
                System.Threading.Monitor.Enter(m_FDTContainerList, ref lockflg);
                if (m_FDTContainerList.ContainsKey(dtmId)) {
                    fdtContainerW = m_FDTContainerList[dtmId];
                    fdtContainerW.SetFdtContainer(fdtContainer);
                } else {
                    fdtContainerW = new clsFDTContainer(this, fdtContainer);
                    // Entries are removed again only in ActionDeleteNode.
                    m_FDTContainerList.Add(dtmId, fdtContainerW);
                }
            } finally {
                if (lockflg) {
                    System.Threading.Monitor.Exit(m_FDTContainerList);
                }
            }
            return fdtContainerW;
        }

        /// <summary>
        /// Stored for later use; this class does not read it.
        /// </summary>
        void IDTMCallbackInterceptor.SetStatemachine(IDTMStatemachineManipulator stateMachineManipulator) {
            m_StateMachine = stateMachineManipulator;
        }

        #endregion

        #region IEnvironment implementation

        IDBAdapter2 IEnvironment.Database {
            get {
                // The runtime reaches the host database through this adapter; it is null before
                // initialisation and after termination.
                return m_CCDbAdapter;
            }
        }

        IDTMCallbackInterceptor IEnvironment.CallbackInterceptor {
            get {
                return this;
            }
        }

        IClrExtensionManager IEnvironment.ClrExtensionManager {
            get {
                // None of these optional runtime services is provided by this class.
                return null;
            }
        }

        public IEnvironmentGui EnvironmentGui {
            get {
                return this;
            }
        }

        IEnvironmentCommChannels IEnvironment.EnvironmentCommChannels {
            get {
                return null;
            }
        }

        IMultiUserEnvironment IEnvironment.MultiUserEnvironment {
            get {
                return null;
            }
        }

        ICustomBusAddressProvider IEnvironment.CustomBusAddressProvider {
            get {
                return null;
            }
        }

        #endregion

        #region IEnvironmentGui implementation

        /// <summary>
        /// Always returns the DTM's default caption unchanged.
        /// </summary>
        string IEnvironmentGui.GetWindowCaption(string dtmId, string defaultCaption, bool defaultCaptionIsApplicationId) {
            return defaultCaption;
        }

        /// <summary>
        /// Shows the DTM's dialog as a modal host window and returns the control, or null when the
        /// node is unknown or the window could not be shown. The node is told the outcome with the
        /// window id, "" when not shown. A shown dialog counts toward m_DialogTriggerCount.
        /// </summary>
        IEnvironmentDialog IEnvironmentGui.OpenDialog(string dtmId, string caption, bool captionIsApplicationId, bool sizable, IEnvironmentWindowCallback callback) {
            clsProjectNode projnode;
            ctrlFDTUserControl fdtControl = null;

            try {
                PWDebug.TraceIn();
                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode; ;
                if (projnode != null) {
                    IAsyncResult ar = null;
                    string invokeId = "";
                    Exception exception = null;

                    fdtControl = new ctrlFDTUserControl(projnode, callback, sizable, "");
                    // The node is the window source, and its own OpenWindowCallback is passed to
                    // the host.
                    ar = m_PWPOUiKernel.BeginShowModalWindow(clsGuid.GetGuid(false), projnode, QuaneVelEnumUserinterfaceType.Others, "", null, fdtControl, true, projnode.QuaneVelUIKernel_OpenWindowCallback, null);
                    if (ar != null) {
                        try {
                            invokeId = m_PWPOUiKernel.EndShowModalWindow(ar);
                        }
                        catch (QuaneVelException e) {
                            exception = e;
                        }
                        catch (Exception e) {
                            PWDebug.ShowException(e);
                            exception = e;
                        }
                        // An empty invoke id or an unknown window means nothing was shown, so the
                        // control is disposed and null is returned.
                        if (invokeId == "") {
                            fdtControl.Dispose();
                            fdtControl = null;
                        } else {
                            var window = m_PWPOUiKernel.GetWindow(invokeId);

                            if (window == null) {
                                fdtControl.Dispose();
                                fdtControl = null;
                            } else {
                                fdtControl.SetModalWnd(window);
                            }
                        }
                        if (fdtControl != null) {
                            TriggerDialogTriggerCount();
                        }
                    } else {
                        fdtControl.Dispose();
                        fdtControl = null;
                    }
                    // Called whether or not a window was shown, so the node learns the outcome
                    // either way.
                    projnode.OnOpenWindow(invokeId, exception);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
            return fdtControl;
        }

        DTMDialog.ResultMessageEnum IEnvironmentGui.ShowDialog(string dtmId, string text, string caption, DTMDialog.MessageButtonsEnum buttons, DTMDialog.MessageTypeEnum typ, DTMDialog.DefaultMessageButtonsEnum defaultButton, string helpFile, string helpContext) {
            DTMDialog.ResultMessageEnum result = DTMDialog.ResultMessageEnum.None;

            try {
                PWDebug.TraceIn();
                PWID.Interfaces.IQuaneVelProjectNode projnode = m_PWBO.Project.GetProjectNode(dtmId);
                QuaneVelEnumMessageTypes mssgtyp;

                switch (defaultButton) {
                    case DTMDialog.DefaultMessageButtonsEnum.Abort:
                    case DTMDialog.DefaultMessageButtonsEnum.Retry:
                    case DTMDialog.DefaultMessageButtonsEnum.Ignore:
                    case DTMDialog.DefaultMessageButtonsEnum.Ok:
                    case DTMDialog.DefaultMessageButtonsEnum.Cancel:
                    case DTMDialog.DefaultMessageButtonsEnum.Yes:
                    case DTMDialog.DefaultMessageButtonsEnum.No:
                        // The preset result is the default button's value plus one, so this
                        // mapping relies on the two runtime enums being offset by one. Unknown
                        // defaults give 0. The preset is returned when no node exists or no box is
                        // shown.
                        result = (DTMDialog.ResultMessageEnum)((int)defaultButton + 1);
                        break;
                    default:
                        result = DTMDialog.ResultMessageEnum.None;
                        break;
                }
                if (projnode != null) {
                    // Information is the default for any message type not listed below.
                    mssgtyp = QuaneVelEnumMessageTypes.Information;
                    // The node caption is prefixed, e.g. "Pump 1 - Warning".
                    if (projnode.Caption != "") {
                        caption = projnode.Caption + " - " + caption;
                    }
                    switch (typ) {
                        case DTMDialog.MessageTypeEnum.Exclamation:
                            mssgtyp = QuaneVelEnumMessageTypes.Warning;
                            break;
                        case DTMDialog.MessageTypeEnum.Information:
                            mssgtyp = QuaneVelEnumMessageTypes.Information;
                            break;
                        case DTMDialog.MessageTypeEnum.Question:
                            mssgtyp = QuaneVelEnumMessageTypes.Question;
                            break;
                        case DTMDialog.MessageTypeEnum.Critical:
                            mssgtyp = QuaneVelEnumMessageTypes.vbCritical;
                            break;
                    }
                    // The Help case adds no button flag to the message type.
                    switch (buttons) {
                        case DTMDialog.MessageButtonsEnum.Abort:
                            mssgtyp |= QuaneVelEnumMessageTypes.AbortRetryIgnore;
                            switch (defaultButton) {
                                case DTMDialog.DefaultMessageButtonsEnum.Retry:
                                    // Example: AbortRetryIgnore with Retry as default adds
                                    // Default2, with Ignore adds Default3; with Abort nothing is
                                    // added.
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default2;
                                    break;
                                case DTMDialog.DefaultMessageButtonsEnum.Ignore:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default3;
                                    break;
                            }
                            break;
                        case DTMDialog.MessageButtonsEnum.Help:
                            break;
                        case DTMDialog.MessageButtonsEnum.OkCancel:
                            mssgtyp |= QuaneVelEnumMessageTypes.OkCancel;
                            switch (defaultButton) {
                                case DTMDialog.DefaultMessageButtonsEnum.Cancel:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default2;
                                    break;
                            }
                            break;
                        case DTMDialog.MessageButtonsEnum.RetryCancel:
                            mssgtyp |= QuaneVelEnumMessageTypes.RetryCancel;
                            switch (defaultButton) {
                                case DTMDialog.DefaultMessageButtonsEnum.Cancel:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default2;
                                    break;
                            }
                            break;
                        case DTMDialog.MessageButtonsEnum.YesNo:
                            mssgtyp |= QuaneVelEnumMessageTypes.YesNo;
                            switch (defaultButton) {
                                case DTMDialog.DefaultMessageButtonsEnum.No:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default2;
                                    break;
                            }
                            break;
                        case DTMDialog.MessageButtonsEnum.YesNoCancel:
                            mssgtyp |= QuaneVelEnumMessageTypes.YesNoCancel;
                            switch (defaultButton) {
                                case DTMDialog.DefaultMessageButtonsEnum.No:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default2;
                                    break;
                                case DTMDialog.DefaultMessageButtonsEnum.Cancel:
                                    mssgtyp |= QuaneVelEnumMessageTypes.Default3;
                                    break;
                            }
                            break;
                    }
                    // Counted before the box is shown, so CreateNode sees a dialog even when the
                    // user cancels it.
                    TriggerDialogTriggerCount();
                    // Critical messages with only a Help button go to the host error list instead
                    // of a message box and count as Ok.
                    if ((typ == DTMDialog.MessageTypeEnum.Critical) && (buttons == DTMDialog.MessageButtonsEnum.Help)) {
                        var ias = m_PWBO.ErrorHandler.BeginAdd(clsGuid.GetGuid(false), projnode, text, null, null);
                        if (ias != null) {
                            m_PWBO.ErrorHandler.EndAdd(ias);
                            // If EndAdd is not reached, the result stays at the preset from the
                            // default button.
                            result = DTMDialog.ResultMessageEnum.Ok;
                        }
                    } else {
                        var ias = m_PWPOUiKernel.BeginShowMessageBox(clsGuid.GetGuid(false), projnode, text, caption, mssgtyp, null, null);
                        if (ias != null) {
                            // Host answers not listed keep the preset from the default button.
                            switch (m_PWPOUiKernel.EndShowMessageBox(ias)) {
                                case QuaneVelEnumMessageReturn.Ok:
                                    result = DTMDialog.ResultMessageEnum.Ok;
                                    break;
                                case QuaneVelEnumMessageReturn.Cancel:
                                    result = DTMDialog.ResultMessageEnum.Cancel;
                                    break;
                                case QuaneVelEnumMessageReturn.Yes:
                                    result = DTMDialog.ResultMessageEnum.Yes;
                                    break;
                                case QuaneVelEnumMessageReturn.Ignore:
                                    result = DTMDialog.ResultMessageEnum.Ignore;
                                    break;
                                case QuaneVelEnumMessageReturn.Abort:
                                    result = DTMDialog.ResultMessageEnum.Abort;
                                    break;
                                case QuaneVelEnumMessageReturn.No:
                                    result = DTMDialog.ResultMessageEnum.No;
                                    break;
                                case QuaneVelEnumMessageReturn.Retry:
                                    result = DTMDialog.ResultMessageEnum.Retry;
                                    break;
                            }
                        }
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
            return result;
        }

        Fdt.Frame.Ui.IProgressUi IEnvironmentGui.ShowProgress(string dtmId, string caption, Fdt.Frame.Ui.CancelEventHandler cancelCallback) {
            // A new progress object is created for each call, bound to the DTM id, the caption and
            // the runtime's cancel callback.
            clsProgress progress = new clsProgress(this, dtmId, caption, cancelCallback);

            return progress;
        }

        /// <summary>
        /// Without a registered callback, returns the runtime's unexpectedError flag unchanged.
        /// </summary>
        bool IEnvironmentGui.NotifyUiFunctionFailedToClose(string dtmId, Fdt.Dtm.Functions.UiFunction uiFunction, string dtmTag, bool unexpectedError) {
            bool success = unexpectedError;
            Func<bool, bool> failcalback = null;
            string nkey;

            lock (m_LockObject) {
                // Example: DTM "D" with function id F gives key "D_F", the same form that
                // AddUICloseFailCallback builds from its two strings.
                nkey = dtmId + "_" + uiFunction.FunctionId.ToString();
                if (m_UICloseFailCallbackList.ContainsKey(nkey)) {
                    failcalback = m_UICloseFailCallbackList[nkey];
                }
            }
            if (failcalback != null) {
                // The callback runs outside the lock, and its return value is passed back to the
                // runtime.
                success = failcalback(unexpectedError);
            }
            return success;
        }

        /// <summary>
        /// Opens a DTM window. It is placed inside the node's own window or an external control
        /// when possible. Otherwise an open window with the same node, type and "FUNCTIONID="
        /// option is brought forward and the new control discarded, or a new host window is shown.
        /// Every path that does not show the control disposes it.
        /// </summary>
        private void ActionOpenWindow(object state) {
            try {
                PWDebug.TraceIn();
                bool rslt;
                // Result1 is the node, Result2 the control, Result3 the caption, Result4 the
                // function id, Result5 whether the caption is an application id.
                var param = (ActionParameterResult5<clsProjectNode, ctrlFDTUserControl, string, string, bool>)state;
                AsyncResultNoResult result = (AsyncResultNoResult)param.AsyncResult;
                Exception exception = null;

                try {
                    clsProjectNode projnode = param.Result1;
                    ctrlFDTUserControl fdtControl = param.Result2;
                    string caption = param.Result3, functionid = param.Result4;
                    bool captionisid = param.Result5;

                    // The node's own window is tried first, then an external control slot in the
                    // UI kernel.
                    rslt = projnode.SetGetWindowControlUserControl(fdtControl);
                    if (!rslt) rslt = (m_PWPOUiKernel as IQuaneVelUIKernelInt).SetExternalControl(projnode, fdtControl);
                    if (!rslt) {
                        QuaneVelEnumUserinterfaceType usrtyp = QuaneVelEnumUserinterfaceType.Others;
                        string opt = "";
                        string invokeId = "";

                        if (captionisid) {
                            // Only a caption that is an application id selects a specific window
                            // type; other captions use Others.
                            usrtyp = clsFdtHelpers.GetUserInterfaceType(caption);
                        }
                        opt = "FUNCTIONID=" + functionid;
                        PWID.Interfaces.IQuaneVelWindow win = null;
                        var winlist = m_PWPOUiKernel.WindowCollection;

                        foreach (PWID.Interfaces.IQuaneVelWindow lwin in winlist) {
                            // Example: opening function F a second time on the same node finds the
                            // window whose UiTypInfo is "FUNCTIONID=F" and brings it forward
                            // instead of opening another.
                            if (lwin.Source == projnode && lwin.UiTyp == usrtyp && lwin.UiTypInfo == opt) {
                                win = lwin;
                                break;
                            }
                        }
                        if (win == null) {
                            var ias = m_PWPOUiKernel.BeginShowWindow(clsGuid.GetGuid(false), projnode, usrtyp, opt, fdtControl, null, null);
                            if (ias != null) {
                                try {
                                    invokeId = m_PWPOUiKernel.EndShowWindow(ias);
                                }
                                catch (QuaneVelException e) {
                                    exception = e;
                                }
                                catch (Exception e) {
                                    exception = e;
                                    PWDebug.ShowException(e);
                                }
                                if (invokeId == "") {
                                    fdtControl.Dispose();
                                    fdtControl = null;
                                }
                            } else {
                                fdtControl.Dispose();
                                fdtControl = null;
                            }
                        } else {
                            fdtControl.Dispose();
                            fdtControl = null;
                            win.BeginShow(clsGuid.GetGuid(false), null, null);
                            invokeId = win.Id;
                        }
                        // Reached only when the control was not embedded; the embedded paths do
                        // not call OnOpenWindow.
                        projnode.OnOpenWindow(invokeId, exception);
                    }
                }
                catch (System.Exception e) {
                    exception = e;
                }
                // Completes with the exception from showing the window, if any, otherwise with
                // null.
                result.SetAsCompleted(exception, false);
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Synchronous form of ActionOpenWindow. Returns the control only when it is in use,
        /// otherwise null.
        /// </summary>
        IEnvironmentWindow IEnvironmentGui.OpenWindow(string dtmId, string caption, string functionId, bool isDefaultOfflineWindow, bool isDefaultOnlineWindow, bool captionIsApplicationId, bool sizable, IEnvironmentWindowCallback callback) {
            clsProjectNode projnode;
            ctrlFDTUserControl fdtControl = null;

            try {
                PWDebug.TraceIn();
                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode; ;
                if (projnode != null) {
                    // Unlike OpenDialog, this control is given the function id.
                    fdtControl = new ctrlFDTUserControl(projnode, callback, sizable, functionId);

                    Exception exception = null;
                    bool rslt;

                    rslt = projnode.SetGetWindowControlUserControl(fdtControl);
                    if (!rslt) rslt = (m_PWPOUiKernel as IQuaneVelUIKernelInt).SetExternalControl(projnode, fdtControl);
                    if (!rslt) {
                        QuaneVelEnumUserinterfaceType usrtyp = QuaneVelEnumUserinterfaceType.Others;
                        string opt = "";
                        string invokeId = "";

                        if (captionIsApplicationId) {
                            usrtyp = clsFdtHelpers.GetUserInterfaceType(caption);
                        }
                        opt = "FUNCTIONID=" + functionId;
                        PWID.Interfaces.IQuaneVelWindow win = null;
                        var winlist = m_PWPOUiKernel.WindowCollection;

                        foreach (PWID.Interfaces.IQuaneVelWindow lwin in winlist) {
                            if (lwin.Source == projnode && lwin.UiTyp == usrtyp && lwin.UiTypInfo == opt) {
                                win = lwin;
                                break;
                            }
                        }
                        if (win == null) {
                            IAsyncResult ar;

                            ar = m_PWPOUiKernel.BeginShowWindow(clsGuid.GetGuid(false), projnode, usrtyp, opt, fdtControl, null, null);
                            if (ar != null) {
                                try {
                                    invokeId = m_PWPOUiKernel.EndShowWindow(ar);
                                }
                                catch (QuaneVelException e) {
                                    exception = e;
                                }
                                catch (Exception e) {
                                    exception = e;
                                    PWDebug.ShowException(e);
                                }
                                if (invokeId == "") {
                                    fdtControl.Dispose();
                                    fdtControl = null;
                                }
                            } else {
                                fdtControl.Dispose();
                                fdtControl = null;
                            }
                        } else {
                            // An existing window is reused: the new control is disposed, null is
                            // returned, and the old window is shown again.
                            fdtControl.Dispose();
                            fdtControl = null;
                            win.BeginShow(clsGuid.GetGuid(false), null, null);
                            invokeId = win.Id;
                        }
                        projnode.OnOpenWindow(invokeId, exception);
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
            return fdtControl;
        }


        #endregion

        #region ILogEventListener implementation

        /// <summary>
        /// Log lines are attached to the project node of the reporting DTM when it can be found,
        /// otherwise to this plug-in.
        /// </summary>
        void ILogEventListener.LogEvent(OEMFDTContainer.Runtime.LogEvent eventData) {
            // Example: source S, type Warning and message M give "CC S Warning: M".
            StringBuilder reportline = new StringBuilder("CC ");
            IQuaneVelDescriptor groupitem = null;

            if (!string.IsNullOrEmpty(eventData.Source)) {
                reportline.Append(eventData.Source);
                reportline.Append(" ");
            }
            reportline.Append(eventData.Type.ToString());
            reportline.Append(": ");
            reportline.Append(eventData.Message);
            if (!string.IsNullOrEmpty(eventData.DtmId)) {
                try {
                    // A failed lookup is swallowed; the line is then attached to this plug-in.
                    groupitem = m_PWBO.Project.GetProjectNode(eventData.DtmId);
                } catch {
                }
            }
            if (groupitem == null) {
                groupitem = this;
            }
            // Logged at level 2 under the chosen owner.
            PWDebug.ShowData(this, groupitem, 2, "CC " + eventData.Source + " " + eventData.Type.ToString() + ": " + eventData.Message);
        }
        #endregion

        #region ILogEventListener Member

        /// <summary>
        /// Audit trail events are received here and not passed on.
        /// </summary>
        void ILogEventListener.NotifyAuditTrail(AuditTrailEvent eventData) {
        }

        #endregion

        #region event handlers
        /// <summary>
        /// Mirrors a move made inside the topology onto the host tree. The node and both channels
        /// are found by id and channel name, and every missing piece is logged and stops the move.
        /// Subscribers are notified only after re-parenting.
        /// </summary>
        private void CCFrameProject_TopologyEvents_NodeMoved(object sender, string nodeId, string fromTopologyNodeId, string fromChannelId, string toTopologyNodeId, string toChannelId) {
            try {
                PWDebug.TraceIn();
                bool success = true;
                clsProjectNode groupitem, parentoldgroupitem, parentnewgroupitem;
                clsProjectNodeChannel oldchannelnode = null, newchannelnode = null;

                // The node must be a clsProjectNode; the missing case is logged and nothing moves.
                groupitem = m_PWBO.Project.GetProjectNode(nodeId) as clsProjectNode;
                if (groupitem == null) {
                    success = false;
                    PWDebug.ShowData(1, "TopologyEvents->NodeMoved: Node not found");
                }
                if (success) {
                    parentoldgroupitem = m_PWBO.Project.GetProjectNode(fromTopologyNodeId) as clsProjectNode;
                    if (parentoldgroupitem == null) {
                        success = false;
                        PWDebug.ShowData(1, "TopologyEvents->NodeMoved: From Node not found");
                    } else {
                        foreach (IQuaneVelProjectNode aitem in parentoldgroupitem.Children) {
                            // Channels are matched by DeviceName against the runtime's channel id.
                            if (aitem.DeviceName == fromChannelId) {
                                oldchannelnode = aitem as clsProjectNodeChannel;
                                break;
                            }
                        }
                        if (oldchannelnode == null) {
                            success = false;
                            PWDebug.ShowData(1, "TopologyEvents->NodeMoved: From Channel not found");
                        }
                    }
                }
                if (success) {
                    parentnewgroupitem = m_PWBO.Project.GetProjectNode(toTopologyNodeId) as clsProjectNode;
                    if (parentnewgroupitem == null) {
                        success = false;
                        PWDebug.ShowData(1, "TopologyEvents->NodeMoved: To Node not found");
                    } else {
                        foreach (IQuaneVelProjectNode aitem in parentnewgroupitem.Children) {
                            if (aitem.DeviceName == toChannelId) {
                                newchannelnode = aitem as clsProjectNodeChannel;
                                break;
                            }
                        }
                        if (newchannelnode == null) {
                            success = false;
                            PWDebug.ShowData(1, "TopologyEvents->NodeMoved: To Channel not found");
                        }
                    }
                }
                if (success) {
                    IAsyncResult ias = null;

                    ias = ((IQuaneVelProjectNodeInt)oldchannelnode).BeginOnRemoveChild(groupitem, null, null);
                    if (ias != null) {
                        ((IQuaneVelProjectNodeInt)oldchannelnode).EndOnRemoveChild(ias);
                    }
                    ias = ((IQuaneVelProjectNodeInt)newchannelnode).BeginOnAddChild(groupitem, null, null);
                    if (ias != null) {
                        ((IQuaneVelProjectNodeInt)newchannelnode).EndOnAddChild(ias);
                    }
                    // The node's own parent link is updated after both channel lists have been
                    // changed.
                    groupitem.SetParentNode(newchannelnode);

                    OnMoveNode(groupitem, oldchannelnode, newchannelnode);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        private void CCFrameProject_TopologyEvents_NodeAdded(object sender, string nodeId, string parentNodeId) {
            try {
                PWDebug.TraceIn();

                // Adds made by this class are skipped; the node has already been created.
                if (!m_TopologyAddActive) {
                    // The arguments are passed in AddImplicitNodeToProject's parent-first order.
                    AddImplicitNodeToProject(parentNodeId, nodeId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Topology progress reports are received here and not passed on.
        /// </summary>
        private void CCFrameProject_TopologyEvents_Progress(object sender, ProgressEventArgs args) {
        }

        /// <summary>
        /// Forwards the event to the node whose id equals the DTM id; events for an unknown id, or
        /// for a node that is not a clsProjectNode, are dropped.
        /// </summary>
        private void CCFrameProject_DTMFunctionChanged(object sender, string dtmId) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMFunctionChanged(sender, dtmId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Same forwarding as for DTMFunctionChanged, carrying the invoke id of the closed UI
        /// function.
        /// </summary>
        private void CCFrameProject_DTMUiFunctionClosed(object sender, string dtmId, string invokeId) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMUiFunctionClosed(sender, dtmId, invokeId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Forwarded so the node can react to changed device type information of its DTM.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMDeviceTypeInfoChanged(object sender, string dtmId) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMDeviceTypeInfoChanged(sender, dtmId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Errors are shown against the DTM's node, or against this plug-in when no node matches,
        /// and count as a dialog, so a creation in progress can end as a user cancel.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMError(object sender, string dtmId, string message) {
            try {
                PWDebug.TraceIn();

                PWID.Interfaces.IQuaneVelDescriptor pO;
                bool report = true;

                pO = m_PWBO.Project.GetProjectNode(dtmId);
                if (pO == null) {
                    pO = this;
                } else {
                    clsProjectNode projnode = pO as clsProjectNode;

                    if (projnode != null) {
                        var lit = projnode.DTMListItem as IFdt2DTMListItem;

                        if (lit != null) {
                            // For FDT 2 DTMs, exception messages containing "###" or "FDT [In]"
                            // are not shown or counted as dialogs.
                            if (message.Contains("Exception:")) {
                                // Example: from an FDT 2 DTM, "Exception: ### ..." is dropped; the
                                // same text from an FDT 1.2 DTM is shown.
                                if (message.Contains("###") || message.Contains("FDT [In]")) {
                                    report = false;
                                }
                            }
                        }
                    }
                }
                if (report) {
                    TriggerDialogTriggerCount();
                    PWDebug.ShowData(pO, 1, message);
                    PWDebug.ShowError(pO, message);
                }

                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        private void CCFrameProject_DTMsEvents_DTMParameterChanged(object sender, string dtmId) {
            try {
                PWDebug.TraceIn();
                // Dropped while a node is being deleted or the frame project is being saved.
                if (m_RemoveId == "" && !m_FrameProjectSaveActive) {
                    clsProjectNode projnode;

                    projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                    if (projnode != null) {
                        projnode.DtmProxy_Events_DTMParameterChanged(sender, dtmId);
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// State changes are forwarded together with any communication error.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMStateChanged(object sender, string dtmId, DTMStateEnum dtmState, CommunicationError error) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMStateChanged(sender, dtmId, dtmState, error);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Progress is forwarded with its value, message and show flag.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMProgress(object sender, string dtmId, int progress, string message, bool show) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMProgress(sender, dtmId, progress, message, show);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        private void CCFrameProject_DTMsEvents_DTMRemoved(object sender, string dtmId) {
            try {
                PWDebug.TraceIn();

                // A DTM removed by the runtime itself, not by ActionDeleteNode, takes its host
                // node and channels with it.
                if (!m_TopologyRemoveActive) {
                    clsProjectNode projnode;

                    projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                    if (projnode != null) {
                        projnode.PrepareDeleteNode();
                        var chcollection = projnode.Children;

                        // The cast assumes each child is a channel.
                        foreach (IQuaneVelProjectNode chnode in chcollection) {
                            ((clsProjectNodeChannel)chnode).PrepareDeleteNode();
                            DeleteNode(chnode, null);
                        }
                        DeleteNode(projnode, null);
                    } else {
                        PWDebug.ShowData(1, "TopologyEvents->NodeRemoved: Node not found");
                    }
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Print requests are forwarded with the function id.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMPrint(object sender, string dtmId, string functionId) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMPrint(sender, dtmId, functionId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Upload and download completions are forwarded with their success flag.
        /// </summary>
        private void CCFrameProject_DTMsEvents_DTMUploadFinished(object sender, string dtmId, bool success) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMUploadFinished(sender, dtmId, success);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        private void CCFrameProject_DTMsEvents_DTMDownloadFinished(object sender, string dtmId, bool success) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMDownloadFinished(sender, dtmId, success);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Forwarded with the invoke id of the opened UI function.
        /// </summary>
        private void CCFrameProject_DTMUiFunctionOpened(object sender, string dtmId, string invokeId) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMUiFunctionOpened(sender, dtmId, invokeId);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// Forwarded with the function id, success flag and function result.
        /// </summary>
        private void CCFrameProject_DTMFunctionFinished(object sender, string dtmId, string functionId, bool success, FunctionResult functionResult) {
            try {
                PWDebug.TraceIn();
                clsProjectNode projnode;

                projnode = m_PWBO.Project.GetProjectNode(dtmId) as clsProjectNode;
                if (projnode != null) {
                    projnode.DtmProxy_Events_DTMFunctionFinished(sender, dtmId, functionId, success, functionResult);
                }
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }

        /// <summary>
        /// CallbackMethode für asynchronen Aufruf des Persistente-Objekts
        /// </summary>
        /// <param name="result"></param>
        void Database_AddPersistentObject(IAsyncResult result) {
            try {
                PWDebug.TraceIn();
                // The frame project can only be created once the persistent item exists, so it is
                // created here rather than in ActionInitialise.
                m_PersistentDataItem = m_PWBO.Database.EndAddPersistentObject(result);
                // true forces a new project, even if the item already holds data.
                CCNewFrameProject(true);
                PWDebug.TraceOut();
            } catch (Exception e) {
                PWDebug.ShowException(e);
            }
        }
        /// <summary>
        /// Runs on whatever thread the host raises it on; the reopen does not take the action lock.
        /// </summary>
        void Database_UpdatedEvent(object sender, QuaneVelEventActionProjectArgs e) {
            try {
                PWDebug.TraceIn();
                // After the host reloads its database, the frame project is reopened from the new
                // data.
                CCNewFrameProject(false);
                PWDebug.TraceOut();
            } catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        void Database_BeforeSaveEvent(object sender, QuaneVelEventBaseArgs e) {
            try {
                PWDebug.TraceIn();
                // The frame project is written into the host data before the host saves it.
                SaveFrameProject();
                PWDebug.TraceOut();
            } catch (Exception ex) {
                PWDebug.ShowException(ex);
            }
        }

        #endregion
    }
}
