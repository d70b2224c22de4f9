/*
 * Represents one device node in a project tree and keeps its state in the project database. The
 * constructor either restores the node from a persisted XML "Data" item or, with no persisted
 * item, registers a new persistent object under the parent node or the device object. It also
 * subscribes to the database's save events, and Dispose reverses this: it tells the first parent,
 * unsubscribes, removes the persistent object and clears the references. Diagnosis scanning uses a
 * lazily created component that is found through a registry tree, trying a device match first,
 * then an FDT version match, then a protocol match through a scan-capable gateway. The
 * default-function helpers ask the DTM proxy, through the shared proxy wrapper, for a default or
 * standard function.
 */
using System;
using System.Collections.Generic;
using System.Text;
using PWUtil5;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWID.EventArgs;
using PWID.Classes;
using PWID.Enumerations;
using PWUtil5.Resources;
using System.IO;
using System.Drawing;
using System.Runtime.InteropServices;
using PWDO_FDT;
using System.Xml;
using System.Collections.ObjectModel;
using PWDO_FDT.Interfaces;
using PWDO_FDT.Controls;
using OEMFDTContainer.Runtime;
using Jigfdt.Fdt100;
using Fdt.Dtm.Functions;
using Microsoft.Win32;
using PWDO_FDT.DiagnosisScan;
using System.Reflection;

