/*
 * Holds the wizard's configuration state and drives the project kernel through actions. The
 * constructor makes sure the data folders exist, loads the settings file, builds the catalogue
 * lists and reads the favourites. A configuration is built in steps. SetCommunicationItem or
 * MyScanSetTemplate puts the communication DTM into a fresh project, StartScan scans below it, and
 * the found nodes and catalogue matches are stored. DeviceDtmLoad then adds the device DTM. Every
 * kernel change runs through StartAction, which executes actions one by one while pumping GUI
 * messages. The end of a scan is handed back to the state machine through SetNextState.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Actions;

using PWDC.Classes.Data;
using PWDC.Classes.Data.DataFile;
using PWDC.Classes.Data.DataItem;
using PWDC.Classes.General;

using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWDC.Classes
{
    /// <summary>
    /// Model behind the wizard: catalogue lists, the project nodes of the current configuration
    /// (communication, bridge, device), the scan engines and the favourites (MyScans).
    /// </summary>
    public class clsModel : clsBaseClass
    {
        /// <summary>
        /// Settings file name inside DataPath; it is loaded in the constructor and written again on
        /// every SetSettingElement call.
        /// </summary>
        private const string CSETTINGSFILE = "Settings.pwdc";
        /// <summary>
        /// Used both as the autosave subfolder of DataPath and as the autosave file's base name,
        /// see AutoSaveFile.
        /// </summary>
        private const string CAUTOSAVE = "AutoSave";

        private clsStateMachine m_StateMachine;
        private bool m_StandaloneMode;

        private clsDCInfoList<clsDataFileCatalogueItem> m_CatalogueInfoList;
        /// <summary>
        /// The gateway list holds every enabled catalogue entry that supports a protocol, and the
        /// communication list holds those among them that require none. The device list holds
        /// entries that require a protocol, so an entry that both supports and requires one is in
        /// the gateway and device lists.
        /// </summary>
        private List<clsCatalogueItemCommunication> m_GatewayList;
        private List<clsCatalogueItemCommunication> m_CatalogueCommunicationList;
        private List<clsCatalogueItem> m_CatalogueDeviceList;

        private clsDataFileSettings m_Settings;
        private clsDCInfoList<clsDataFileTemplate> m_MyScanList;
        /// <summary>
        /// The autosave template is read from AutoSaveFile by MyScanListReload and is null when
        /// that file yields no entry. m_MyScanTemplate is the favourite opened by
        /// MyScanSetTemplate.
        /// </summary>
        private clsDataFileTemplate m_AutoSaveTemplate;
        private clsDataFileTemplate m_MyScanTemplate;

        private clsCatalogueItemCommunication m_CommunicationItem;
        private IQuaneVelProjectNode m_CommunicationProjectNode;
        private clsCatalogueItemCommunication m_BridgeItem;
        private clsTopologyNodeItem m_BridgeTopologyNodeItem;
        private IQuaneVelProjectNode m_BridgeProjectNode;
        /// <summary>
        /// m_SelectedDeviceNode is the device DTM currently in the project.
        /// m_UserSelectedDeviceNode is a device taken from an opened favourite, which DeviceDtmLoad
        /// moves into m_SelectedDeviceNode instead of adding a new DTM.
        /// </summary>
        private IQuaneVelProjectNode m_SelectedDeviceNode;
        private IQuaneVelProjectNode m_UserSelectedDeviceNode;
        private clsCatalogueMatchItem m_SelectedDeviceCatalogMatchItem;
        /// <summary>
        /// Starts as an empty list and ResetConfiguration replaces it with a new empty one, so
        /// DeviceTopologyNodeList is not null after construction or a reset.
        /// </summary>
        private List<clsTopologyNodeItem> m_DeviceTopologyNodeList = new List<clsTopologyNodeItem>();
        private clsTopologyNodeItem m_SelectedDeviceToplogyNodeItem;
        private IQuaneVelClipboardNode m_ClipboardNode;

        /// <summary>
        /// The device engine scans below the communication DTM and the bridge engine below the
        /// bridge DTM. Both are created by StartScan and released by DisposeScanEngines.
        /// </summary>
        private clsScanEngine m_ScanEngineDevice;
        private clsScanEngine m_ScanEngineBridge;
        private clsTopologyNode m_CurrentScanTopologyNode;
        /// <summary>
        /// Progress text set in ScanEngine_OnScanNodeStart; it stays empty until a scan starts its
        /// first node.
        /// </summary>
        private string m_CurrentScanProgress = "";

        public event EventHandler<clsReadonlyEventArgs<string>> ScanProgress;
        public event EventHandler<clsReadonlyEventArgs<clsTopologyNode>> ScanNodeStart;
        public event EventHandler ClipboardNodeChanged;

        /// <summary>
        /// statemachine must already provide Addin with its UIKernel, since DataPath, the settings
        /// and the catalogue lists are read during construction.
        /// </summary>
        public clsModel(clsStateMachine statemachine, bool standalonemode)
        {
            m_StateMachine = statemachine;
            m_StandaloneMode = standalonemode;

            // Directory.CreateDirectory does nothing for an existing folder, so these calls only
            // make sure the MyScans and autosave folders exist before MyScanListReload reads them.
            Directory.CreateDirectory(TemplatePath);
            Directory.CreateDirectory(Path.Combine(DataPath, CAUTOSAVE));

            m_Settings = new clsDataFileSettings();
            m_Settings.LoadData(Path.Combine(DataPath, CSETTINGSFILE));

            RefreshCatalogLists();
            MyScanListReload();
        }

        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                // Unhooks, stops and disposes both engines, so no scan event reaches a disposed
                // model.
                DisposeScanEngines();
            }
            return base.Dispose(disposing);
        }

        #region helpers
        private clsPWAddin Addin
        {
            get { return m_StateMachine.Addin; }
        }

        private IQuaneVelKernel Kernel
        {
            get { return Addin.UIKernel.QuaneVelKernel; }
        }

        /// <summary>Folder of the add-in's own data: settings, autosave and the favourites.</summary>
        private string DataPath
        {
            get { return Path.Combine(Addin.UIKernel.SystemInformation.CommonAppSettingsPath, "PWDC"); }
        }

        private string AutoSaveFile
        {
            // Example: with DataPath D the file is D/AutoSave/AutoSave followed by
            // clsDataFileBase.CFILEEXTENSION.
            get { return Path.Combine(Path.Combine(DataPath, CAUTOSAVE), CAUTOSAVE + clsDataFileBase.CFILEEXTENSION); }
        }

        private void DisposeScanEngines()
        {
            // Handlers are removed before StopScan, so stopping an engine no longer reaches
            // ScanEngine_OnScanFinished and cannot move the state machine on.
            foreach (clsScanEngine engine in new clsScanEngine[] { m_ScanEngineDevice, m_ScanEngineBridge })
            {
                if (engine != null)
                {
                    engine.OnScanFinished -= ScanEngine_OnScanFinished;
                    engine.OnScanNodeStart -= ScanEngine_OnScanNodeStart;
                    engine.StopScan();
                    engine.Dispose();
                }
            }
            // Both fields are cleared after the loop, so StartScan and the engine properties never
            // hand out a disposed engine.
            m_ScanEngineDevice = null;
            m_ScanEngineBridge = null;
        }

        private bool RunAction(clsBaseAction action)
        {
            // The action's type name serves as the wait window caption and as the caption of any
            // error message.
            return StartAction(action.GetType().Name, new List<clsBaseAction>() { action });
        }

        /// <summary>
        /// Without a parent it searches the whole project collection but accepts only root nodes,
        /// meaning nodes that have no parents. With a parent it searches only the direct children.
        /// A node matches on DTM id and, when name is not null, also on catalogue name. The first
        /// match wins and the result is null when nothing matches.
        /// </summary>
        private IQuaneVelProjectNode FindProjectNode(IQuaneVelProjectNode parent, string dtmid, string name)
        {
            IQuaneVelProjectNode res = null;
            foreach (IQuaneVelProjectNode node in (parent == null) ? Kernel.Project.Collection : parent.Children)
            {
                if ((parent != null || node.Parents.Count == 0) && node.CatalogueObject != null &&
                    node.CatalogueObject.DTMId == dtmid && (name == null || node.CatalogueObject.Name == name))
                {
                    res = node;
                    break;
                }
            }
            return res;
        }
        #endregion

        #region static
        /// <summary>True when the node offers an edit user interface.</summary>
        public static bool HasEditUi(clsPWAddin addin, IQuaneVelProjectNode node)
        {
            bool res = false;
            IQuaneVelControlInformation1 info = node as IQuaneVelControlInformation1;
            if (info != null)
            {
                // A null IAsyncResult counts as having no edit UI, and so does any node that
                // doesn't implement IQuaneVelControlInformation1.
                IAsyncResult ar = info.BeginGetEditUIInterfaceInfo(null, null);
                res = ar != null && info.EndGetGetEditUIInterfaceInfo(ar) != null;
            }
            return res;
        }
        #endregion

        #region actions
        /// <summary>
        /// Runs the actions one after the other behind the wait window; each must end with
        /// DONESUCCESS before the next starts. Returns true when all succeeded.
        /// </summary>
        public bool StartAction(string caption, List<clsBaseAction> actions)
        {
            // res stays true for an empty action list, so having nothing to run counts as success.
            bool res = true;
            m_StateMachine.MainUi.ShowWaitWindow(caption);
            try
            {
                foreach (clsBaseAction action in actions)
                {
                    res = action.StartAction();
                    // Polls every 10 ms while pumping Windows messages, so the GUI stays
                    // responsive on the calling thread. Any state ordered below DONESUCCESS counts
                    // as still running, and the wait is skipped when StartAction already failed.
                    while (res && action.State < enumActionState.DONESUCCESS)
                    {
                        Application.DoEvents();
                        System.Threading.Thread.Sleep(10);
                    }
                    // Any end state other than DONESUCCESS is a failure. Its error text, if there
                    // is one, goes to SetStateError, and the remaining actions are never started.
                    res = res && action.State == enumActionState.DONESUCCESS;
                    if (!res)
                    {
                        if (!string.IsNullOrEmpty(action.ErrorText))
                        {
                            m_StateMachine.SetStateError(false, caption, action.ErrorText);
                        }
                        break;
                    }
                }
            }
            finally
            {
                // Runs even when an action throws, so the wait window never stays open.
                m_StateMachine.MainUi.HideWaitWindow();
            }
            return res;
        }

        public void ConnectDevice()
        {
            if (m_SelectedDeviceNode != null)
            {
                RunAction(new clsActionConnectNode(Addin, m_SelectedDeviceNode));
            }
        }

        public void DisconnectCommunication()
        {
            if (m_CommunicationProjectNode != null)
            {
                RunAction(new clsActionDisconnectNode(Addin, m_CommunicationProjectNode));
            }
        }

        /// <summary>Stops the scans and disconnects when the wizard closes with the project.</summary>
        public void ProejctShutdown()
        {
            DisposeScanEngines();
            DisconnectCommunication();
        }
        #endregion

        #region catalogue
        /// <summary>
        /// Rebuilds all three lists from the add-in's device catalogue and treats a null collection
        /// as empty. Entries flagged DisabledInDc are left out of every list.
        /// </summary>
        public void RefreshCatalogLists()
        {
            // Per-entry catalogue settings are read from a PWDC folder under the system path, not
            // from DataPath.
            m_CatalogueInfoList = new clsDCInfoList<clsDataFileCatalogueItem>(Path.Combine(Addin.UIKernel.SystemInformation.Path, "PWDC"), this);
            m_GatewayList = new List<clsCatalogueItemCommunication>();
            m_CatalogueCommunicationList = new List<clsCatalogueItemCommunication>();
            m_CatalogueDeviceList = new List<clsCatalogueItem>();

            foreach (IQuaneVelCatalogueNode catnod in Addin.GetDeviceCatalogueCollection() ?? new System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelCatalogueNode>(new IQuaneVelCatalogueNode[0]))
            {
                clsDataFileCatalogueItem info = clsDataFileCatalogueItem.GetCatalogueItem(m_CatalogueInfoList, catnod);
                if (info.DisabledInDc)
                {
                    continue;
                }
                // Example: supporting one protocol and requiring none puts an entry into the
                // gateway and communication lists. Supporting one and requiring one puts it into
                // the gateway and device lists. Requiring one only puts it into the device list,
                // and an entry with neither lands in no list.
                if (catnod.SupportedProtocols.Count > 0)
                {
                    clsCatalogueItemCommunication comm = new clsCatalogueItemCommunication(catnod, info, Addin.UIKernel.SystemInformation, m_StateMachine);
                    m_GatewayList.Add(comm);
                    if (catnod.RequiredProtocols.Count == 0)
                    {
                        m_CatalogueCommunicationList.Add(comm);
                    }
                }
                if (catnod.RequiredProtocols.Count > 0)
                {
                    m_CatalogueDeviceList.Add(new clsCatalogueItem(catnod, info));
                }
            }
        }

        public List<clsCatalogueItemCommunication> CatalogueCommunicationList
        {
            get { return m_CatalogueCommunicationList; }
        }

        public List<clsCatalogueItem> CatalogueDeviceList
        {
            get { return m_CatalogueDeviceList; }
        }

        public clsCatalogueItem GetCatalogueItem(IQuaneVelCatalogueNode catnod)
        {
            // Each lookup compares DTM id and name and returns the first match or null. This one
            // searches device entries, while the next two search communication entries and
            // gateways.
            return m_CatalogueDeviceList.Find(x => x.CatalogueNode.DTMId == catnod.DTMId && x.CatalogueNode.Name == catnod.Name);
        }

        public clsCatalogueItemCommunication GetCommunicationItem(string dtmid, string name)
        {
            return m_CatalogueCommunicationList.Find(x => x.CatalogueNode.DTMId == dtmid && x.CatalogueNode.Name == name);
        }

        public clsCatalogueItemCommunication GetGatewayItem(string dtmid, string name)
        {
            return m_GatewayList.Find(x => x.CatalogueNode.DTMId == dtmid && x.CatalogueNode.Name == name);
        }
        #endregion

        #region communication
        public clsCatalogueItemCommunication CommunicationItem
        {
            get { return m_CommunicationItem; }
        }

        public IQuaneVelProjectNode CommunicationProjectNode
        {
            get { return m_CommunicationProjectNode; }
        }

        /// <summary>
        /// Starts the configuration with a new project that holds the selected communication DTM.
        /// </summary>
        public bool SetCommunicationItem(clsCatalogueItemCommunication item)
        {
            bool res = false;
            clsActionAddDevice add = new clsActionAddDevice(Addin, null, item.CatalogueNode);
            // Both actions run in one StartAction: first a new project without saving, then the
            // communication DTM at the root (null parent). The configuration is reset only after
            // both succeed; on failure the fields keep their previous values.
            if (StartAction(item.Caption, new List<clsBaseAction>() { new clsActionNewProject(Addin, QuaneVelEnumSaveMode.noSave), add }))
            {
                ResetConfiguration();
                m_CommunicationItem = item;
                // NewDevice is read only after the action has finished. A null result makes the
                // method return false while m_CommunicationItem stays set.
                m_CommunicationProjectNode = add.NewDevice;
                res = m_CommunicationProjectNode != null;
            }
            return res;
        }

        /// <summary>
        /// Disposes the scan engines and clears every node and selection field. The catalogue
        /// lists, settings, favourites, clipboard node and m_MyScanTemplate are left as they are.
        /// </summary>
        private void ResetConfiguration()
        {
            DisposeScanEngines();
            m_CommunicationItem = null;
            m_CommunicationProjectNode = null;
            m_BridgeItem = null;
            m_BridgeTopologyNodeItem = null;
            m_BridgeProjectNode = null;
            m_SelectedDeviceNode = null;
            m_UserSelectedDeviceNode = null;
            m_SelectedDeviceCatalogMatchItem = null;
            m_DeviceTopologyNodeList = new List<clsTopologyNodeItem>();
            m_SelectedDeviceToplogyNodeItem = null;
        }
        #endregion

        #region scan
        public clsScanEngine ScanEngineDevice
        {
            get { return m_ScanEngineDevice; }
        }

        public clsScanEngine ScanEngineBridge
        {
            get { return m_ScanEngineBridge; }
        }

        public clsTopologyNode CurrentScanTopologyNode
        {
            get { return m_CurrentScanTopologyNode; }
        }

        public string CurrentScanProgress
        {
            get { return m_CurrentScanProgress; }
        }

        /// <summary>
        /// Scans below the communication node (or the bridge node in bridge mode). The end of the
        /// scan hands on to the state on top of the stack (SetNextState). Returns the scanned node.
        /// </summary>
        public clsTopologyNode StartScan(bool bridgemode)
        {
            // Bridge mode scans below the bridge DTM and the normal mode below the communication
            // DTM. Without that node nothing happens and the method returns null.
            IQuaneVelProjectNode root = bridgemode ? m_BridgeProjectNode : m_CommunicationProjectNode;
            clsTopologyNode node = null;
            if (root != null)
            {
                clsScanEngine engine = new clsScanEngine(Addin, root, true);
                // A bridge scan replaces only the bridge engine and keeps the device engine. A
                // normal scan disposes both engines first.
                if (bridgemode)
                {
                    if (m_ScanEngineBridge != null) m_ScanEngineBridge.Dispose();
                    m_ScanEngineBridge = engine;
                }
                else
                {
                    DisposeScanEngines();
                    m_ScanEngineDevice = engine;
                }
                // Handlers are attached before StartScan, so events from the first scanned node
                // are caught.
                engine.OnScanFinished += ScanEngine_OnScanFinished;
                engine.OnScanNodeStart += ScanEngine_OnScanNodeStart;
                node = engine.GetNode(root);
                m_CurrentScanTopologyNode = node;
                // Returns null when the root has no topology node or StartScan reports a negative
                // result. m_CurrentScanTopologyNode is set to the root's node either way.
                if (node == null || engine.StartScan(node, true) < 0)
                {
                    node = null;
                }
            }
            return node;
        }

        private void ScanEngine_OnScanNodeStart(object source, clsTopologyNode node)
        {
            m_CurrentScanTopologyNode = node;
            // Example: the progress text is the ScanChannel text filled with the node's device
            // name. Subscribers get ScanNodeStart with the node first, then ScanProgress with the
            // text.
            m_CurrentScanProgress = Addin.GetText(enumTextItem.ScanChannel, node.DeviceName);
            if (ScanNodeStart != null) ScanNodeStart(this, new clsReadonlyEventArgs<clsTopologyNode>(node));
            if (ScanProgress != null) ScanProgress(this, new clsReadonlyEventArgs<string>(m_CurrentScanProgress));
        }

        private void ScanEngine_OnScanFinished(object source)
        {
            // The end of a scan only moves the state machine on; the results stay in the engine
            // for the next state to read.
            m_StateMachine.SetNextState();
        }

        public List<clsTopologyNodeItem> DeviceTopologyNodeList
        {
            get { return m_DeviceTopologyNodeList; }
        }

        public void SetDeviceTopologyNodeList(List<clsTopologyNodeItem> list)
        {
            m_DeviceTopologyNodeList = list;
            // Example: a list of exactly one found device selects it at once, while zero or
            // several entries clear the selection so the user must choose.
            m_SelectedDeviceToplogyNodeItem = (list.Count == 1) ? list[0] : null;
        }

        public clsTopologyNodeItem SelectedDeviceToplogyNodeItem
        {
            get { return m_SelectedDeviceToplogyNodeItem; }
            set { m_SelectedDeviceToplogyNodeItem = value; }
        }

        /// <summary>
        /// The catalogue match of a found device (item, else the selected one): its first full match
        /// (100 %), null when none fits fully. count returns the number of full matches; with more
        /// than one the user may choose another on the DTM selection (userselection).
        /// </summary>
        public clsCatalogueMatch GetCatalogueMatch(bool userselection, clsTopologyNodeItem item, out int count)
        {
            clsCatalogueMatch res = null;
            count = 0;
            if (item == null)
            {
                item = m_SelectedDeviceToplogyNodeItem;
            }
            if (item != null)
            {
                foreach (clsCatalogueMatch match in item.MatchList)
                {
                    // Example: match values 100, 80 and 100 give count 2 and return the first 100
                    // entry. Values of only 80 give count 0 and null.
                    if (match.MatchValue >= 100)
                    {
                        count++;
                        if (res == null) res = match;
                    }
                }
            }
            return res;
        }

        public void SetBridgeItem(clsTopologyNodeItem node, clsCatalogueItemCommunication gateway, bool userselected)
        {
            // Only records the bridge; the bridge DTM is put into the project later by
            // DeviceDtmRemove.
            m_BridgeTopologyNodeItem = node;
            m_BridgeItem = gateway;
            if (userselected)
            {
                m_SelectedDeviceToplogyNodeItem = node;
            }
        }

        /// <summary>
        /// Takes the bridge DTM out of the project (and the bridge selection with it when reset).
        /// Adds the bridge DTM when a bridge is selected but not yet in the project.
        /// </summary>
        public bool BridgeDtmRemove(bool reset)
        {
            bool res = true;
            if (m_BridgeProjectNode != null)
            {
                // m_BridgeProjectNode is cleared even when the removal fails, and res then reports
                // the failure.
                res = RunAction(new clsActionRemoveDevices(Addin, m_BridgeProjectNode.Id));
                m_BridgeProjectNode = null;
            }
            if (reset)
            {
                m_BridgeItem = null;
                m_BridgeTopologyNodeItem = null;
            }
            return res;
        }

        /// <summary>
        /// Removes a loaded device DTM; in bridge mode the bridge DTM is put under its channel so
        /// that the scan can run below it.
        /// </summary>
        public bool DeviceDtmRemove(bool reset)
        {
            bool res = true;
            if (m_SelectedDeviceNode != null)
            {
                res = RunAction(new clsActionRemoveDevices(Addin, m_SelectedDeviceNode.Id));
                m_SelectedDeviceNode = null;
            }
            if (reset)
            {
                m_SelectedDeviceCatalogMatchItem = null;
            }
            // The bridge DTM is added only when the removal succeeded, a gateway entry and its
            // found node are set, and no bridge DTM is in the project yet. It goes below the
            // project node of the channel it was found on.
            if (res && m_BridgeItem != null && m_BridgeProjectNode == null && m_BridgeTopologyNodeItem != null)
            {
                clsActionAddDevice add = new clsActionAddDevice(Addin, m_BridgeTopologyNodeItem.ParentProjectNode, m_BridgeItem.CatalogueNode, true);
                res = RunAction(add);
                m_BridgeProjectNode = add.NewDevice;
            }
            return res;
        }
        #endregion

        #region device
        public void SetSelectedDeviceCatalogMatchItem(clsCatalogueMatchItem item)
        {
            m_SelectedDeviceCatalogMatchItem = item;
        }

        public IQuaneVelProjectNode SelectedDeviceNode
        {
            get { return m_SelectedDeviceNode; }
        }

        public IQuaneVelProjectNode UserSelectedDeviceNode
        {
            get { return m_UserSelectedDeviceNode; }
        }

        /// <summary>
        /// Puts the device DTM into the project: the device of a favourite as it is, a device from
        /// the clipboard (device exchange, at the address the new device was found at; the exchange
        /// then ends), or the selected catalogue entry below the channel the device was found on, at
        /// its scanned address and with its tag (or below the communication DTM).
        /// </summary>
        public bool DeviceDtmLoad()
        {
            bool res = true;
            if (m_UserSelectedDeviceNode != null)
            {
                m_SelectedDeviceNode = m_UserSelectedDeviceNode;
                m_UserSelectedDeviceNode = null;
            }
            else
            {
                // Parent order: the channel of the selected found device, else the bridge DTM,
                // else the communication DTM.
                IQuaneVelProjectNode parent = (m_SelectedDeviceToplogyNodeItem != null) ? m_SelectedDeviceToplogyNodeItem.ParentProjectNode :
                                              (m_BridgeProjectNode ?? m_CommunicationProjectNode);
                clsActionAddDevice add = null;
                clsActionAddDeviceWithParameter found = null;
                clsActionAddClipboardNodeWithAddressInfo exchange = null;
                // Case order: a clipboard node with a found device is exchanged at the scanned
                // address, and a clipboard node alone is added plainly. A catalogue match with a
                // found device is added with its scanned tag and address, and a catalogue match
                // alone is added plainly. With neither clipboard node nor match no action is built
                // and the method returns false.
                if (m_ClipboardNode != null && m_SelectedDeviceToplogyNodeItem != null)
                {
                    exchange = new clsActionAddClipboardNodeWithAddressInfo(Addin, m_SelectedDeviceToplogyNodeItem.TopologyNode, parent, m_ClipboardNode,
                                                                            m_SelectedDeviceToplogyNodeItem.DeviceMatch.SemanticIdList, false);
                }
                else if (m_ClipboardNode != null)
                {
                    add = new clsActionAddDevice(Addin, parent, m_ClipboardNode, false);
                }
                else if (m_SelectedDeviceCatalogMatchItem != null && m_SelectedDeviceToplogyNodeItem != null)
                {
                    // A found device goes in as the topology scan adds it: with its scanned tag and bus address.
                    found = new clsActionAddDeviceWithParameter(Addin, m_SelectedDeviceToplogyNodeItem.TopologyNode, parent, m_SelectedDeviceCatalogMatchItem.CatalogueNode,
                                                                m_SelectedDeviceToplogyNodeItem.DeviceMatch.SemanticIdList, false);
                }
                else if (m_SelectedDeviceCatalogMatchItem != null)
                {
                    add = new clsActionAddDevice(Addin, parent, m_SelectedDeviceCatalogMatchItem.CatalogueNode, true);
                }
                // Short-circuiting sets the order. The old device DTM is removed, and a pending
                // bridge DTM added, only when an action exists. The new device is added only when
                // that removal succeeded. The branches are exclusive, so the ?? chain picks the
                // single action that was built.
                res = (add != null || found != null || exchange != null) && DeviceDtmRemove(false) && RunAction((clsBaseAction)found ?? (clsBaseAction)exchange ?? add);
                if (res)
                {
                    m_SelectedDeviceNode = (found != null) ? found.NewDevice : (exchange != null) ? exchange.NewDevice : add.NewDevice;
                    res = m_SelectedDeviceNode != null;
                }
                if (res && m_ClipboardNode != null)
                {
                    // Setting the property rather than the field raises ClipboardNodeChanged. The
                    // clipboard is cleared only after a successful load.
                    ClipboardNode = null;
                }
            }
            return res;
        }

        public IQuaneVelClipboardNode ClipboardNode
        {
            get { return m_ClipboardNode; }
            set
            {
                // The event is raised on every set, even when the value is unchanged.
                m_ClipboardNode = value;
                if (ClipboardNodeChanged != null) ClipboardNodeChanged(this, EventArgs.Empty);
            }
        }
        #endregion

        #region settings
        public string GetSettingElement(string name, string defvalue)
        {
            // Falls back to defvalue when no element with that name is stored.
            clsDataItemBase item = m_Settings.GetSettingElement(name);
            return (item != null) ? item.Value : defvalue;
        }

        public void SetSettingElement(string name, string value)
        {
            // Works on a copy of the element list, then replaces or adds the entry under name and
            // writes the whole settings file. Each call saves to disk.
            Dictionary<string, clsDataItemBase> list = new Dictionary<string, clsDataItemBase>(m_Settings.SettingElementList);
            clsDataItemString item = new clsDataItemString(name);
            item.InitializeData(value);
            list[name] = item;
            m_Settings.SetSettingElementList(list);
            m_Settings.Caption = "Settings";
            m_Settings.Save(Path.Combine(DataPath, CSETTINGSFILE));
        }
        #endregion

        #region favourites (MyScans)
        public string TemplatePath
        {
            get { return Path.Combine(DataPath, "MyScans"); }
        }

        public clsDCInfoList<clsDataFileTemplate> MyScanList
        {
            get { return m_MyScanList; }
        }

        public clsDataFileTemplate AutoSaveTemplate
        {
            get { return m_AutoSaveTemplate; }
        }

        public clsDataFileTemplate MyScanTemplate
        {
            get { return m_MyScanTemplate; }
        }

        public void MyScanListReload()
        {
            // Rereads every favourite from TemplatePath and reads the autosave template from the
            // single AutoSaveFile. The autosave entry is null when that list comes back empty.
            m_MyScanList = new clsDCInfoList<clsDataFileTemplate>(TemplatePath, this);
            clsDCInfoList<clsDataFileTemplate> autosave = new clsDCInfoList<clsDataFileTemplate>(new List<string>() { AutoSaveFile }, this);
            m_AutoSaveTemplate = (autosave.Count > 0) ? (clsDataFileTemplate)autosave[0] : null;
        }

        /// <summary>
        /// Without template: a new configuration in an empty project. With template: its project
        /// is opened and its communication (and device) taken as the current configuration.
        /// </summary>
        public bool MyScanSetTemplate(clsDataFileBase template)
        {
            bool res;
            // The configuration and the current favourite are cleared before anything is opened,
            // so after a failure the model holds no configuration.
            ResetConfiguration();
            m_MyScanTemplate = null;
            if (template == null)
            {
                res = RunAction(new clsActionNewProject(Addin, QuaneVelEnumSaveMode.noSave));
            }
            else
            {
                clsDataFileTemplate tpl = (clsDataFileTemplate)template;
                // The kernel opens the template's project without saving the current one. Wait
                // pumps messages until it completes, and a null IAsyncResult counts as failure.
                IAsyncResult ar = Kernel.Action.BeginOpenTemplate(PWUtil5.clsGuid.GetGuid(false), tpl.TemplateFile, QuaneVelEnumSaveMode.noSave, null, null);
                res = ar != null && Kernel.Action.EndOpenTemplate(Wait(ar));
                if (res)
                {
                    m_CommunicationItem = tpl.GetCommunicationItem(this);
                    // The communication DTM is looked up among root nodes by the id and name
                    // stored in the favourite.
                    m_CommunicationProjectNode = FindProjectNode(null, tpl.CommunicationDtmId, tpl.CommunicationDtmName);
                    res = m_CommunicationItem != null && m_CommunicationProjectNode != null;
                }
                if (res)
                {
                    if (tpl.TemplateSaveMode == enumTemplateSaveMode.CommunicationAndDevice)
                    {
                        // The stored device is kept as the user's choice, so DeviceDtmLoad later
                        // takes it over instead of adding a new DTM.
                        m_UserSelectedDeviceNode = LastDevice(m_CommunicationProjectNode);
                    }
                    m_MyScanTemplate = tpl;
                }
                else
                {
                    // Any failure in opening the project or finding its communication DTM is
                    // reported with the ScanEngineNothingFound text.
                    m_StateMachine.SetStateError(false, tpl.Caption, Addin.GetText(enumTextItem.ScanEngineNothingFound));
                }
            }
            return res;
        }

        /// <summary>
        /// Follows the first child at each level down to a leaf and returns node itself when it has
        /// no children. Example: for A with children B and X, where B has child C, the result is C
        /// and X is ignored.
        /// </summary>
        private static IQuaneVelProjectNode LastDevice(IQuaneVelProjectNode node)
        {
            while (node.Children.Count > 0)
            {
                node = node.Children[0];
            }
            return node;
        }

        public void MyScanResetTemplate()
        {
            m_MyScanTemplate = null;
        }

        /// <summary>Asks for a caption and saves the current project as a favourite.</summary>
        public bool MyScanSave()
        {
            bool res = false;
            string caption;
            // The save mode includes the device only when a device DTM is loaded; the dialog can
            // change it through ref.
            enumTemplateSaveMode mode = (m_SelectedDeviceNode != null) ? enumTemplateSaveMode.CommunicationAndDevice : enumTemplateSaveMode.Communication;
            if (m_CommunicationItem != null && PWDC.Forms.frmSaveMyScan.FactoryShowDialog(m_StateMachine.MainUi, m_StateMachine, out caption, ref mode))
            {
                // A new GUID names each favourite, so every save gets its own file. The list is
                // reloaded even when saving failed.
                res = SaveTemplate(Path.Combine(TemplatePath, Guid.NewGuid().ToString() + clsDataFileBase.CFILEEXTENSION), caption, mode);
                MyScanListReload();
            }
            return res;
        }

        /// <summary>Keeps the last configuration (ShowLastScan).</summary>
        public void MyScansCreateAutosaveTemplate(enumTemplateSaveMode mode)
        {
            // Uses the fixed AutoSaveFile and the communication entry's caption; the list is
            // reloaded only after a successful save.
            if (m_CommunicationItem != null && SaveTemplate(AutoSaveFile, m_CommunicationItem.Caption, mode))
            {
                MyScanListReload();
            }
        }

        /// <summary>
        /// Requires m_CommunicationItem to be set, which both callers check. The kernel saves the
        /// project under filename with CTEMPLATEFILEEXTENSION, and the descriptor file is written
        /// only when that succeeded.
        /// </summary>
        private bool SaveTemplate(string filename, string caption, enumTemplateSaveMode mode)
        {
            clsDataFileTemplate tpl = new clsDataFileTemplate();
            tpl.Caption = caption;
            tpl.TemplateSaveMode = mode;
            tpl.CommunicationDtmId = m_CommunicationItem.CatalogueNode.DTMId;
            tpl.CommunicationDtmName = m_CommunicationItem.CatalogueNode.Name;
            IAsyncResult ar = Kernel.Action.BeginSaveTemplate(PWUtil5.clsGuid.GetGuid(false), Path.ChangeExtension(filename, clsDataFileBase.CTEMPLATEFILEEXTENSION), null, null);
            return ar != null && Kernel.Action.EndSaveTemplate(Wait(ar)) && tpl.Save(filename);
        }

        /// <summary>Waits for the kernel as StartAction does: the GUI thread goes on with its messages meanwhile.</summary>
        private static IAsyncResult Wait(IAsyncResult ar)
        {
            PWUtil5.AsyncActionHelper.Wait(ar);
            return ar;
        }

        public void MyScanDelete(IEnumerable<clsDataFileBase> list)
        {
            foreach (clsDataFileBase item in list)
            {
                // Deletes both the descriptor and its project file for each entry, then reloads
                // the list once. Every item must be a clsDataFileTemplate for the cast to succeed.
                File.Delete(item.Filename);
                File.Delete(((clsDataFileTemplate)item).TemplateFile);
            }
            MyScanListReload();
        }
        #endregion
    }
}
