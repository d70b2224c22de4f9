/*
 * Runs one topology scan for a node as a chain of steps: Connect, then Scan, then HardwareIdent,
 * then AddDevices, then Done. Each step either starts a child action and moves on from that
 * action's StateChanged handler, or moves on at once by calling StateMachine again. Derived
 * classes supply the Scan step. InterpretScanIdentification turns m_ScanList into assignments in
 * m_DeviceList, and into entries in m_IdentList for those that need manufacturer identification
 * first; the last two steps work through those lists. Progress goes out through the ScanProgress
 * event as a running total in m_Progress. Two static caches map protocol ids to XSL files that
 * convert catalogue identification data.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using System.IO;

using PWBaseAddin.TopologyScan.Interfaces;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes.Actions;

using PWUtil5;
using PWID.Interfaces;
using PWID.Classes;

using Fdt.Dtm;

using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;
using Microsoft.Win32;

namespace PWBaseAddin.TopologyScan.Classes.Actions
{
    /// <summary>
    /// This is the base scan action
    /// </summary>
    public abstract class clsActionScanBase : clsBaseAction
    {
        //
        // These are the XSL Transformation files for converting FDT1.2.1 DeviceInformation to FDT1.2 MW DeviceInformation
        //
        static Dictionary<string, string> m_FDT121XSLTransformList = new Dictionary<string, string>();
        /// <summary>
        /// Both caches are static, so every scan action in the process shares them. Keys are
        /// protocol ids with braces removed and upper-cased. An empty result is cached too, so a
        /// protocol without a transformation is looked up only once.
        /// </summary>
        static Dictionary<string, string> m_FDT12XSLTransformList = new Dictionary<string, string>();

        /// <summary>
        /// Progress added by SkipState when the Connect step is skipped. It equals the 15 that
        /// SetScanState adds for Connect plus the 10 that StateDone adds when the step ends. Both
        /// start paths therefore reach 40 after entering Scan: 15+10+15 with a connect, or 25+15
        /// without one.
        /// </summary>
        private int CSCANINCR = 25;
        /// <summary>
        /// The scan states
        /// </summary>
        protected enum enumScanState
        {
            /// <summary>
            /// Skipped by DoStartAction when a non-channel node is already connected.
            /// </summary>
            Connect,
            Scan,
            /// <summary>
            /// Works through m_IdentList one entry per pass, starting a manufacturer identification
            /// action for the head entry.
            /// </summary>
            HardwareIdent,
            /// <summary>
            /// Hands m_DeviceList to a clsActionAddDeviceList child action, or finishes at once
            /// when that list is null.
            /// </summary>
            AddDevices,
            /// <summary>
            /// StateMachine does nothing in this state; SetScanState sets the progress to 100 when
            /// it is entered.
            /// </summary>
            Done
        }

        protected enum enumConfiguredState
        {
            ConfiguredAndAvailable,
            ConfiguredAndNotAvailable,
            NotConfiguredAndAvailable
        }

        //
        //The QuaneVel system object
        //
        /// <summary>
        /// The QuaneVel system object
        /// </summary>
        protected IQuaneVelSystemInformation m_QuaneVel = null;

        /// <summary>
        /// Taken from node.Addin in the constructor rather than from the addin argument. It is used
        /// for localized strings and the topology extension, and it is set to null by Dispose.
        /// </summary>
        protected clsPWBaseAddin m_Addin;

        /// <summary>
        /// When true, AddMatchIssue lists every candidate in an issue, including those with a match
        /// value of 0.
        /// </summary>
        protected bool m_ShowAllDevices = false;
        /// <summary>
        /// DoNotShow keeps only Ident and Specific catalogue entries as candidates. ShowAndUse also
        /// lets the best Generic, BlockSpecificProfile or Profile entry be assigned automatically
        /// when there is no 100% match.
        /// </summary>
        protected enumUseGenericDtm m_UseGenericDTM = enumUseGenericDtm.Show;
        /// <summary>
        /// When true, a scanned device with exactly one candidate at match value 100 or more is
        /// assigned automatically. Two or more such candidates cancel the automatic choice.
        /// </summary>
        protected bool m_Add100PercentMatch = true;
        /// <summary>
        /// When true, a 100% candidate with support level Ident is queued for manufacturer
        /// identification instead of being decided directly.
        /// </summary>
        protected bool m_DoHardwareIdent = true;

        /// <summary>
        /// the current progress
        /// </summary>
        protected int m_Progress;
        /// <summary>
        /// text for passing current progress state
        /// </summary>
        protected string m_ProgressText = "";
        /// <summary>
        /// Changed only through SetScanState; StateMachine dispatches on it.
        /// </summary>
        private enumScanState m_State = enumScanState.Connect;

        //
        //The scan list
        //The list that is filled from the scan engine
        //after a scan, it can be rescanned several times
        //each scan is stored in a list - so we need a list of lists that
        //contain the whole devices from the start
        //
        protected List<clsSemanticIdList> m_ScanList = null;

        //
        //The device list
        //The list that holds all devices, that should be placed on the system topology
        //
        protected List<clsDeviceAssignment> m_DeviceList = null;

        /// <summary>
        /// Held so that CancelAction can reach the running add-device action; it is set back to
        /// null when that action reports a final state.
        /// </summary>
        private clsActionAddDeviceList m_AddDeviceListAction = null;

        /// <summary>
        /// Queue of scanned devices waiting for manufacturer identification. The code keeps it
        /// either null or non-empty: it is created on first add and reset to null when its last
        /// entry is removed. StateMachine_HardwareIdent relies on this when it reads element 0.
        /// </summary>
        protected List<clsHardwareIdentNode> m_IdentList = null;
        /// <summary>
        /// The identification action currently running for the head of m_IdentList, kept for
        /// CancelAction and cleared once its final state has been handled.
        /// </summary>
        protected clsActionManufacturerIdent m_ManufacturerIdentAction = null;

        /// <summary>
        /// Protocols this scan works with, narrowed in the constructor. SearchCatalogueEntries uses
        /// them to select catalogue nodes and to ask for identification information.
        /// </summary>
        protected ReadOnlyCollection<QuaneVelProtocol> m_ProtocolCol = null;
        protected int m_CurrentProtocolIndex = 0;

        protected bool m_ScanSuccess = false;
        protected bool m_ScanResponseSuccess = false;
        /// <summary>
        /// For a channel node this is the channel's caption; otherwise it is the caption of the
        /// scan project node's first child. It stays empty when there is no such child.
        /// </summary>
        protected string m_ChannelName = "";


        /// <summary>
        /// The topology node being scanned; new placeholder and device nodes are attached below it.
        /// Dispose sets it to null, so the callbacks check IsDisposed or test it for null first.
        /// </summary>
        protected clsTopologyNode m_Node = null;
        /// <summary>
        /// Dispose and CancelAction both unregister this action as a callback observer of this
        /// node.
        /// </summary>
        protected IQuaneVelProjectNode m_ScanProjectNode = null;

        /// <summary>
        /// Protocol choice in the constructor: the node's catalogue supplies the supported
        /// protocols, and a scan-protocol list, when one is found, narrows them. For a channel node
        /// the scan protocols come from the first parent's catalogue object; for any other node
        /// they come from the node's own catalogue object.
        /// </summary>
        public clsActionScanBase(clsPWBaseAddin addin, clsTopologyNode node, IQuaneVelProjectNode scanprojnode)
            : base(addin)
        {
            // Null when the addin does not implement IAddinTopologyExtension; the field defaults
            // above then remain in effect.
            IAddinTopologyExtension topoext = addin as IAddinTopologyExtension;

            m_Node = node;
            // The system object comes from the addin argument, while m_Addin comes from the node.
            m_QuaneVel = addin.UIKernel.SystemInformation;
            m_Addin = node.Addin;
            m_ScanProjectNode = scanprojnode;
            m_ScanList = new List<clsSemanticIdList>();

            //
            //set the topology extension, we need it for the FilterProject function
            //
            if (topoext != null)
            {
                m_UseGenericDTM = topoext.UseGenericDTM;
                m_ShowAllDevices = topoext.ShowAllDevices;
                m_Add100PercentMatch = topoext.Add100PercentMatch;
                m_DoHardwareIdent = topoext.DoHardwareIdent;
            }

            IQuaneVelProjectNode projnode = m_Node.ProjectNode;
            IQuaneVelCatalogueNode catalogue = projnode.CatalogueObject;
            ReadOnlyCollection<QuaneVelProtocol> scanprotcol = null;

            if (m_Node.NodeType == enumTopologyNodeType.ProjectChannel)
            {
                m_ProtocolCol = catalogue.SupportedProtocols;
                m_ChannelName = projnode.Caption;
                // A channel without parents leaves scanprotcol null, so m_ProtocolCol keeps every
                // supported protocol.
                if (projnode.Parents != null && projnode.Parents.Count > 0)
                {
                    // The cast result is used without a check, so the parent's catalogue object
                    // must implement IQuaneVelCatalogueNodeInfo.
                    scanprotcol = (projnode.Parents[0].CatalogueObject as IQuaneVelCatalogueNodeInfo).SupportedScanProtocols;
                }
            }
            else
            {
                m_ProtocolCol = catalogue.SupportedProtocols;
                // The cast result is used without a check, so a non-channel node's catalogue
                // object must implement IQuaneVelCatalogueNodeInfo.
                scanprotcol = (catalogue as IQuaneVelCatalogueNodeInfo).SupportedScanProtocols;

                if (m_ScanProjectNode.Children.Count > 0)
                {
                    m_ChannelName = m_ScanProjectNode.Children[0].Caption;
                }
            }

            // Example of the narrowing, with supported protocols {A,B,C}. A scan list {C,X} gives
            // {C}. A scan list {X} has no overlap and falls back to {A,B,C}. An empty scan list
            // gives {A}; if nothing is supported, it gives an empty list.
            if (scanprotcol != null)
            {
                List<QuaneVelProtocol> protcol = new List<QuaneVelProtocol>();

                if (scanprotcol.Count == 0)
                {
                    if (m_ProtocolCol.Count > 0)
                    {
                        protcol.Add(m_ProtocolCol[0]);
                    }
                }
                else
                {
                    foreach (QuaneVelProtocol prot1 in scanprotcol)
                    {
                        foreach (QuaneVelProtocol prot2 in m_ProtocolCol)
                        {
                            // The match here uses QuaneVelProtocol.Equals, while
                            // SearchCatalogueEntries and InterpretScanIdentification compare
                            // protocols by Id.
                            if (prot1.Equals(prot2))
                            {
                                protcol.Add(prot2);
                                // Each scan protocol adds at most one supported protocol, so the
                                // result follows the order of the scan list, and a protocol
                                // repeated there is added again.
                                break;
                            }
                        }
                    }
                    if (protcol.Count == 0)
                    {
                        foreach (QuaneVelProtocol prot1 in m_ProtocolCol)
                        {
                            protcol.Add(prot1);
                        }
                    }
                }

                m_ProtocolCol = protcol.AsReadOnly();
            }
        }

        /// <summary>
        /// The observer is unregistered only on an explicit dispose. The references are cleared in
        /// both cases, so callbacks that arrive later find IsDisposed set or null fields.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_ScanProjectNode != null)
                {
                    m_ScanProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(),
                                                                        this,
                                                                        null, null);
                }
            }

            m_Node = null;
            m_ScanProjectNode = null;
            m_QuaneVel = null;
            m_Addin = null;

            return base.Dispose(disposing);
        }

        /// <summary>
        /// Looks the normalized protocol id up in the registry under the system's
        /// LocalMachineRegistryPath plus "TopologyScan", in "FDT1.2IdentTransformations", with ""
        /// as the default. The first answer per id, even "", is cached for every later call.
        /// </summary>
        public static string GetFDT12XslTransformationFile(string protid, IQuaneVelSystemInformation quanevel)
        {
            string xsltfile = "";

            // Normalizing means "{ab}" and "AB" share one cache entry.
            protid = clsStringUtil.RemoveBraces(protid).ToUpper();

            if (!m_FDT12XSLTransformList.ContainsKey(protid))
            {
                xsltfile = clsRegistry.GetRegValue(Registry.LocalMachine, 
                                                                 quanevel.LocalMachineRegistryPath + "TopologyScan",
                                                                 "FDT1.2IdentTransformations",
                                                                 protid, "").ToString();
                // "$(QuaneVelPath)" in the registry value is replaced by the installation path so
                // the entry can be stored without an absolute path.
                if (xsltfile != "")
                {
                    // Lets the registry entry be written relative to the installation path.
                    xsltfile = xsltfile.Replace("$(QuaneVelPath)", quanevel.Path);
                }

                m_FDT12XSLTransformList.Add(protid, xsltfile);
            }
            else
            {
                xsltfile = m_FDT12XSLTransformList[protid];
            }

            return xsltfile;
        }

        /// <summary>
        /// Same caching as GetFDT12XslTransformationFile, but when the registry has no entry it
        /// falls back to a directory named after the protocol id under XMLSchemaPath. It takes the
        /// first *.xsl file found there.
        /// </summary>
        public static string GetFDT121XslTransformationFile(string protid, IQuaneVelSystemInformation quanevel)
        {
            string xsltfile = "";

            protid = clsStringUtil.RemoveBraces(protid).ToUpper();

            if (!m_FDT121XSLTransformList.ContainsKey(protid))
            {
                xsltfile = clsRegistry.GetRegValue(Registry.LocalMachine,
                                 quanevel.LocalMachineRegistryPath + "TopologyScan",
                                 "FDT1.2.1IdentTransformations",
                                 protid, "").ToString();
                if (xsltfile == "")
                {
                    string path = quanevel.XMLSchemaPath + clsStringUtil.RemoveBraces(protid);
                    if (Directory.Exists(path))
                    {
                        // Directory.GetFiles does not guarantee an order, so a directory holding
                        // several .xsl files gives no fixed choice.
                        string[] xslfiles = Directory.GetFiles(path, "*.xsl");
                        if (xslfiles.Length > 0)
                        {
                            xsltfile = xslfiles[0];
                        }
                        else
                        {
                            // The empty result is still cached below, so this message appears only
                            // once per protocol id.
                            PWDebug.ShowData(1, "No XSL Transformation found in directory (" + path + ")");
                        }
                    }
                    else
                    {
                        PWDebug.ShowData(1, "XSL Transformation Directory not found (" + path + ")");
                    }
                }
                else
                {
                    // The placeholder is replaced only in registry values; a file found through
                    // the directory fallback is used as it is.
                    xsltfile = xsltfile.Replace("$(QuaneVelPath)", quanevel.Path);
                }

                m_FDT121XSLTransformList.Add(protid, xsltfile);
            }
            else
            {
                xsltfile = m_FDT121XSLTransformList[protid];
            }

            return xsltfile;
        }

        /// <summary>
        /// Applies the XSL file to srcxml and returns the output text. It returns "" when xslfile
        /// is empty, leaving errortext empty. When parsing, loading or transforming throws, it also
        /// returns "" but puts the exception message into errortext, which is how
        /// SearchCatalogueEntries tells the two cases apart.
        /// </summary>
        public static string TransformXml(string xslfile, string srcxml, ref string errortext)
        {
            string res = "";

            errortext = "";

            if (xslfile != "")
            {
                try
                {
                    XslCompiledTransform xslt = new XslCompiledTransform();
                    TextReader textreader = new StringReader(srcxml);
                    XmlReaderSettings readersettings = new XmlReaderSettings();
                    // DTDs are ignored and no resolver is set, so the source document cannot pull
                    // in external resources while it is read.
                    readersettings.DtdProcessing = DtdProcessing.Ignore;
                    readersettings.XmlResolver = null;
                    XPathDocument xpathdoc = new XPathDocument(XmlReader.Create(textreader, readersettings));
                    StringBuilder dst = new StringBuilder();
                    TextWriter textwriter = new StringWriter(dst);

                    // The stylesheet is compiled again on every call; only the file name is
                    // cached.
                    xslt.Load(xslfile);
                    xslt.Transform(xpathdoc, null, textwriter);

                    res = dst.ToString();

                    PWDebug.ShowData(0, " Transformed Response <" + res + ">");
                }
                catch (Exception e)
                {
                    errortext = e.Message;
                    PWDebug.ShowData(0, " Transform exception <" + e.Message + ">");
                }
            }
            return res;
        }

        /// <summary>
        /// Arguments are the action, the scanned node, the accumulated percentage and the current
        /// step text. SetScanState, StateDone, SkipState and OnScanProgress change m_Progress or
        /// report only while this event has subscribers.
        /// </summary>
        public event DelegateScanProgress ScanProgress;

        //===========================================================
        // DoStartAction
        //
        // Start a scan action.
        // First the node has to be connected with the current DTM
        //===========================================================
        protected override void DoStartAction()
        {
            // Resets the per-run fields so that progress and scan results start from zero.
            bool alreadyConnected = false;

            m_ScanList = new List<clsSemanticIdList>();
            m_CurrentProtocolIndex = 0;

            m_Progress = 0;
            m_ScanSuccess = false;
            m_ScanResponseSuccess = false;


            // A channel node always goes through Connect; other nodes skip it when their
            // InitialConnected flag is set.
            if (m_Node.NodeType != enumTopologyNodeType.ProjectChannel)
            {
                alreadyConnected = m_Node.InitialConnected;
            }

            if (alreadyConnected)
            {
                // SkipState credits the Connect step's share of progress, so a skipped connect
                // reports the same totals as a completed one.
                SkipState();
                SetScanState(enumScanState.Scan);
            }
            else
            {
                SetScanState(enumScanState.Connect);
            }

            // Only the first step runs inside this call; later steps are entered from child-action
            // callbacks or by the step methods calling StateMachine again.
            StateMachine();

        }

        //================================================
        // CancelAction
        //
        // Cancel a scan action.
        //================================================
        public override bool CancelAction()
        {
            // Cancels the identification and add-device children held in fields, stops observing
            // the scan project node, and reports DONECANCEL at once without waiting for the
            // children's own state changes. The connect action is not kept in a field, so it is
            // not reached from here.
            bool ret = false;

            if (m_AddDeviceListAction != null)
            {
                m_AddDeviceListAction.CancelAction();
            }

            if (m_ManufacturerIdentAction != null)
            {
                m_ManufacturerIdentAction.CancelAction();
            }

            if (m_ScanProjectNode != null)
            {
                m_ScanProjectNode.BeginRemoveObjectCallbackObserver(clsGuid.GetGuid(),
                                                                    this,
                                                                    null, null);
            }

            SetState(enumActionState.DONECANCEL);
            ret = true;

            return ret;
        }

        //===========================================================================================
        // StateMachine
        //
        // Control the scan machine
        // When all scans were made successfully, interprete the results and build the device_list
        //===========================================================================================
        protected void StateMachine()
        {
            // Runs the handler for the current step. Each handler either starts a child action
            // whose callback calls SetScanState and StateMachine again, or does so directly. Done
            // falls through to the default case and ends the chain.
            switch (m_State)
            {
                case enumScanState.Connect:
                    StateMachine_Connect();
                    break;

                case enumScanState.Scan:
                    StateMachine_Scan();
                    break;

                case enumScanState.HardwareIdent:
                    StateMachine_HardwareIdent();
                    break;

                case enumScanState.AddDevices:
                    StateMachine_AddDevices();
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Derived classes supply the scan step. The steps after it read m_IdentList and
        /// m_DeviceList, which InterpretScanIdentification fills from m_ScanList.
        /// </summary>
        protected abstract void StateMachine_Scan();

        /// <summary>
        /// A channel is connected through its parent's project node; any other node is connected
        /// through its own. The handler is attached before StartAction so that a completion raised
        /// during StartAction is not missed.
        /// </summary>
        protected void StateMachine_Connect()
        {
            clsBaseAction action = null;
            IQuaneVelProjectNode projn = null;

            if (m_Node.NodeType == enumTopologyNodeType.ProjectChannel)
            {
                projn = m_Node.Parent.ProjectNode;
            }
            else
            {
                projn = m_Node.ProjectNode;
            }
            action = new PWBaseAddin.ActionClasses.clsActionConnectNode(Addin, projn, false);
            action.StateChanged += new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
            action.StartAction();

        }

        /// <summary>
        /// Only final states are handled; the switch ignores any other state. Removing the handler
        /// with a new delegate instance works because delegates with the same target and method
        /// compare equal.
        /// </summary>
        void Connect_StateChanged(object sender, enumActionState newstate)
        {
            clsBaseAction action = sender as clsBaseAction;

            if (!IsDisposed)
            {
                switch (newstate)
                {
                    case enumActionState.DONESUCCESS:
                        int nodepos;
                        bool bcont = true;

                        StateDone();

                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
                        action.Dispose();
                        //-------------------------
                        //switch to the next state
                        //-------------------------
                        nodepos = m_Node.ScanEngine.GetNodePosition(m_Node);

                        if (nodepos < (m_Node.ScanEngine.NodeListCount - 1))
                        {
                            bcont = !(m_Node.ScanEngine.GetNode(nodepos + 1).Parent == m_Node);
                        }

                        if (bcont)
                        {
                            SetScanState(enumScanState.Scan);
                            StateMachine();
                        }
                        else
                        {
                            SetScanState(enumScanState.Done);
                            SetState(enumActionState.DONESUCCESS);
                        }

                        
                        break;

                    case enumActionState.DONECANCEL:
                    case enumActionState.DONEERROR:
                        // The node and addin are copied first because StateDone raises
                        // ScanProgress. A subscriber that disposes this action there would set the
                        // fields to null, and the locals still allow the issue to be attached.
                        clsTopologyNode node = m_Node;
                        clsPWBaseAddin addin = m_Addin;

                        StateDone();

                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
                        action.Dispose();

                        if (node != null)
                        {
                            // Both a cancelled and a failed connect record the same connect-error
                            // issue and log entry, and both end the action with DONEERROR.
                            node.AddIssue(new clsIssueDTMConfiguration(node, clsHelper.GetString(addin, enumLanguageId.ScanConnectError)));
                            node.AddErrorLogEntry(enumErrorLogClass.ScanError, clsHelper.GetString(addin, enumLanguageId.ScanConnectError));
                        }

                        SetScanState(enumScanState.Done);
                        SetState(enumActionState.DONEERROR);
                        break;

                }
            }
            else
            {
                // After disposal the connect action is only detached and released; no step or
                // state change follows.
                action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(Connect_StateChanged);
                action.Dispose();
            }
        }


        private void StateMachine_HardwareIdent()
        {
            // A null list means nothing needs identification, so the action moves straight on to
            // AddDevices.
            if (m_IdentList == null)
            {
                StateDone();

                SetScanState(enumScanState.AddDevices);
                StateMachine();
            }
            else
            {
                // Only the head entry is handled here; ManufacturerIdent_StateChanged removes it
                // and calls StateMachine again, so the entries run one after another in queue
                // order.
                clsHardwareIdentNode node = m_IdentList[0];

                // The identification action receives the FDT 1.2.1 transformation file for the
                // entry's protocol; this can be "" when none was found.
                m_ManufacturerIdentAction = new clsActionManufacturerIdent(Addin, node, GetFDT121XslTransformationFile(node.ProtocolId), node.ProtocolId);
                m_ManufacturerIdentAction.StateChanged += new clsBaseAction.DelgateStateChangedEvent(ManufacturerIdent_StateChanged);
                m_ManufacturerIdentAction.StartAction();
            }
        }

        private void ManufacturerIdent_StateChanged(object sender, enumActionState newstate)
        {
            // The whole handler runs inside a try block whose exceptions are only logged, so an
            // error here does not reach the action that raised the event.
            try
            {
                PWDebug.TraceIn();
                PWDebug.ShowData(0, "ActionState: " + newstate.ToString());

                switch (newstate)
                {
                    case enumActionState.DONESUCCESS:
                    case enumActionState.DONECANCEL:
                    case enumActionState.DONEERROR:

                        clsBaseAction action = sender as clsBaseAction;
                        bool identsuccess = false;


                        StateDone();

                        // Automatic assignment after identification happens only for a successful
                        // run with m_Add100PercentMatch set; otherwise the device always ends up
                        // as a placeholder with an issue.
                        if (m_Add100PercentMatch && 
                            newstate == enumActionState.DONESUCCESS)
                        {
                            clsDeviceAssignment devassign = null;
                            int count = 0;

                            foreach (clsCatalogueMatch os in m_IdentList[0].FullList)
                            {
                                // The candidates' match values are calculated again against the
                                // entry's semantic id list before counting 100% matches.
                                os.CalculateMatchValue(m_IdentList[0].SemanticIdList);

                                if (os.MatchValue >= 100)
                                {
                                    PWDebug.ShowData(0, "MatchedDevice: " + os.CatalogueNode.Name + " MatchValue=" + os.MatchValue.ToString());
                                    // Exactly one candidate at 100 or more is assigned. Example:
                                    // values 100, 80, 100 give a count of 2, devassign ends null,
                                    // and the device becomes a placeholder.
                                    if (count == 0)
                                    {
                                        PWDebug.ShowData(0, "First Device");
                                        devassign = new clsDeviceAssignment(os, 
                                                                           m_IdentList[0].SemanticIdList, 
                                                                           m_IdentList[0].CatalogMatchList);
                                    }
                                    else
                                    {
                                        if (count == 1)
                                        {
                                            PWDebug.ShowData(0, "More than on device");
                                        }
                                        devassign = null;
                                    }
                                    count++;
                                }
                            }

                            // The generic fallback applies only when there was no 100% match at
                            // all. It picks the Generic, BlockSpecificProfile or Profile candidate
                            // with the highest value, and on a tie the earlier candidate stays.
                            if (count == 0 && devassign == null && (m_UseGenericDTM == enumUseGenericDtm.ShowAndUse))
                            {
                                foreach (clsCatalogueMatch os in m_IdentList[0].FullList)
                                {
                                    if (os.SupportLevel == enumSupportLevel.Generic
                                        || os.SupportLevel == enumSupportLevel.BlockSpecificProfile
                                        || os.SupportLevel == enumSupportLevel.Profile)
                                    {
                                        if (devassign == null || os.MatchValue > devassign.CatalogueMatch.MatchValue)
                                        {
                                            devassign = new clsDeviceAssignment(  os,
                                                                                  m_IdentList[0].SemanticIdList,
                                                                                  m_IdentList[0].CatalogMatchList);
                                        }
                                    }
                                }
                            }

                            if (devassign != null)
                            {
                                if (m_DeviceList == null)
                                {
                                    m_DeviceList = new List<clsDeviceAssignment>();
                                }

                                m_DeviceList.Add(devassign);
                                identsuccess = true;
                                PWDebug.ShowData(0, "Add new device: " + devassign.CatalogueMatch.CatalogueNode.Name);
                            }
                        }

                        // When this action has already been disposed, the handler stops here: the
                        // queue entry stays and no further step starts.
                        if (!IsDisposed)
                        {
                            if (!identsuccess)
                            {
                                // The reason stays null after a successful identification that
                                // found no single match, so the issue then has no reason text.
                                // Cancel and error use the hardware-ident error text.
                                string reason = null;
                                // The placeholder is created one tree level below the scanned
                                // node; AddMatchIssue attaches the issue and adds the placeholder
                                // to the scan engine.
                                clsTopologyNode node = new clsTopologyNode(Addin,
                                                            m_Node.ScanEngine,
                                                            enumTopologyNodeType.ScanPlaceholder,
                                                            m_Node,
                                                            m_Node.TreeLevel + 1,
                                                            m_IdentList[0].SemanticIdList);

                                if (newstate != enumActionState.DONESUCCESS)
                                {
                                    reason = clsHelper.GetString(m_Addin, enumLanguageId.ScanHardwareIdentError);
                                    if (action.Exception != null)
                                    {
                                        node.AddErrorLogEntry(enumErrorLogClass.ScanError, action.Exception.Message);
                                    }
                                }
                                AddMatchIssue(node, reason, m_IdentList[0].FullList, m_IdentList[0].SemanticIdList);
                            }

                            // Removing the head, and turning an empty list into null, keeps the
                            // queue rule that StateMachine_HardwareIdent depends on.
                            m_IdentList.RemoveAt(0);
                            if (m_IdentList.Count == 0)
                            {
                                m_IdentList = null;
                            }

                            action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(ManufacturerIdent_StateChanged);
                            action.Dispose();

                            m_ManufacturerIdentAction = null;

                            // The step is still HardwareIdent, so this starts the next queued
                            // entry or moves on to AddDevices when the queue is null.
                            StateMachine();
                        }
                        break;
                }
                PWDebug.TraceOut();
            }
            catch (Exception e)
            {
                PWDebug.ShowException(e);
            }

        }

        protected void StateMachine_AddDevices()
        {
            //
            //nothing to add
            //go to the done state
            //
            if (m_DeviceList == null)
            {
                StateDone();
                SetState(enumActionState.DONESUCCESS);
            }
            else
            {
                m_AddDeviceListAction = new clsActionAddDeviceList(Addin, m_Node, m_DeviceList);
                m_AddDeviceListAction.StateChanged += new clsBaseAction.DelgateStateChangedEvent(AddDeviceList_StateChanged);
                // OnDeviceAdded reports each device the child handles, so nodes and issues appear
                // below the scanned node as the child goes along.
                m_AddDeviceListAction.OnDeviceAdded += new clsActionAddDeviceList.DelegateOnDeviceAdded(AddDeviceListAction_OnDeviceAdded);
                m_AddDeviceListAction.StartAction();
            }
        }

        /// <summary>
        /// A created project node becomes a topology node below m_Node that carries the reported
        /// issue. With no project node but an assignment, a placeholder gets a device-match issue
        /// with the add-device error text and the assignment's candidates. When both are null,
        /// nothing is added.
        /// </summary>
        private void AddDeviceListAction_OnDeviceAdded(object source, clsDeviceAssignment devassign, 
                                                      IQuaneVelProjectNode newnode,
                                                      clsIssueBase newissue)
        {
            // The null check covers events that arrive after Dispose has cleared m_Node.
            if (m_Node != null)
            {
                clsScanEngine engine = m_Node.ScanEngine;

                if (engine != null)
                {
                    if (newnode != null)
                    {
                        engine.AddNode(m_Node, new clsTopologyNode(m_Addin, engine, newnode, m_Node, m_Node.TreeLevel + 1, newissue));
                    }
                    else
                    {
                        if (devassign != null)
                        {
                            clsTopologyNode node = new clsTopologyNode(Addin,
                                                                        engine,
                                                                        enumTopologyNodeType.ScanPlaceholder,
                                                                        m_Node,
                                                                        m_Node.TreeLevel + 1,
                                                                        devassign.ScanSemanticIdList);

                            AddMatchIssue(node, clsHelper.GetString(m_Addin, enumLanguageId.ScanAddDeviceError), 
                                          devassign.CatalogueList, devassign.ScanSemanticIdList);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Success, cancel and error of the add-device child all end this action with DONESUCCESS;
        /// on cancel or error, the child's exception message is only logged on the node.
        /// </summary>
        private void AddDeviceList_StateChanged(object sender, enumActionState newstate)
        {
            clsActionAddDeviceList action = sender as clsActionAddDeviceList;

            if (!IsDisposed)
            {
                switch (newstate)
                {
                    case enumActionState.DONESUCCESS:
                        StateDone();

                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceList_StateChanged);
                        action.OnDeviceAdded -= new clsActionAddDeviceList.DelegateOnDeviceAdded(AddDeviceListAction_OnDeviceAdded);

                        action.Dispose();
                        m_AddDeviceListAction = null;

                        SetState(enumActionState.DONESUCCESS);
                        break;

                    case enumActionState.DONECANCEL:
                    case enumActionState.DONEERROR:
                        StateDone();

                        if (action.Exception != null)
                        {
                            m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, action.Exception.Message);
                        }

                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceList_StateChanged);
                        action.OnDeviceAdded -= new clsActionAddDeviceList.DelegateOnDeviceAdded(AddDeviceListAction_OnDeviceAdded);

                        action.Dispose();
                        m_AddDeviceListAction = null;

                        SetState(enumActionState.DONESUCCESS);
                        break;

                }
            }
            else
            {
                // After disposal the child is only detached from both events and released.
                action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceList_StateChanged);
                action.OnDeviceAdded -= new clsActionAddDeviceList.DelegateOnDeviceAdded(AddDeviceListAction_OnDeviceAdded);


                action.Dispose();
            }
        }

        /// <summary>
        /// The step always changes, even without subscribers. The text and progress are updated
        /// only when ScanProgress has subscribers. Every step except Done adds 15 to the progress,
        /// and Done sets it to 100.
        /// </summary>
        protected void SetScanState(enumScanState state)
        {
            m_State = state;

            if (ScanProgress != null)
            {
                switch (state)
                {
                    case enumScanState.Connect:
                        m_ProgressText = clsHelper.GetString(m_Addin, enumLanguageId.ScanConnect);
                        m_Progress += 15;
                        break;
                    case enumScanState.Scan:
                        m_ProgressText = clsHelper.GetString(m_Addin, enumLanguageId.ScanScan);
                        m_Progress += 15;
                        break;
                    case enumScanState.HardwareIdent:
                        m_ProgressText = clsHelper.GetString(m_Addin, enumLanguageId.ScanHardwareIdent);
                        m_Progress += 15;
                        break;
                    case enumScanState.AddDevices:
                        m_ProgressText = clsHelper.GetString(m_Addin, enumLanguageId.ScanAddDevices);
                        m_Progress += 15;
                        break;
                    case enumScanState.Done:
                        m_ProgressText = clsHelper.GetString(m_Addin, enumLanguageId.ScanDone);
                        m_Progress = 100;
                        break;
                }
                ScanProgress(this, m_Node, m_Progress, m_ProgressText);
            }
        }

        /// <summary>
        /// Adds 10 for a finished step and repeats the current step text.
        /// </summary>
        protected void StateDone()
        {
            if (ScanProgress != null)
            {
                m_Progress += 10;
                ScanProgress(this, m_Node, m_Progress, m_ProgressText);
            }
        }

        protected void SkipState()
        {
            if (ScanProgress != null)
            {
                m_Progress += CSCANINCR;
                ScanProgress(this, m_Node, m_Progress, m_ProgressText);
            }
        }

        /// <summary>
        /// For each entry in m_ScanList, this builds the candidate list from the catalogue and
        /// decides on one of four outcomes. A single 100% match, a stored base assignment, or a
        /// generic fallback goes to m_DeviceList. Candidates that need hardware identification go
        /// to m_IdentList. Otherwise the entry becomes a placeholder node with a match issue.
        /// </summary>
        protected void InterpretScanIdentification()
        {
            clsTopologyNode node = m_Node;

            if (node != null)
            {
                List<clsDeviceAssignment> baseassignments = null;
                IAddinTopologyExtension topext = m_Addin as IAddinTopologyExtension;

                //
                // if the DeviceAssignmentList is not empty, apply to the list
                // 
                if (topext != null && topext.DeviceAssignmentList != null)
                {
                    // Base assignments are device-to-catalogue choices kept by the topology
                    // extension; a matching one takes precedence over what the catalogue search
                    // finds.
                    baseassignments = topext.DeviceAssignmentList.List;
                }

                //
                // loop through all found devices
                // scanlist is the list of all nodes given by the scan
                //
                foreach (clsSemanticIdList idlist in m_ScanList)
                {
                    clsTopologyNode placeholdernode = null;
                    List<clsCatalogueMatch> cataloguelist = null;
                    List<clsCatalogueMatch> hwidents = null;
                    bool add = false;

                    //======================================================================================
                    // initial step
                    // search in the device catalogue for the semantic ids supplied by the scan.  
                    //======================================================================================
                    clsDeviceAssignment devassign = null;
                    List<clsCatalogueMatch> fulllist = null;

                    // hwidents will receive the list of hw matched devices
                    hwidents = new List<clsCatalogueMatch>();

                    // catalogue list will receive the list of all devices meeting the device type
                    if (cataloguelist == null)
                    {
                        // cataloguelist is declared inside the loop and is always null here, so
                        // SearchCatalogueEntries queries the whole catalogue again for every
                        // scanned entry.
                        cataloguelist = SearchCatalogueEntries();
                    }
                    
                    // count the 100% matches
                    int addcount = 0;

                    //
                    // build a full list of device entries found by 
                    // comparing the DeviceType of the semantic ids with the 
                    // supported device type of the device catalogue
                    // 
                    fulllist = new List<clsCatalogueMatch>();
                    // A catalogue candidate is kept only when one of its required protocol ids
                    // equals a protocol id reported for this scanned entry.
                    foreach (clsCatalogueMatch catmatch in cataloguelist)
                    {
                        add = false;
                        foreach (QuaneVelProtocol idprot in catmatch.CatalogueNode.RequiredProtocols)
                        {
                            foreach (QuaneVelProtocol scanprot in idlist.ProtocolList)
                            {
                                if (idprot.Id == scanprot.Id)
                                {
                                    add = true;
                                    break;
                                }
                            }
                            if (add)
                            {
                                break;
                            }
                        }

                        //
                        // if the device has no corresponding protocol skip this device catalogue entry
                        //
                        if (!add)
                        {
                            continue;
                        }

                        // copy the catalog matched devices and calculate
                        // a new match value based upon the 
                        // scanned semantic identifiers
                        clsCatalogueMatch newitem = new clsCatalogueMatch(catmatch);
                        newitem.CalculateMatchValue(idlist);
                        
                        //============================================================================
                        // determine the support level of this device, if the support level is
                        //  "generic", propose this device
                        // m_UseGenericDTM may be set to ignore, show or use.  
                        //============================================================================
                        if (m_UseGenericDTM != enumUseGenericDtm.DoNotShow)
                        {
                            add = true;
                        }
                        else
                        {
                            //===============================================================
                            //now choose between specific or ident depending on the level
                            //============================================================
                            add = ((newitem.SupportLevel == enumSupportLevel.Ident) || 
                                    (newitem.SupportLevel == enumSupportLevel.Specific));
                        }

                        //=========================================
                        // the selection just depends on the match value --
                        // this is the device assignment phase
                        // take the device with the heighest match value
                        // do the final selection
                        //=========================================
                        if (add)
                        {
                            // SearchCatalogueEntries can return several entries for one catalogue
                            // node, one per identification block or protocol, so only the
                            // best-matching entry per catalogue node is kept. An equal value keeps
                            // the one already in the list.
                            foreach (clsCatalogueMatch oscat in fulllist)
                            {
                                if (oscat.CatalogueNode == newitem.CatalogueNode)
                                {
                                    // skip the known catalog if the previous nodes match value
                                    // is heigher than the new item
                                    if (oscat.MatchValue >= newitem.MatchValue)
                                    {
                                        add = false;
                                        break;
                                    }
                                    // if it is not higher, remove and replace with 
                                    // new item.
                                    fulllist.Remove(oscat);
                                    // When a counted 100% entry is replaced, the counter is
                                    // reduced here because the re-add below counts it again.
                                    if ((oscat.MatchValue >= 100) && (m_Add100PercentMatch))
                                    {
                                        // Example: a catalogue node first matched at 100 counts 1.
                                        // If a later entry for the same node also reaches 100 it
                                        // is skipped as equal, so the count is not changed. If the
                                        // first was at 90 and the later at 100, nothing was
                                        // counted, the old entry is replaced, and the re-add
                                        // counts 1.
                                        addcount--;
                                    }

                                    break;
                                }
                            }
                        }

                        //==============================================================================
                        // add the matching device catalogue entry to a new list
                        //==============================================================================
                        if (add)
                        {
                            // add new replaced item of if item is unique
                            fulllist.Add(newitem);
                            //=================================================================================
                            // check if the catalogue entry needs a hardware identification because 
                            // no appropriate semantic ids block were found in the device catalogue
                            //=================================================================================
                            if ((newitem.MatchValue >= 100) && 
                                (newitem.SupportLevel == enumSupportLevel.Ident) && 
                                m_DoHardwareIdent)
                            {
                                hwidents.Add(newitem);
                            }

                            //============================================================================
                            // if a 100% match was found - set the node to the devicelist for placement
                            // in the project tree
                            //============================================================================
                            if ((newitem.MatchValue >= 100) && m_Add100PercentMatch)
                            {
                                // The first 100% candidate is assigned. Any further one clears the
                                // assignment, because the choice is then ambiguous, and counting
                                // continues.
                                if (addcount == 0)
                                {
                                    devassign = new clsDeviceAssignment(newitem,
                                                                       idlist,
                                                                       fulllist);
                                }
                                // if have more than one, we cannot decide
                                else
                                {
                                    devassign = null;
                                }
                                addcount++;
                            }
                        }
                    }

                    // ==========================================================
                    // check if the current assign is in the base assign list
                    // if the node IS in the base assignment list, we use that 
                    // assignment in favor over the selected devices
                    // ==========================================================
                    if (baseassignments != null)
                    {
                        // The first base assignment that describes the same device and has a
                        // catalogue node replaces any choice made above, even a 100% match or a
                        // pending identification.
                        foreach (clsDeviceAssignment ass in baseassignments)
                        {
                            if (ass.ScanSemanticIdList.IsEqualDevice(idlist, true) && ass.CatalogueMatch.CatalogueNode != null)
                            {
                                devassign = new clsDeviceAssignment(ass.CatalogueMatch,
                                                                   idlist,
                                                                   fulllist);
                                break;
                            }
                        }
                    }

                    //=========================================================
                    // if no ideal candidate  was found (e.g. 100% match),
                    //=========================================================
                    if (devassign == null)
                    {
                        //=======================================================================================
                        // if hardware ident items were found, resolve them  first
                        //=======================================================================================
                        if (hwidents.Count > 0)
                        {
                            // Identification is queued only when there is no assignment. hwidents
                            // being non-empty means a protocol matched above, so element 0 of the
                            // entry's protocol list exists.
                            if (m_IdentList == null)
                            {
                                m_IdentList = new List<clsHardwareIdentNode>();
                            }

                            m_IdentList.Add(new clsHardwareIdentNode(node,
                                                                     fulllist,
                                                                     hwidents,
                                                                     idlist,
                                                                     idlist.ProtocolList[0].Id));
                        }
                        else
                        {
                            // Use generic classes is wished, but no Identification type was found 
                            // try a generic class

                            if ((addcount == 0) && 
                                (m_Add100PercentMatch) && 
                                (m_UseGenericDTM == enumUseGenericDtm.ShowAndUse))
                            {
                                foreach (clsCatalogueMatch catmatch in fulllist)
                                {
                                    if (catmatch.SupportLevel == enumSupportLevel.Generic
                                        || catmatch.SupportLevel == enumSupportLevel.BlockSpecificProfile
                                        || catmatch.SupportLevel == enumSupportLevel.Profile)
                                    {
                                        if ((devassign == null) || 
                                            (catmatch.MatchValue > devassign.CatalogueMatch.MatchValue))
                                        {
                                            devassign = new clsDeviceAssignment(catmatch,
                                                                               idlist,
                                                                               fulllist);
                                        }
                                    }
                                }
                            }
                            if (devassign == null)
                            {
                                // no device found at all
                                placeholdernode = new clsTopologyNode(Addin,
                                                            node.ScanEngine,
                                                            enumTopologyNodeType.ScanPlaceholder,
                                                            node,
                                                            node.TreeLevel + 1,
                                                            idlist);

                                // An empty reason marks a device that has no match, as opposed to
                                // identification or add-device failures.
                                AddMatchIssue(placeholdernode, "", fulllist, idlist);
                            }
                        }
                    }

                    //===========================================
                    // set the 100% matched item to the node list
                    //===========================================
                    if (devassign != null)
                    {
                        // The list is created on first use, so it stays null when nothing was
                        // assigned; StateMachine_AddDevices uses that to finish at once.
                        if (m_DeviceList == null)
                        {
                            m_DeviceList = new List<clsDeviceAssignment>();
                        }

                        m_DeviceList.Add(devassign);
                    }
                }
            }
        }

        /// <summary>
        /// Instance shortcut that passes the system object stored by the constructor to the static
        /// lookup.
        /// </summary>
        protected string GetFDT12XslTransformationFile(string protid)
        {
            return GetFDT12XslTransformationFile(protid, m_QuaneVel);
        }

        protected string GetFDT121XslTransformationFile(string protid)
        {
            return GetFDT121XslTransformationFile(protid, m_QuaneVel);
        }

        /// <summary>
        /// Folds a child action's percentage into this action's total as a tenth of it, without
        /// storing it. Example: m_Progress 40 and child progress 55 report 45 by integer division.
        /// Child progress 250 is clamped to 100 and reports 50. The source and node arguments are
        /// not used; m_Node is reported.
        /// </summary>
        protected void OnScanProgress(object source, clsTopologyNode node, int progress, string msg)
        {
            if (ScanProgress != null)
            {
                if (progress > 100)
                {
                    progress = 100;
                }
                ScanProgress(this, m_Node, m_Progress + progress / 10, m_ProgressText);
            }
        }

        /// <summary>
        /// Returns a new list in which each entry has passed through clsCatalogueMatch's copy
        /// constructor, the same copy InterpretScanIdentification makes before calculating match
        /// values.
        /// </summary>
        protected List<clsCatalogueMatch> CloneCatalogueEntries(List<clsCatalogueMatch> list)
        {
            List<clsCatalogueMatch> newlist = new List<clsCatalogueMatch>();

            foreach (clsCatalogueMatch osentry in list)
            {
                newlist.Add(new clsCatalogueMatch(osentry));
            }


            return newlist;
        }

        /// <summary>
        /// Wraps a node in a device-match issue that lists the candidate devices, then adds the
        /// issue's node under m_Node in the scan engine. It does nothing after Dispose has cleared
        /// m_Node.
        /// </summary>
        protected void AddMatchIssue(clsTopologyNode node, string issuereason, List<clsCatalogueMatch> fulllist, clsSemanticIdList idlist)
        {
            clsTopologyNode pnode = m_Node;

            if (pnode != null)
            {
                clsIssueDeviceMatch issue = new clsIssueDeviceMatch(node, issuereason);
                bool add = false;
                List<clsCatalogueMatch> newlist = new List<clsCatalogueMatch>();

                foreach (clsCatalogueMatch match in fulllist)
                {
                    if (m_ShowAllDevices)
                    {
                        add = true;
                    }
                    else
                    {
                        // Without m_ShowAllDevices, only candidates with a positive match value
                        // are listed. Example: values 100, 0 and 40 list the 100 and 40 entries.
                        add = (match.MatchValue > 0);
                    }

                    if (add)
                    {
                        newlist.Add(match);
                    }
                }

                // The issue is tied to the first protocol reported for the scanned device.
                issue.SetDeviceInfo(idlist.ProtocolList[0], 
                                    newlist,
                                    idlist);
                issue.Node.AddIssue(issue);

                m_Node.ScanEngine.AddNode(m_Node, issue.Node);
            }
        }

        /// <summary>
        /// Builds a clsCatalogueMatch for each identification block of each visible catalogue node
        /// whose required protocol ids match a protocol in m_ProtocolCol. A node supporting two of
        /// those protocols is queried once per protocol and can add entries for each. Errors are
        /// written to m_Node's error log and the search goes on.
        /// </summary>
        protected List<clsCatalogueMatch> SearchCatalogueEntries()
        {
            List<clsCatalogueMatch> matchlist = null;
            ReadOnlyCollection<IQuaneVelCatalogueNode> cataloguelist = Addin.GetDeviceCatalogueCollection();
            IQuaneVelCatalogueNode catnode = null;
            IQuaneVelCatalogueNodeInfo catinfonode = null;
            bool ok = false;

            matchlist = new List<clsCatalogueMatch>();
            for (int i = 0; i < cataloguelist.Count; i++)
            {
                string idcapa = null;
                ReadOnlyCollection<DeviceIdentInfo> devidinfo = null;

                catnode = cataloguelist[i];
                // Hidden catalogue nodes are never candidates.
                if (!catnode.Visible)
                {
                    continue;
                }

                ok = false;
                for (int j = 0; j < catnode.RequiredProtocols.Count; j++)
                {
                    for (int k = 0; k < m_ProtocolCol.Count; k++)
                    {
                        //
                        // check if the device supports the same DeviceCommunicationProtocol as
                        // specified in the DDC-File
                        //
                        if (catnode.RequiredProtocols[j].Id == m_ProtocolCol[k].Id)
                        {
                            string infoexception = "";

                            ok = true;
                            catinfonode = catnode as IQuaneVelCatalogueNodeInfo;
                            // Catalogue nodes that do not implement IQuaneVelCatalogueNodeInfo add
                            // no entries.
                            if (catinfonode != null)
                            {
                                object idobj = null;
                                string cbid = clsGuid.GetGuid();
                                // End is called directly after Begin, so each query is finished
                                // before the next one starts.
                                IAsyncResult ari = catinfonode.BeginGetIdentificationInformation(cbid, m_ProtocolCol[k].Id,
                                                                                                 null, null);

                                if (ari != null)
                                {
                                    try
                                    {
                                        idobj = catinfonode.EndGetIdentificationInformation(ari);
                                    }
                                    catch (Exception e)
                                    {
                                        // An exception from the query leaves idobj null, so this
                                        // catalogue node adds nothing for this protocol.
                                        PWDebug.ShowData(1, "GetIdentificationInformation Exception: " + e.Message);
                                    }
                                }
                                //
                                // check if the identification information is a string (FDT1.2.1)
                                // or is an object of type DeviceIdentInfoCollection (FDT1.2)
                                //
                                if (idobj != null)
                                {
                                    // A string result is FDT 1.2.1 XML when it is non-empty and is
                                    // transformed with that protocol's FDT 1.2.1 stylesheet; a
                                    // collection result is used as it is.
                                    if (idobj is String)
                                    {
                                        //
                                        // Transform the FDT1.2.1 DeviceInformation to FDT1.2 DeviceInformation
                                        //
                                        idcapa = idobj as String;

                                        if (idcapa != "")
                                        {
                                            string xslfile = GetFDT121XslTransformationFile(m_ProtocolCol[k].Id);
                                            if (xslfile != "")
                                            {

                                                idcapa = TransformXml(xslfile, idcapa,
                                                                      ref infoexception);
                                            }
                                            else
                                            {
                                                // When no stylesheet exists, idcapa keeps the
                                                // returned text and the message is kept in
                                                // infoexception.
                                                infoexception = "FDT 1.2.1 DeviceInformation Transformation not found for protocol: " + m_ProtocolCol[k].Id + ".";
                                            }
                                        }
                                        else
                                        {

                                            // An empty string gives no identification text, so a
                                            // minimal FDT 1.2 DtmInfo document is built from the
                                            // catalogue node's DeviceTypeId and passed through the
                                            // FDT 1.2 stylesheet. Without that stylesheet, idcapa
                                            // stays empty, and the node adds nothing and logs
                                            // nothing.
                                            string xslfile = GetFDT12XslTransformationFile(m_ProtocolCol[k].Id);
                                            if (xslfile != "")
                                            {
                                                // DeviceTypeId is inserted into the DtmDeviceTypes
                                                // element as raw markup without escaping, so it has
                                                // to be a well-formed XML fragment.
                                                idcapa = "<?xml version=\"1.0\" encoding=\"ISO-8859-1\"?>\n" +
                                                         "<FDT xmlns=\"x-schema:DTMInformationSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" xmlns:fdtappid=\"x-schema:FDTApplicationIdSchema.xml\">\n" +
                                                         "<DtmInfo>\n<FDTVersion major=\"1\" minor=\"2\"/>\n" +
                                                         "<fdt:VersionInformation name=\"\" vendor=\"\" version=\"\" date=\"\" descriptor=\"\"/>\n" +
                                                         "<DtmDeviceTypes>\n" + catnode.DeviceTypeId + "</DtmDeviceTypes>\n</DtmInfo>\n</FDT>\n";

                                                idcapa = TransformXml(xslfile, idcapa, ref infoexception);
                                            }
                                        }

                                    }
                                    else if (idobj is ReadOnlyCollection<DeviceIdentInfo>)
                                    {
                                        devidinfo = idobj as ReadOnlyCollection<DeviceIdentInfo>;
                                        // An empty collection is treated like a missing result and
                                        // is reported through infoexception in the last branch
                                        // below.
                                        if (devidinfo != null && devidinfo.Count == 0)
                                        {
                                            devidinfo = null;
                                            infoexception = "Empty device info";
                                        }
                                    }

                                    clsCatalogueMatch item = null;
                                    if (devidinfo != null)
                                    {
                                        for (int l = 0; l < devidinfo.Count; l++)
                                        {
                                            item = null;
                                            try
                                            {
                                                // A failing constructor loses only this
                                                // identification block; the error is logged with the
                                                // catalogue node's name and the loop goes on.
                                                item = new clsCatalogueMatch(catnode, m_ProtocolCol[k], null, devidinfo[l]);
                                            }
                                            catch (Exception e)
                                            {
                                                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, 
                                                            clsHelper.GetString(m_Addin, enumLanguageId.ScanDeviceTransformationError) +  ": " 
                                                            + catnode.Name + " (" + e.Message + ")");
                                            }

                                            if (item != null)
                                            {
                                                matchlist.Add(item);
                                            }
                                        }
                                    }
                                    else if (!string.IsNullOrEmpty(idcapa))
                                    {
                                        XmlElement model = null;

                                       
                                        clsXml xml = new clsXml();
                                        //
                                        // Parse the DeviceInformation FDT1.2.1 using the according schema
                                        //
                                        xml = new clsXml("DevId", "x-schema:DTMDeviceTypeIdentSchema.xml");
                                        xml.XmlStream = idcapa;

                                        //
                                        // start at the DeviceIdentifications node
                                        //
                                        model = xml.GetFirstElement("DevId:FDT/DevId:DeviceIdentifications/DevId:DeviceIdentification", null);
                                        while (model != null)
                                        {
                                            clsCatalogueMatch newitem = null;

                                            

                                            try
                                            {
                                                newitem = new clsCatalogueMatch(catnode, m_ProtocolCol[k], model, null);
                                            }
                                            catch (Exception e)
                                            {
                                                m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError,  
                                                            clsHelper.GetString(m_Addin, enumLanguageId.ScanDeviceTransformationError) +  ": " 
                                                            + catnode.Name + " (" + e.Message + ")");
                                            }
                                            if (newitem != null)
                                            {
                                                matchlist.Add(newitem);
                                            }

                                            model = xml.GetNextElement(model);
                                        }
                                    }
                                    else if (infoexception != "")
                                    {
                                        m_Node.AddErrorLogEntry(enumErrorLogClass.ScanError, 
                                            clsHelper.GetString(m_Addin, enumLanguageId.ScanDeviceTransformationError) +  ": " 
                                            + catnode.Name + " (" + infoexception + ")");
                                    }
                                }
                            }
                            else
                            {
                                idcapa = "";
                            }
                        }
                    }
                }
            }

            // The list is never null, but it can be empty when no catalogue node matches or none
            // returns identification data.
            return matchlist;
        }

    }
}