namespace PWDO_FDT.Classes
{
    /// <summary>
    /// A project node for a FDT 1.2 or FDT 2.0 device.
    /// </summary>
    public partial class clsProjectNode : PWUtil5.clsPWBase
        , IQuaneVelProjectNode
        , IQuaneVelDescriptor
        , IQuaneVelNodePersistentData
        , IQuaneVelProjectNodeDiagnosis
        , IQuaneVelProjectNodeDiagnosisInt
        , IQuaneVelProjectNodeInt
        , IQuaneVelControlInformation1
        , IQuaneVelControlInformation
        , IPropertySupport
    {
        // ///////////////////////////////////////////////////////////////////////////////////////
        // Private constants
        // 
        private const string CCHANNEL_HIDE = "####HIDECHANNEL####";
        private const string CCHANNEL_SHOW = "####SHOWCHANNEL####";

        /// <summary>
        /// Prefix for the function id that GetDefaultFunctionInfo writes into uitypinfo; for
        /// example, function id 7 gives "FUNCTIONID=7".
        /// </summary>
        internal const string CFUNCTIONIDPREFIX = "FUNCTIONID=";
        internal const string CREPORTIDPREFIX = "REPORTID=";

        private const string CSCANLIST = "##SCANLIST##";

        // ///////////////////////////////////////////////////////////////////////////////////////
        // Private static variables
        // 
        private static RegistryKey m_RegDiagnosisUpdate = null;


        // ///////////////////////////////////////////////////////////////////////////////////////
        // Private variables
        // 
        private EventHandler<QuaneVelEventActionBaseArgs> m_AddObjectCallbackObserverEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_AddressEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_CaptionEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_ChangeStateEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_CommentEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_DeviceChangeStateEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_DeviceNameEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_ForceLoadEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_IconEvent;
        private EventHandler<QuaneVelEventActionObjectArgs> m_GetObjectPointerEvent;
        private EventHandler<QuaneVelEventActionPersistentDataArgs> m_GetPersistentDataEvent;
        private EventHandler<QuaneVelEventActionPrintStreamArgs> m_GetPrintStreamEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_LoadedEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_MenuChangedEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_OnlineStateEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_ProjectNodeStateEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_ReleaseObjectPointerEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_RemoveObjectCallbackObserverEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetPersistentDataEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetSortKeyEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetTagnameEvent;
        private EventHandler<QuaneVelEventActionBaseArgs> m_SetVisibleEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_SortKeyEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_TagnameEvent;
        private EventHandler<QuaneVelEventBaseArgs> m_VisibleEvent;

        /// <summary>
        /// Both dates start at construction time; a restored node replaces them with the persisted
        /// "CreationDate" and "ChangeDate" when those are present.
        /// </summary>
        private DateTime m_ChangeDate = DateTime.Now;
        private DateTime m_CreationDate = DateTime.Now;
        private string m_Tagname = "";
        private object m_OpenWindowResultLockObject = new object();
        private AsyncResult<string> m_OpenWindowResult;
        /// <summary>
        /// Node online state, initially offline.
        /// </summary>
        private QuaneVelEnumNodeOnlineState m_OnlineState = QuaneVelEnumNodeOnlineState.Offline;  // Default ist offline
        private IDTMListItem m_CCDtmListItem;
        private string m_Comment = "";
        private string m_Caption = "";
        private string m_SystemTag = "";
        private string m_SortKey = "";
        private string m_Address = "";
        private string m_DeviceName = "";
        private string m_ProgressWndId = "";
        private object m_ProgressWndLockObject = new object();
        private IQuaneVelCatalogueNode m_CatalogueNode;
        private IQuaneVelDeviceInt m_PWDO;
        private clsPWDO m_PWDOInt;

        /// <summary>
        /// Free-form persisted data keyed by data id; the constructor fills it from the numbered
        /// "DataIdN"/"DataN" pairs while holding a lock on the dictionary itself.
        /// </summary>
        private Dictionary<string, string> m_PersDataCol;
        /// <summary>
        /// The constructor adds at most one parent, and Dispose and GetProtocolScanComponent read
        /// only index 0.
        /// </summary>
        private List<IQuaneVelProjectNode> m_ParentCol;
        private List<IQuaneVelProjectNode> m_ChildrenCol;
        private bool m_ChildrenFilled;
        private bool m_ChildrenVisible;

        private QuaneVelEnumNodeChangeState m_ChangeState;
        private bool m_PersistentDataChanged;
        private bool m_CommentChanged;
        private QuaneVelEnumDeviceChangeState m_DeviceChangeState;
        private List<QuaneVelProtocol> m_SupportedProtocollCol;
        private List<QuaneVelProtocol> m_RequiredProtocollCol;
        private Icon m_Icon;
        private int m_ObjectPointerReferenceCount;

        private QuaneVelDatasetFormat m_PersistentDatasetFormat;
        private IQuaneVelPersistentDataItem m_PersistentDataItem;
        private bool m_DeleteActive;

        private object m_ControlItemLock = new object();
        private AsyncResult<bool> m_DownloadResult;
        private AsyncResult<bool> m_UploadResult;
        private enumExecuteFunctionMode m_ExecuteFunctionMode;
        private bool m_ControlStartDefaultFunction;
        private FunctionItem m_ControlItem;
        private ctrlFDTUserControl m_ControlItemUserControl;
        /// <summary>
        /// Cached by GetScanComponent after the first successful lookup and disposed in Dispose.
        /// </summary>
        private DiagnosisScanComponentBase m_DiagnosisScanComponent;
        private AsyncResult<QuaneVelDiagnosisDataItem> m_DiagnosisScanResult;
        private AsyncResult<QuaneVelDiagnosisDataItem> m_DiagnosisUpdateResult;
        /// <summary>
        /// Starts as NotSupported.
        /// </summary>
        private PWID.Enumerations.QuaneVelEnumProjectNodeDiagnosisState m_DiagnosisState = QuaneVelEnumProjectNodeDiagnosisState.NotSupported;
        private DateTime m_DiagnosisTimeStamp = DateTime.MinValue;
        /// <summary>
        /// Records which of the three lookups in GetScanComponent produced the cached scan
        /// component.
        /// </summary>
        private QuaneVelEnumProjectNodeDiagnosisSource m_DiagnosisSource;
        /// <summary>
        /// Created in the constructor for this node, destroyed in Dispose, and handed out by
        /// GetProxyWrapper.
        /// </summary>
        private clsCCProxyWrapper m_CCProxyWrapper;
        private bool m_ChangeEventBlocked = false;
        private object m_ChangeEventBlockedLockObject = new object();


        // ///////////////////////////////////////////////////////////////////////////////////////
#region Constructor/-destructor
        // ///////////////////////////////////////////////////////////////////////////////////////
        internal clsProjectNode(IQuaneVelCatalogueNode cataloguenode, IQuaneVelProjectNode parentprojectnode
            , IQuaneVelDeviceInt pwdo, IDTMListItem dtmitem, IQuaneVelPersistentDataItem persistentdata)
        {
            // The system tag starts as the base descriptor id; a restored node replaces it with
            // the persistent item's Name.
            m_SystemTag = base.IQuaneVelDescriptor_id;
            m_CCProxyWrapper = new clsCCProxyWrapper(this);

            m_CatalogueNode = cataloguenode;
            m_PWDO = pwdo;
            // The cast throws InvalidCastException unless pwdo is a clsPWDO, so callers must pass
            // that concrete type.
            m_PWDOInt = (clsPWDO)pwdo;

            // cataloguenode is dereferenced here, so it must not be null.
            m_DeviceName = cataloguenode.Name;

            m_PersDataCol = new Dictionary<string, string>();
            m_ParentCol = new List<IQuaneVelProjectNode>();
            if (parentprojectnode != null)
                m_ParentCol.Add(parentprojectnode);
            m_ChildrenCol = new List<IQuaneVelProjectNode>();

            m_SupportedProtocollCol = new List<QuaneVelProtocol>();
            m_RequiredProtocollCol = new List<QuaneVelProtocol>();

            if (persistentdata != null)
            {
                m_PersistentDataItem = persistentdata;
                m_SystemTag = m_PersistentDataItem.Name;

                // The "Data" item's value is an XML string; it is encoded as UTF-8 into a stream
                // so that PWDataReader can parse it.
                using (MemoryStream xmlstream = new MemoryStream(Encoding.UTF8.GetBytes(m_PersistentDataItem.GetItem("Data").Value as string)))
                using (PWDataReader pwdata = new PWDataReader(xmlstream, true))
                {
                    // If the XML is not valid, every field keeps its initial value and the change
                    // state is not set to NOCHANGE.
                    if (pwdata.IsValid())
                    {
                        pwdata.GetValue("CreationDate", out m_CreationDate, DateTime.Now);
                        pwdata.GetValue("ChangeDate", out m_ChangeDate, DateTime.Now);
                        pwdata.GetValue("Caption", out m_Caption, "");
                        pwdata.GetValue("Tagname", out m_Tagname, "");
                        pwdata.GetValue("Address", out m_Address, "");

                        // A node that has just been loaded counts as unchanged until something is
                        // edited.
                        m_ChangeState = QuaneVelEnumNodeChangeState.NOCHANGE;
                        m_PersistentDataChanged = false;

                        pwdata.GetValue("Comment", out m_Comment, "");

                        lock (m_PersDataCol)
                        {
                            // Ids start at 1 and the loop stops at the first empty or missing
                            // "DataIdN". For example, DataId1="A", Data1="x", DataId2="B",
                            // Data2="" and no DataId3 give the entries A→"x" and B→"". A repeated
                            // data id makes Dictionary.Add throw, and the exception leaves the
                            // constructor.
                            int id = 1;
                            string dataid = "";
                            string data = "";

                            m_PersDataCol.Clear();

                            do
                            {
                                pwdata.GetValue("DataId" + id.ToString(), out dataid, "");
                                if (!String.IsNullOrEmpty(dataid))
                                {
                                    pwdata.GetValue("Data" + id.ToString(), out data, "");
                                    m_PersDataCol.Add(dataid, data);
                                    id = id + 1;
                                }
                            }
                            while (!String.IsNullOrEmpty(dataid));
                        }
                    }
                    xmlstream.Close();
                }
            }
            else
            {
                // A new node is marked ADDED and dirty, so the next database save writes it.
                m_ChangeState = QuaneVelEnumNodeChangeState.ADDED;
                m_PersistentDataChanged = true;
                m_ChangeDate = DateTime.Now;
            }

            // Dispose removes these subscriptions; it can do so with new delegate instances
            // because delegates compare equal by target and method.
            m_PWDOInt.PWBO.Database.BeforeSaveEvent += new EventHandler<QuaneVelEventBaseArgs>(PWDB_BeforeSaveEvent);
            m_PWDOInt.PWBO.Database.AfterSaveEvent
              += new EventHandler<PWID.EventArgs.QuaneVelEventActionProjectArgs>(PWDB_AfterSaveEvent);

            SetDTMListItem(dtmitem, false);

            if (persistentdata == null)
            {
                // The node is registered under its parent node, or under the device object when
                // there is no parent. The End call blocks, so the constructor returns only after
                // registration; a null async result skips the wait.
                IAsyncResult result;

                result = m_PWDOInt.PWBO.Database.BeginAddPersistentObject
                  (this, (parentprojectnode != null ? (IQuaneVelDescriptor)parentprojectnode : m_PWDO)
                 , PWDB_AddPersistentObject, null);
                if (result != null)
                    m_PWDOInt.PWBO.Database.EndAddPersistentObject(result);
            }

            // Only new nodes that have a DTM item compute their address; restored nodes keep the
            // persisted "Address".
            if (dtmitem != null)
            {
                if (persistentdata == null)
                    m_Address = GetAddress();
            }
            else
                m_Caption += " [LOAD ERROR]";

            // The catalogue icon is used as a fallback if no icon was set while the DTM item was
            // being applied.
            if (m_Icon == null)
                m_Icon = cataloguenode.Icon;
        }

        protected override bool Dispose(bool disposing)
        {
            // The method returns true only when every step runs without an exception; on an
            // exception it shows the error and returns false, and any later steps are skipped.
            bool result = false;
            try
            {
                PWDebug.TraceIn();

                // Proxy, scan component, parent and database cleanup run only on explicit
                // disposal, but the references below are cleared in both cases.
                if (disposing)
                {
                    if (m_CCProxyWrapper != null)
                        m_CCProxyWrapper.DestroyClass();
                    if (m_DiagnosisScanComponent != null)
                        m_DiagnosisScanComponent.Dispose();

                    // Only the first parent is told about the removal; it is waited for (as the
                    // channel's Dispose does), so a finished removal leaves no child behind.
                    if (m_ParentCol != null && m_ParentCol.Count > 0)
                    {
                        IQuaneVelProjectNodeInt parent
                            = m_ParentCol[0] as IQuaneVelProjectNodeInt;
                        if (parent != null)
                        {
                            parent.EndOnRemoveChild(parent.BeginOnRemoveChild
                              (this, null, null));
                        }
                    }

                    // Each link of the chain is checked because the database may already be gone
                    // when the node is disposed.
                    if (m_PWDOInt != null && m_PWDOInt.PWBO != null
                      && m_PWDOInt.PWBO.Database != null)
                    {
                        IQuaneVelDatabase pwdb = m_PWDOInt.PWBO.Database;
                        IAsyncResult asyncRes = null;

                        pwdb.BeforeSaveEvent -= new EventHandler<QuaneVelEventBaseArgs>(PWDB_BeforeSaveEvent);
                        pwdb.AfterSaveEvent -= new EventHandler<QuaneVelEventActionProjectArgs>(PWDB_AfterSaveEvent);

                        // Removing the persistent object is waited for synchronously, as it is
                        // when the node is added in the constructor.
                        asyncRes = pwdb.BeginRemovePersistentObject
                          (this, null, null);
                        if (asyncRes != null)
                            pwdb.EndRemovePersistentObject(asyncRes);
                    }
                }

                // From here on, GetProxyWrapper returns a wrapper built with null.
                m_PersDataCol = null;
                m_ParentCol = null;
                m_ChildrenCol = null;
                m_PersistentDataItem = null;
                m_CCProxyWrapper = null;
                m_SupportedProtocollCol = null;
                m_RequiredProtocollCol = null;
                m_CatalogueNode = null;
                m_PWDO = null;
                m_PWDOInt = null;
                m_Icon = null;
                m_DiagnosisScanComponent = null;

                result = true;
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }

            return result;
        }

        #endregion

        /// <summary>
        /// The component is created lazily, in this priority order: a device-specific component,
        /// then an FDT version component, then a protocol component. m_DiagnosisSource records
        /// which one succeeded. A null result is not cached, so the next call searches again.
        /// Lookup exceptions, including assembly load failures, are logged, and whatever was
        /// assigned before the exception is returned.
        /// </summary>
        private DiagnosisScanComponentBase GetScanComponent()
        {
            if (m_DiagnosisScanComponent == null)
            {
                try
                {
                    m_DiagnosisScanComponent = GetDeviceScanComponent();
                    if (m_DiagnosisScanComponent != null)
                        m_DiagnosisSource = QuaneVelEnumProjectNodeDiagnosisSource.DeviceUpdate;
                    else
                    {
                        m_DiagnosisScanComponent = GetFdtScanComponent();
                        if (m_DiagnosisScanComponent != null)
                            m_DiagnosisSource = QuaneVelEnumProjectNodeDiagnosisSource.FDT;
                        else
                        {
                            m_DiagnosisScanComponent = GetProtocolScanComponent();
                            if (m_DiagnosisScanComponent != null)
                                m_DiagnosisSource = QuaneVelEnumProjectNodeDiagnosisSource.Protocol;
                        }
                    }
                }
                catch (Exception ex)
                {
                    PWDebug.ShowData(this, 1, "GetScanComponent Exception: " + ex.Message);
                }
            }

            return m_DiagnosisScanComponent;
        }

        /// <summary>
        /// Picks a registry entry by FDT version under the value name "FDTTYPE": "FDT_1_2_1" for an
        /// FDT 1.2 DTM that implements IDtmSingleDeviceDataAccess, and "FDT_2_0" for an FDT 2.0 DTM
        /// whose OnlineOperations is available. Any other proxy gives null.
        /// </summary>
        private DiagnosisScanComponentBase GetFdtScanComponent()
        {
            DiagnosisScanComponentBase result = null;

            using (clsCCProxyWrapper ccproxywrapper = this.GetProxyWrapper())
            {
                IDTMProxy proxy = ccproxywrapper.GetProxy();

                if (proxy != null)
                {
                    if (proxy is IFDT12xDTMProxy)
                    {
                        IDtmSingleDeviceDataAccess fdtdtm
                          = (((IFDT12xDTMProxy)proxy).FDTDTM as IDtmSingleDeviceDataAccess);
                        if (fdtdtm != null)
                            result = GetScanComponentByRegistryEntry
                              ("FDT_1_2_1", "FDTTYPE");
                    }
                    else if (proxy is IFDT2DTMProxy)
                    {
                        IFDT2DTMProxy fdtdtm2 = (IFDT2DTMProxy)proxy;
                        if (fdtdtm2.FDTDTM != null && fdtdtm2.FDTDTM.OnlineOperations != null)
                            result = GetScanComponentByRegistryEntry
                               ("FDT_2_0", "FDTTYPE");
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Matches the catalogue ProgId against the "DEVICE" values of the registered scan
        /// components.
        /// </summary>
        private DiagnosisScanComponentBase GetDeviceScanComponent()
        {
            DiagnosisScanComponentBase result = null;

            if (m_CatalogueNode != null)
                result = GetScanComponentByRegistryEntry
                  (m_CatalogueNode.ProgId, "DEVICE");

            return result;
        }

        /// <summary>
        /// Applies only when the first parent is a channel node and that channel's first parent is
        /// a gateway that supports the ScanCapableGateway use case. In that case it looks for
        /// protocols that this device requires and the channel supports.
        /// </summary>
        private DiagnosisScanComponentBase GetProtocolScanComponent()
        {
            DiagnosisScanComponentBase result = null;
            IQuaneVelProjectNode channel = null, gateway = null;

            if (m_ParentCol.Count > 0)
                channel = m_ParentCol[0];
            if (channel != null && channel is clsProjectNodeChannel
              && channel.Parents != null && channel.Parents.Count > 0)
                gateway = channel.Parents[0];
            if (gateway != null && gateway.CatalogueObject.UseCaseSupported
              (QuaneVelEnumDeviceUseCase.ScanCapableGateway) == false)
                gateway = null;
            if (gateway != null)
            {
                IQuaneVelCatalogueNode channelcatalogue = channel.CatalogueObject;
                if (channelcatalogue != null)
                {
                    ReadOnlyCollection<QuaneVelProtocol> reqprotocols = m_CatalogueNode.RequiredProtocols;
                    ReadOnlyCollection<QuaneVelProtocol> suppprotocols = channelcatalogue.SupportedProtocols;

                    foreach (QuaneVelProtocol reqpro in reqprotocols)
                    {
                        // Protocol ids are compared case-insensitively; for example, "abc" matches
                        // "ABC". The inner break stops searching the channel's protocols once a
                        // component is found for the current required protocol.
                        foreach (QuaneVelProtocol supppro in suppprotocols)
                        {
                            if (reqpro.Id.ToUpper() == supppro.Id.ToUpper())
                            {
                                result = GetScanComponentByRegistryEntry
                                  (reqpro.Id, "PROT");
                                if (result != null)
                                    break;
                            }
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Each subkey under "&lt;LocalMachineRegistryPath&gt;\DiagnosisScan" describes one
        /// component, and its "Supported" subkey holds values named by component type ("FDTTYPE",
        /// "DEVICE" or "PROT") whose data is an identifier. The first subkey that matches and loads
        /// a component wins.
        /// </summary>
        private DiagnosisScanComponentBase GetScanComponentByRegistryEntry
          (string identifier, string componentType)
        {
            DiagnosisScanComponentBase result = null;

            // The registry key is opened once and shared by all nodes through a static field. It
            // is never closed.
            if (m_RegDiagnosisUpdate == null)
            {
                m_RegDiagnosisUpdate = Registry.LocalMachine.OpenSubKey
                  (Path.Combine(m_PWDOInt.PWPOUiKernel.SystemInformation.LocalMachineRegistryPath, "DiagnosisScan"));
            }

            String[] subKeyNames = m_RegDiagnosisUpdate.GetSubKeyNames();
            foreach (var subKeyName in subKeyNames)
            {
                RegistryKey subKey = m_RegDiagnosisUpdate.OpenSubKey(subKeyName);
                RegistryKey supKey = subKey.OpenSubKey("Supported");
                String[] supValueNames = supKey.GetValueNames();
                foreach (String supValueName in supValueNames)
                {
                    // The value name must equal componentType exactly, while the identifier is
                    // compared case-insensitively; for example, FDTTYPE="fdt_2_0" matches
                    // "FDT_2_0".
                    if (supValueName == componentType)
                    {
                        String supValue = supKey.GetValue(componentType) as String;
                        if (supValue.ToUpper() == identifier.ToUpper())
                        {
                            result = LoadScanComponent(subKey);
                            if (result != null)
                                break;
                        }
                    }
                }
                if (result != null)
                    break;
            }

            return result;
        }

        private DiagnosisScanComponentBase LoadScanComponent
          (RegistryKey scanComponentRegKey)
        {
            DiagnosisScanComponentBase result = null;
            string path, className;

            // "$(QuaneVelPath)" in the registry path is replaced with the installation path. The
            // class name is the assembly name plus the "Object" value. For example, assembly
            // "Scan" with Object "Comp" gives the class "Scan.Comp".
            path = scanComponentRegKey.GetValue("Path").ToString();
            path = path.Replace("$(QuaneVelPath)", m_PWDOInt.PWPOUiKernel.SystemInformation.Path);
            // LoadFrom throws if the file cannot be loaded; GetScanComponent catches the
            // exception.
            Assembly asm = Assembly.LoadFrom(path);
            className = asm.GetName().Name + "." + scanComponentRegKey.GetValue("Object").ToString();
            // The component is constructed with this node as its only argument. A missing type, or
            // one that is not a DiagnosisScanComponentBase, gives null.
            result = asm.CreateInstance
              (className, false, BindingFlags.CreateInstance, null, new object[] { this }, null, null)
              as DiagnosisScanComponentBase;

            return result;
        }

        /// <summary>
        /// Retrieves the proxy wrapper object.
        /// </summary>
        /// <returns>Proxywrapper object</returns>
        /// <remarks>If it can not be retrieved a dummy object is returned.</remarks>
        internal clsCCProxyWrapper GetProxyWrapper()
        {
            // Both branches return an object, so callers can call GetProxy without a null check;
            // after Dispose they get the wrapper built with null.
            if (m_CCProxyWrapper != null)
                return m_CCProxyWrapper;

            return new clsCCProxyWrapper(null);
        }

        /// <summary>
        /// Retrieves the default function id.
        /// </summary>
        /// <returns></returns>
        private int? GetDefaultFunctionId()
        {
            // Sources are tried in order: the FDT 1.2 XML attribute "defaultFunctionId" on the
            // root FDT element, then the proxy's DefaultFunctionId, then the function id of the
            // standard function in DTMFunctions. The result is null when there is no DTM list
            // item, no proxy, no id, or an id that is not numeric; for example, "12" gives 12 and
            // "abc" gives null.
            int? result = null;

            if (m_CCDtmListItem != null)
            {
                using (clsCCProxyWrapper ccproxywrapper = this.GetProxyWrapper())
                {
                    IDTMProxy proxy = ccproxywrapper.GetProxy();
                    if (proxy != null)
                    {
                        string id = "";

                        if (proxy is IFDT12xDTMProxy)
                        {
                            IFDT12xDTMProxy fdtdtmProxy = proxy as IFDT12xDTMProxy;
                            clsXml xmlfunc = new clsXml();
                            XmlElement xmlfdt = null;

                            xmlfunc.XmlStream = fdtdtmProxy.FDTXmlFunctions;
                            xmlfdt = xmlfunc.SelectSingleNode("x:FDT") as XmlElement;
                            if (xmlfdt != null && xmlfdt.HasAttribute("defaultFunctionId"))
                                id = xmlfdt.Attributes["defaultFunctionId"].Value;
                        }

                        // FDT 2.0 proxies skip the XML step and start here.
                        if (id == "" && !String.IsNullOrEmpty(((IProxyBaseFunctions)proxy).DefaultFunctionId))
                            id = ((IProxyBaseFunctions)proxy).DefaultFunctionId;

                        if (id == "")
                        {
                            // Try to find it in the dtmlist gui functions
                            FunctionInfo functions = null;

                            try
                            {
                                // A failing DTMFunctions call is logged and treated as if no
                                // functions were available.
                                functions = ((IProxyBaseFunctions)proxy).DTMFunctions;
                            }
                            catch (Exception ex)
                            {
                                PWDebug.ShowData(this, 1
                                  , "IDTMProxy.DTMFunctions Error: " + ex.Message);
                            }

                            if (functions != null)
                            {
                                FunctionItem fi = GetStandardFunction(functions);

                                if (fi != null)
                                {
                                    if (fi is CommandFunction)
                                        id = ((CommandFunction)fi).FunctionId.ToString();
                                    else if (fi is UiFunction)
                                        id = ((UiFunction)fi).FunctionId.ToString();
                                }
                            }
                        }

                        if (id != "")
                        {
                            try
                            {
                                result = Convert.ToInt32(id);
                            }
                            catch { }
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Retrieves the default function information for a FDT 1.2 or FDT 2.0 device.
        /// </summary>
        /// <param name="uityp">User interface type</param>
        /// <param name="uitypinfo">User interface type parameter</param>
        /// <remarks>
        /// If no standard function is available "defaultFunctionId" must be set.
        /// </remarks>
        private bool GetDefaultFunctionInfo(out QuaneVelEnumUserinterfaceType uityp, out string uitypinfo)
        {
            // Returns true with Custom when a default function id exists, and uitypinfo stays "".
            // For FDT 1.2 this needs both the XML attribute and a non-empty proxy
            // DefaultFunctionId; for FDT 2.0 it needs only the latter. Otherwise a standard
            // function gives Standard with, for example, "FUNCTIONID=3". With neither, the result
            // is false and the type is None.
            bool defaultfuncfound = false;

            uityp = QuaneVelEnumUserinterfaceType.None;
            uitypinfo = "";

            if (m_CCDtmListItem != null)
            {
                using (clsCCProxyWrapper ccproxywrapper = this.GetProxyWrapper())
                {
                    IDTMProxy proxy = ccproxywrapper.GetProxy();

                    if (proxy != null)
                    {
                        if (proxy is IFDT12xDTMProxy)
                        {
                            IFDT12xDTMProxy fdtdtm = proxy as IFDT12xDTMProxy;
                            clsXml xmlfunc = new clsXml();
                            XmlElement xmlfdt = null;

                            xmlfunc.XmlStream = fdtdtm.FDTXmlFunctions;
                            xmlfdt = xmlfunc.SelectSingleNode("x:FDT") as XmlElement;
                            if (xmlfdt != null)
                                defaultfuncfound = xmlfdt.HasAttribute("defaultFunctionId");
                        }
                        else
                        {
                            // FDT 2.0: If it is not 'null', be support a default function
                            defaultfuncfound = true;
                        }

                        if (defaultfuncfound)
                        {
                            // The proxy's own DefaultFunctionId has the final say, even when the
                            // FDT 1.2 XML has the attribute.
                            defaultfuncfound = !String.IsNullOrEmpty(((IProxyBaseFunctions)proxy).DefaultFunctionId);

                            if (defaultfuncfound)
                                uityp = QuaneVelEnumUserinterfaceType.Custom;
                        }

                        if (!defaultfuncfound)
                        {
                            // Assume 'standard' user interface
                            FunctionInfo functions = null;

                            try
                            {
                                functions = ((IProxyBaseFunctions)proxy).DTMFunctions;
                            }
                            catch (Exception ex)
                            {
                                PWDebug.ShowData(this, 1
                                  , "IDTMProxy.DTMFunctions Error: " + ex.Message);
                            }

                            if (functions != null)
                            {
                                FunctionItem fi = GetStandardFunction(functions);

                                if (fi != null)
                                {
                                    defaultfuncfound = true;
                                    uityp = QuaneVelEnumUserinterfaceType.Standard;
                                    // A standard function that is neither a command nor a UI
                                    // function still returns true and Standard, but leaves
                                    // uitypinfo empty.
                                    if (fi is CommandFunction)
                                        uitypinfo = CFUNCTIONIDPREFIX + ((CommandFunction)fi).FunctionId.ToString();
                                    else if (fi is UiFunction)
                                        uitypinfo = CFUNCTIONIDPREFIX + ((UiFunction)fi).FunctionId.ToString();
                                }
                            }
                        }
                    }
                }
            }

            return defaultfuncfound;
        }

        /// <summary>
        /// Copies srcitem and its whole subtree under dstitem, depth first and in source order; the
        /// recursion depth equals the depth of the tree.
        /// </summary>
        private void AddPersistentItem(IQuaneVelPersistentDataItem dstitem, IQuaneVelPersistentDataItem srcitem)
        {
            IQuaneVelPersistentDataItem item = dstitem.AddItem(srcitem.Name, srcitem.Value);

            foreach (IQuaneVelPersistentDataItem childitem in srcitem.Items)
                AddPersistentItem(item, childitem);
        }

        /// <summary>
        /// Closes the progress window.
        /// </summary>
        private void CloseProgressWindow()
        {
            PWID.Interfaces.IQuaneVelWindow wnd = null;

            // The window is looked up under the lock, and a stale id whose window no longer exists
            // is cleared there. The unload is started after the lock is released, so the lock is
            // not held during the window call.
            lock (m_ProgressWndLockObject)
            {
                if (m_ProgressWndId != "")
                {
                    wnd = m_PWDOInt.PWPOUiKernel.GetWindow(m_ProgressWndId);
                    if (wnd == null)
                        m_ProgressWndId = "";
                }
            }

            if (wnd != null)
            {
                // Each unload request is given a fresh GUID.
                wnd.BeginUnload(clsGuid.GetGuid(false), null, null);
                m_ProgressWndId = "";
            }
        }
    }
}
