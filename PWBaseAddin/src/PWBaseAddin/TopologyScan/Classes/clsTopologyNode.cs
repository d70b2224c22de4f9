/*
 * Represents one row of a topology scan tree kept by a scan engine. A row is a host PC, a project
 * device, gateway or channel backed by a project node, or a placeholder for a device found by
 * scanning. The constructors store the engine, the parent and the tree level, and
 * SetProjectNodeInfo derives type, address, tag, name and icon from the project node. StartScan
 * asks the project node asynchronously for an object pointer, and the callback picks a scan action
 * from the pointer's interfaces. When that action ends, the node becomes Issue or Scanned and
 * raises OnScanFinished. Context-menu handlers start actions whose StateChanged handlers
 * unsubscribe and dispose them when they finish.
 */
using Fdt.Dtm;
using Jigfdt.Fdt100;

using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan.Classes.Actions;
using PWBaseAddin.TopologyScan.Classes.Issues;
using PWBaseAddin.TopologyScan.Interfaces;

using PWID.Classes;
using PWID.EventArgs;
using PWID.Interfaces;

using PWUtil5;

using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Windows.Forms;

namespace PWBaseAddin.TopologyScan.Classes
{
	/// ------------------------------------------------------------------------
	public class clsTopologyNode : clsPWBaseClass
	{
		#region constructors ...................................................
		/// <summary>
		/// Shared setup for every public constructor. It stores the addin, engine, parent and tree
		/// level. The master configuration is copied only when the addin implements
		/// IAddinTopologyExtension; otherwise the field keeps its enum default.
		/// </summary>
		private clsTopologyNode (
			clsPWBaseAddin addin,
			clsScanEngine scanengine,
			clsTopologyNode parent,
			int treelevel)
		{
			IAddinTopologyExtension addinExt = addin as IAddinTopologyExtension;

			PWDebug.AddDescriptorType (GetType ());

            m_Addin = addin;

			m_ScanEngine = scanengine;

			m_Parent = parent;
			m_TreeLevel = treelevel;

			if (addinExt != null)
				m_MasterConfiguration = addinExt.MasterConfiguration;
		}
		/// <summary>
		/// Creates a node of an explicit type. Only ScanPlaceholder gets extra data: the address
		/// comes from an IdAddress entry when the list has one, and both name and tag take the
		/// localized unknown-device text. Other types keep empty strings until something else fills
		/// them.
		/// </summary>
		public clsTopologyNode (
			clsPWBaseAddin addin,
			clsScanEngine scanengine,
			enumTopologyNodeType nodetype,
			clsTopologyNode parent,
			int treelevel,
			clsSemanticIdList idlist) : this (addin, scanengine, parent, treelevel)
		{
			m_NodeType = nodetype;

			if (m_NodeType == enumTopologyNodeType.ScanPlaceholder)
			{
				if (idlist != null)
				{
					clsSemanticId semanticid = idlist.GetItem (enumSemanticId.IdAddress);

					if (semanticid != null)
						m_DeviceAddress = semanticid.Value;
				}

				m_DeviceName = clsHelper.GetString (addin, enumLanguageId.UnkownDevice);
				m_DeviceTag = m_DeviceName;
			}
		}
		/// <summary>
		/// The unknown-device name set first survives only when node is null. For a non-null node,
		/// SetProjectNodeInfo overwrites it with node.DeviceName. Passing false for addchannelflag
		/// means child rows are never created from here.
		/// </summary>
		public clsTopologyNode (
			clsPWBaseAddin addin,
			clsScanEngine scanengine,
			IQuaneVelProjectNode node,
			clsTopologyNode parent,
			int treelevel) : this (addin, scanengine, parent, treelevel)
		{
			m_DeviceName = clsHelper.GetString (addin, enumLanguageId.UnkownDevice);

			SetProjectNodeInfo (node, false);
		}
		/// <summary>
		/// Same as the project-node constructor, but with an initial issue. AddIssue also switches
		/// the scan state to Issue.
		/// </summary>
		public clsTopologyNode (
			clsPWBaseAddin addin,
			clsScanEngine scanengine,
			IQuaneVelProjectNode node,
			clsTopologyNode parent,
			int treelevel,
			clsIssueBase issue) : this (addin, scanengine, parent, treelevel)
		{
			m_DeviceName = clsHelper.GetString (addin, enumLanguageId.UnkownDevice);

			SetProjectNodeInfo (node, false);

			if (issue != null)
				AddIssue (issue);
		}

		/// ---------------------------------------------------------------------
		protected override bool Dispose (bool disposing)
		{
			if (disposing)
			{
				if (m_ScanAction != null)
                    m_ScanAction.Dispose ();

                if (m_ProjectNode != null && m_ProjectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
                {
                    // Removing works with a new delegate instance because delegates compare equal
                    // by target and method.
                    m_ProjectNode.AddressEvent -= new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_AddressEvent);
                    m_ProjectNode.TagnameEvent -= new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_TagnameEvent);
                }

				m_IssueList.Clear ();
				m_MsgBoxList.Clear ();
			}

			m_ProjectNode = null;

			m_Parent = null;

			m_DeviceIcon = null;
            m_Addin = null;
			m_ScanEngine = null;
			m_ScanAction = null;

			m_ErrorLogList = null;

			return base.Dispose (disposing);
		}

		#endregion
		#region events and delegates

		/// <summary>
		/// Raised on every SetScanState call, even when the state stays the same, and from
		/// TriggerScanActive while a scan runs.
		/// </summary>
		public event DelegateOnTopologyNodePropertyChange OnScanState;
		public event DelegateOnTopologyNodePropertyChange OnDeviceAddressChange;
		public event DelegateOnTopologyNodePropertyChange OnDeviceTagChange;


		/// <summary>
		/// Raised after a scan action reaches a done state, or at once when a scan cannot start
		/// because no suitable object pointer is obtained.
		/// </summary>
		public event DelegateOnScanFinished OnScanFinished;

		/// <summary>
		/// Forwards the scan action's progress with this node as the sender.
		/// </summary>
		public event DelegateScanProgress ScanProgress;

		#endregion events and delegates
		#region properties .....................................................
		/// ---------------------------------------------------------------------
        public clsPWBaseAddin Addin
        {
            get { return m_Addin; }
        }

		/// ---------------------------------------------------------------------
		public bool InitialConnected
		{ get { return m_InitialConnected; } }

		/// ---------------------------------------------------------------------
		public enumTopologyNodeType NodeType
		{ get { return m_NodeType; } }

		/// ---------------------------------------------------------------------
		public IQuaneVelProjectNode ProjectNode
		{ get { return m_ProjectNode; } }

		/// ---------------------------------------------------------------------
		public clsTopologyNode Parent
		{ get { return m_Parent; } }

		/// ---------------------------------------------------------------------
		public int TreeLevel
		{ get { return m_TreeLevel; } }

		/// ---------------------------------------------------------------------
		public string DeviceTag
		{
            get { return m_DeviceTag; }

            // Raises OnDeviceTagChange on every assignment, including an unchanged value. The
            // project node's TagnameEvent also comes through here.
            set
            {
                m_DeviceTag = value;

                if (OnDeviceTagChange != null)
                    OnDeviceTagChange (this);
            }
		}

        /// ---------------------------------------------------------------------
        public string DeviceName
        {
            get
            {
                return m_DeviceName;
            }
        }
        
        /// ---------------------------------------------------------------------
        public string Tag
        {
            // Returns the IdDeviceTag value of the first clsIssueDeviceMatch issue only. Later
            // device-match issues are never inspected. The result is "" when there is no such
            // issue or the issue has no tag entry.
            get
            {
                string ret = "";

                lock (m_IssueList)
                {
                    foreach (clsIssueBase issue in m_IssueList)
                    {
                        clsIssueDeviceMatch issueDeviceMatch = issue as clsIssueDeviceMatch;

                        if (issueDeviceMatch != null)
                        {
                            foreach (clsSemanticId semanticid in issueDeviceMatch.SemanticIdList .List)
                            {
                                if (semanticid .SemanticId == enumSemanticId.IdDeviceTag)
                                {
                                    ret = semanticid .Value;
                                    break;
                                }
                            }
                            // Stops after the first device-match issue even if it carried no tag.
                            break;
                        }
                    }
                }

                return ret;
            }
        }
        
        /// ---------------------------------------------------------------------
        public string ExtendedDeviceName
        {
            // Returns the plain device name unless it equals the localized unknown-device text. In
            // that case it builds a label from the first device-match issue. For example, type
            // "X", manufacturer "M", no serial and tag "T" give "X/M Tag: T". With no type, the
            // label starts from the unknown-device text.
            get
            {
                string ret = m_DeviceName;

                if (ret == clsHelper.GetString (m_Addin, enumLanguageId.UnkownDevice))
                {
                    lock (m_IssueList)
                    {
                        foreach (clsIssueBase issue in m_IssueList)
                        {
                            clsIssueDeviceMatch issueDeviceMatch = issue as clsIssueDeviceMatch;

                            if (issueDeviceMatch != null)
                            {
                                string txtType = "";
                                string txtManu = "";
                                string txtSerN = "";
                                string txtTag = "";

                                foreach (clsSemanticId semanticid in issueDeviceMatch.SemanticIdList .List)
                                {
                                    if (semanticid .SemanticId == enumSemanticId.IdDeviceTag)
                                    {
                                        txtTag = semanticid .Value;
                                        // A tag entry is taken by enum value and skips the name
                                        // switch below. The other three fields are matched by
                                        // their SemanticName strings.
                                        continue;
                                    }

                                    switch (semanticid .SemanticName)
                                    {
                                        case "IdManufacturer":
                                            txtManu = semanticid .Value;
                                            break;
                                        case "IdTypeID":
                                            txtType = semanticid .Value;
                                            break;
                                        case "IdSerialNumber":
                                            txtSerN = semanticid .Value;
                                            break;
                                    }
                                }

                                if (txtType != "")
                                    ret = txtType;

                                if (txtManu != "")
                                    ret = ret + "/" + txtManu;

                                if (txtSerN != "")
                                    ret = ret + " Seral-Num: " + txtSerN;

                                if (txtTag != "")
					                ret = ret + " Tag: " + txtTag;

							    break;
                            }
                        }
                    }
                }

                return ret;
            }
        }
        
		/// ---------------------------------------------------------------------
		public string DeviceAddress
		{
            get { return m_DeviceAddress; }

            // Raises OnDeviceAddressChange on every assignment. The project node's AddressEvent
            // also comes through here.
            set
            {
                m_DeviceAddress = value;

                if (OnDeviceAddressChange != null)
                    OnDeviceAddressChange (this);
            }
		}

		/// ---------------------------------------------------------------------
		public Icon DeviceIcon
		{ get { return m_DeviceIcon; } }

		/// ---------------------------------------------------------------------
		public enumTopologyNodeScanState ScanState
		{ get { return m_ScanState; } }

		/// ---------------------------------------------------------------------
		public string SystemTag
		{ get { return m_SystemTag; } }

		/// ---------------------------------------------------------------------
		public ReadOnlyCollection <clsIssueBase> IssueList
		{ get { lock (m_IssueList) return m_IssueList.AsReadOnly (); } }

		/// ---------------------------------------------------------------------
		public List <clsErrorLogEntry> ErrorLogList
		{ get { return m_ErrorLogList; } }

		/// ---------------------------------------------------------------------
		public clsScanEngine ScanEngine
		{ get { return m_ScanEngine; } }

		/// ---------------------------------------------------------------------
		public enumMasterConfiguration MasterConfiguration
		{
            get { return m_MasterConfiguration; }

            set { m_MasterConfiguration = value; }
		}

		#endregion properties
		#region methods ........................................................
		/// ---------------------------------------------------------------------
		public void AddErrorLogEntry (enumErrorLogClass errorlogclass, string text)
		{
			PWDebug.ShowData (1, "Topology Scan: " + errorlogclass.ToString () + " <" + text + ">");

			m_ErrorLogList.Add (new clsErrorLogEntry (errorlogclass, text));

			// When the first entry arrives on a node that is already Scanned, SetScanState finds
			// no change. Its only effect then is to raise OnScanState again, so listeners see the
			// new log.
			if (m_ErrorLogList.Count == 1 && m_ScanState == enumTopologyNodeScanState.Scanned)
				SetScanState (m_ScanState);
		}

		/// ---------------------------------------------------------------------
		public void AddIssue (clsIssueBase issue)
		{
			lock (m_IssueList)
			{
				m_IssueList.Add (issue);

				if (m_ScanState != enumTopologyNodeScanState.Issue)
					SetScanState (enumTopologyNodeScanState.Issue);
			}
		}

		/// ---------------------------------------------------------------------
		public void AddMessage (clsMsgBoxData msg)
		{
			lock (m_MsgBoxList)
			{
				clsMsgBoxData ret = GetMessage (msg);

				if (ret != null)
					ret.MessageReturn = msg.MessageReturn;
				else
					m_MsgBoxList.Add (msg);
			}
		}

		/// ---------------------------------------------------------------------
		public clsMsgBoxData GetMessage (clsMsgBoxData msgdata)
		{
			clsMsgBoxData ret = null;

			lock (m_MsgBoxList)
			{
				foreach (clsMsgBoxData data in m_MsgBoxList)
				{
					if (data.Compare (msgdata))
					{
						ret = data;
						break;
					}
				}
			}

			return ret;
		}

		/// ---------------------------------------------------------------------
		public void RemoveIssue (clsIssueBase issue)
		{
			lock (m_IssueList)
			{
				if (m_IssueList .Contains (issue))
				{
					m_IssueList.Remove (issue);

					// The last removal resets an Issue or Changed node to NotScanned. That also
					// renews the error log and notifies the engine. Any other state, such as
					// Scanned, is kept.
					if (m_IssueList.Count == 0)
					{
						if (    m_ScanState == enumTopologyNodeScanState.Issue
							 || m_ScanState == enumTopologyNodeScanState.Changed)
						{
							SetScanState (enumTopologyNodeScanState.NotScanned);
						}
					}
				}
			}
		}

		/// ---------------------------------------------------------------------
		public void SetNewDevice (IQuaneVelCatalogueNode catnod, clsSemanticIdList idlist)
		{
			clsActionAddDeviceWithParameter action;

			lock (m_IssueList)
			{
				m_IssueListSave = new List<clsIssueBase> (m_IssueList);
				m_IssueList.Clear ();
			}

			m_ErrorLogList = new List<clsErrorLogEntry> ();

			action = new clsActionAddDeviceWithParameter (m_Addin, this, m_Parent.ProjectNode, catnod, idlist, false);

			action.StateChanged += new clsBaseAction.DelgateStateChangedEvent (
												AddDeviceWithParameter_StateChanged_SetNewDevice);

			// Stays set until AddDeviceWithParameter_StateChanged_SetNewDevice handles a done
			// state, or until the start below fails.
			m_ScanEngine.BlockUpdateOnAddNode = true;

			if (!action.StartAction ())
			{
				m_ScanEngine.BlockUpdateOnAddNode = false;

				lock (m_IssueList)
				{
					// Saved issues are restored only when nothing new was added meanwhile, and the
					// engine then gets StartIssue(null).
					if (m_IssueList.Count == 0 && m_IssueListSave != null)
					{
						m_IssueList.AddRange (m_IssueListSave);
						m_ScanEngine.StartIssue (null);
					}

					m_IssueListSave = null;
				}
			}
		}

		/// ---------------------------------------------------------------------
		public void SetProjectNodeInfo (
			PWID.Interfaces.IQuaneVelProjectNode node,
			bool addchannelflag)
		{
            if (m_ProjectNode != null && m_ProjectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
            {
                m_ProjectNode.AddressEvent -= new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_AddressEvent);
                m_ProjectNode.TagnameEvent -= new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_TagnameEvent);
            }

            m_ProjectNode = node;

			// A null node turns this row into the host PC. The other fields, including the system
			// tag, are left as they were.
			if (node == null)
			{
				m_NodeType = enumTopologyNodeType.HostPc;
				m_DeviceTag = "HOST PC";
			}
			else
			{
				if (node != null)
				{
					m_SystemTag = node.Id;

					switch (node.NodeTyp)
					{
                        case PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device:
                            {
                                m_ProjectNode.AddressEvent += new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_AddressEvent);
                                m_ProjectNode.TagnameEvent += new EventHandler <PWID.EventArgs.QuaneVelEventBaseArgs> (ProjectNode_TagnameEvent);

                                // True only when the node is Connecting or Online at this moment.
                                // Later changes to the online state are not tracked.
                                m_InitialConnected = node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connecting
                                                  || node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online;

                                // The device's child count decides the type. Zero children gives
                                // ProjectDevice. One child gives ProjectGateway, and NotScanned
                                // when that child itself is empty. Two or more children give
                                // ProjectGateway, with child rows added when requested. States set
                                // here bypass SetScanState and raise no event.
                                if (node.Children.Count == 0)
                                {
                                    m_NodeType = enumTopologyNodeType.ProjectDevice;
                                }
                                else if (node.Children.Count == 1)
                                {
                                    IQuaneVelProjectNode childnode = node.Children [0];

                                    m_NodeType = enumTopologyNodeType.ProjectGateway;

                                    if (childnode.Children.Count == 0)
                                        m_ScanState = enumTopologyNodeScanState.NotScanned;
                                }
                                else
                                {
                                    m_NodeType = enumTopologyNodeType.ProjectGateway;

                                    if (addchannelflag)
                                    {
                                        // Each child row uses the constructor that passes false
                                        // for addchannelflag, so this expansion goes exactly one
                                        // level deep. For example, a device with three children at
                                        // level 1 adds three rows at level 2.
                                        for (int i = 0; i < node.Children.Count; i++)
                                            m_ScanEngine.AddNode (this, new clsTopologyNode (m_Addin, m_ScanEngine, node.Children [i], this, m_TreeLevel + 1));
                                    }
                                }
                                break;
                            }

                        case PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Gateway:
                            {
                                m_InitialConnected = node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Connecting
                                                  || node.OnlineState == PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online;

                                // A project gateway node is shown as a channel row, and as
                                // NotScanned while it has no children. Project node types other
                                // than Device and Gateway keep the current m_NodeType.
                                m_NodeType = enumTopologyNodeType.ProjectChannel;

                                if (node.Children.Count == 0)
                                    m_ScanState = enumTopologyNodeScanState.NotScanned;

                                break;
                            }
                    }

					// Copied for every non-null node, whatever its type.
					m_DeviceAddress = node.Address;
					m_DeviceTag = node.Tagname;
					m_DeviceName = node.DeviceName;
					m_DeviceIcon = node.Icon;
				}
			}
		}

		/// ---------------------------------------------------------------------
		public void TriggerScanActive ()
		{
			if (m_ScanState == enumTopologyNodeScanState.ScanActive && OnScanState != null)
				OnScanState (this);
		}

		/// ---------------------------------------------------------------------
		public void StartScan ()
		{
			SetScanState (enumTopologyNodeScanState.ScanActive);

			if (m_ScanAction != null)
			{
				m_ScanAction.Dispose ();
				m_ScanAction = null;
			}

			IQuaneVelProjectNode projnode = null;

			// A channel row has no device of its own, so its parent's project node supplies the
			// object pointer.
			if (m_NodeType == enumTopologyNodeType.ProjectChannel)
				projnode = m_Parent.ProjectNode;
			else
				projnode = m_ProjectNode;
 
			// With no project node, nothing follows the state change. No action starts and
			// OnScanFinished is not raised.
			if (projnode != null)
			{
                m_InvokeId = clsGuid.GetGuid (false);

				// A fresh invoke id is used for each request. The project node travels as
				// AsyncState so the callback can finish the call. A null IAsyncResult is treated
				// as "scan not supported" and handled synchronously.
				if (projnode.BeginGetObjectPointer (m_InvokeId, new AsyncCallback (ProjectNode_GetObjectPointer), projnode) == null)
				{
					AddIssue (new clsIssueScanNotSupported (this));
                    AddErrorLogEntry (enumErrorLogClass.ScanError, clsHelper.GetString (m_Addin, enumLanguageId.ScanStartNotSupportedDeviceType));

                    if (OnScanFinished != null)
                        OnScanFinished (this);
				}
			}
		}

		/// ---------------------------------------------------------------------
		public void StopScan ()
		{
			if (m_ScanAction != null)
				m_ScanAction.CancelAction ();
		}

		/// ---------------------------------------------------------------------
		public void ShowContextMenu (Control parent, Point pos)
		{
			// No menu appears while the engine runs an action or a scan.
			if (!m_ScanEngine.ActionActive && !m_ScanEngine.ScanActive)
			{
				ContextMenu contextMenu = new ContextMenu ();
				MenuItem menuItem;

				bool enabled = false;
				bool uploaddownloadsupported = false;

				menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuMarkAsNotScanned));

				// "Mark as not scanned" needs a project node and a state other than NotScanned. A
				// Scanned plain device or placeholder keeps it disabled; a Scanned gateway or
				// channel enables it.
				enabled = m_ScanState != enumTopologyNodeScanState.NotScanned &&
						  m_ProjectNode != null;

				if (enabled && m_ScanState == enumTopologyNodeScanState.Scanned)
					enabled = m_NodeType != enumTopologyNodeType.ProjectDevice && m_NodeType != enumTopologyNodeType.ScanPlaceholder;

				menuItem.Enabled = enabled;

				menuItem.Click += new EventHandler (NotScanned_Click);

				contextMenu.MenuItems.Add (menuItem);

				// Channel rows and single-child nodes get "Scan channel", enabled only when
				// NotScanned. Nodes with several children get "Scan device" instead.
				enabled = m_NodeType == enumTopologyNodeType.ProjectChannel;

				if (!enabled && m_ProjectNode != null)
					enabled = m_ProjectNode.Children .Count == 1;

				if (enabled)
				{
					menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuScanChannel));

					menuItem.Enabled = m_ScanState == enumTopologyNodeScanState.NotScanned;

					menuItem.Click += new EventHandler (ScanChannelNode_Click);

					contextMenu.MenuItems.Add (menuItem);
				}
				else if (m_ProjectNode != null && m_ProjectNode .Children.Count > 1)
				{
					enabled = false;

					clsTopologyNode node;

					for (int i = 0; i < m_ProjectNode .Children.Count; i++)
					{
						node = m_ScanEngine.GetNode (m_ProjectNode .Children [i]);
						if (node != null)
						{
							// The value is overwritten per child, but the loop breaks on true. So
							// the item is enabled when any child that has a topology row is
							// NotScanned.
							enabled = node .ScanState == enumTopologyNodeScanState.NotScanned;

							if (enabled)
								break;
						}
					}

					menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuScanDevice));

					menuItem.Enabled = enabled;

					menuItem.Click += new EventHandler (ScanDeviceNode_Click);

					contextMenu.MenuItems.Add (menuItem);
				}

				menuItem = new MenuItem ("-");

				contextMenu.MenuItems.Add (menuItem);

				// Upload and download need a non-gateway project node whose catalogue object
				// supports UploadDownload. The host PC row has neither item enabled.
				enabled = m_ProjectNode != null &&
						  m_ProjectNode.NodeTyp != PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Gateway;

				uploaddownloadsupported = enabled;

				if (uploaddownloadsupported)
					uploaddownloadsupported = m_ProjectNode.CatalogueObject.UseCaseSupported (PWID.Enumerations.QuaneVelEnumDeviceUseCase.UploadDownload);

				if (m_ProjectNode !=  null &&
					m_ProjectNode .NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
				{
                    // Exchanging needs DEVICE_CHANGE support and either no children or a subtree
                    // free of devices and placeholders. The subtree is the following rows in the
                    // engine's list whose TreeLevel is deeper than this row's. For example, a
                    // level 1 device at position 4 with rows 5 (level 2 gateway) and 6 (level 3
                    // device) is disabled by row 6.
                    enabled = m_ProjectNode.CatalogueObject.UseCaseSupported(PWID.Enumerations.QuaneVelEnumDeviceUseCase.DEVICE_CHANGE);

					if (enabled)
					{
						enabled = m_ProjectNode.Children.Count == 0;

						if (!enabled)
						{
							int nodepos = m_ScanEngine.GetNodePosition (this);
							clsTopologyNode node = null;

							enabled = true;

							for (int i = nodepos + 1; i < m_ScanEngine.NodeListCount; i++)
							{
								node = m_ScanEngine.NodeList [i];

								if (node.TreeLevel <= m_TreeLevel)
									break;

								if (node.ProjectNode == null ||
									node.ProjectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Device)
								{
									enabled = false;
									break;
								}
							}
						}
					}

					menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuExchangeDevice));

					menuItem.Click += new EventHandler (ExchangeDevice_Click);

					menuItem.Enabled = enabled;

					contextMenu.MenuItems.Add (menuItem);
				}

				menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuUploadDevice));

				menuItem.Click += new EventHandler (UploadDevice_Click);

				menuItem.Enabled = uploaddownloadsupported;

				contextMenu.MenuItems.Add (menuItem);

				menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuDownloadDevice));

				menuItem.Click += new EventHandler (DownloadDevice_Click);

				menuItem.Enabled = uploaddownloadsupported;

				contextMenu.MenuItems.Add (menuItem);

				enabled = m_ProjectNode != null &&
						  m_ProjectNode.NodeTyp != PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Gateway;

				menuItem = new MenuItem (clsHelper.GetString (m_Addin, enumLanguageId.MenuDTMFunctions));

				menuItem.Enabled = enabled;

				contextMenu.MenuItems.Add (menuItem);

				// Fills the DTM submenu from two menus fetched synchronously: device commands,
				// then type-manager commands. Both go under the same item.
				if (enabled)
				{
					ReadOnlyCollection <QuaneVelMenuItem> menu = null;
					QuaneVelMenuItem pactmenu = null;

					MenuItem mnu;

					IAsyncResult result;
					Hashtable menuTable;

					result = m_ProjectNode.BeginGetMenu (PWID.Enumerations.QuaneVelEnumMenuTyp.DeviceCommand, null, null);

					if (result != null)
						menu = m_ProjectNode.EndGetMenu (result);

					if (menu != null && menu.Count > 0)
					{
						menuTable = new Hashtable ();

                        for (int i = 0; i < menu.Count; i++)
                        {
                            pactmenu = menu[i];

                            mnu = new MenuItem(pactmenu.Caption);

                            mnu.Checked = pactmenu.Checked;
                            mnu.Enabled = pactmenu.Enabled;

                            mnu.Tag = pactmenu;

                            mnu.Click += new EventHandler(DTMMenu_Click);

                            // Items without a parent go directly under the DTM item. A child is
                            // attached only if its parent's Id was registered earlier in the same
                            // list; otherwise it is built but never shown.
                            if (pactmenu.Parent == null)
                            {
                                menuItem.MenuItems.Add(mnu);
                            }
                            else
                            {
                                if (menuTable.ContainsKey(pactmenu.Parent.Id))
                                {
                                    MenuItem mi = (MenuItem)menuTable[pactmenu.Parent.Id];
                                    mi.MenuItems.Add(mnu);
                                }
                            }

						    // Hashtable.Add throws ArgumentException on a repeated Id. The table
						    // is rebuilt for each list, so parents never resolve across the two
						    // lists.
						    menuTable.Add (pactmenu.Id, mnu);
                        }
					}

					menu = null;

					result = m_ProjectNode.BeginGetMenu (PWID.Enumerations.QuaneVelEnumMenuTyp.TypeManagerCommand, null, null);

					if (result != null)
						menu = m_ProjectNode.EndGetMenu (result);

					if (menu != null && menu.Count > 0)
					{
						menuTable = new Hashtable ();

                        for (int i = 0; i < menu.Count; i++)
                        {
                            pactmenu = menu[i];

                            mnu = new MenuItem(pactmenu.Caption);

                            mnu.Checked = pactmenu.Checked;
                            mnu.Enabled = pactmenu.Enabled;

                            // The source menu item rides in Tag so DTMMenu_Click can read its UI
                            // type and info.
                            mnu.Tag = pactmenu;

                            mnu.Click += new EventHandler(DTMMenu_Click);

                            if (pactmenu.Parent == null)
                            {
                                menuItem.MenuItems.Add(mnu);
                            }
                            else
                            {
                                if (menuTable.ContainsKey(pactmenu.Parent.Id))
                                {
                                    MenuItem mi = (MenuItem)menuTable[pactmenu.Parent.Id];
                                    mi.MenuItems.Add(mnu);
                                }
                            }

                            menuTable.Add(pactmenu.Id, mnu);
						}
					}
				}

				contextMenu.Show (parent, pos);
			}
		}

		/// ---------------------------------------------------------------------
		private void ExchangeDevice_Click (object sender, EventArgs e)
		{
			clsActionExchangeNode action = new clsActionExchangeNode (Addin, m_ProjectNode, m_ScanEngine, m_Parent);

			action.StateChanged += new clsBaseAction.DelgateStateChangedEvent (ActionExchangeNode_StateChanged);

			if (!action.StartAction ())
			{
				action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionExchangeNode_StateChanged);

				action.Dispose ();
			}
		}

		/// ---------------------------------------------------------------------
		private void UploadDevice_Click (object sender, EventArgs e)
		{
			clsActionUploadNodeWithConnect action = new clsActionUploadNodeWithConnect (Addin, m_ProjectNode);

			action.StateChanged += new clsBaseAction.DelgateStateChangedEvent (ActionUploadDownload_StateChanged);

			if (!action.StartAction ())
			{
				action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionUploadDownload_StateChanged);
				action.Dispose ();
			}
		}

		/// ---------------------------------------------------------------------
		private void DownloadDevice_Click (object sender, EventArgs e)
		{
			clsActionDownloadNodeWithConnect action = new clsActionDownloadNodeWithConnect (Addin, m_ProjectNode);

			action.StateChanged += new clsBaseAction.DelgateStateChangedEvent (ActionUploadDownload_StateChanged);

			if (!action.StartAction ())
			{
				action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionUploadDownload_StateChanged);
				action.Dispose ();
			}
		}

		/// ---------------------------------------------------------------------
		private void ScanChannelNode_Click (object sender, EventArgs e)
		{
			m_ScanEngine.StartScan (this, true);
		}

		/// ---------------------------------------------------------------------
		private void ScanDeviceNode_Click (object sender, EventArgs e)
		{
			m_ScanEngine.StartScan (this, true);
		}

		/// ---------------------------------------------------------------------
		private void NotScanned_Click (object sender, EventArgs e)
		{
			int pos = m_ScanEngine.GetNodePosition (this);
			int lastpos = 0;
			bool flag = true;

			if (pos >= 0)
			{
				clsTopologyNode node = null;

				lastpos = m_ScanEngine.NodeListCount - 1;
				for (int i = pos + 1; i < m_ScanEngine.NodeListCount; i++)
				{
					node = m_ScanEngine.GetNode (i);

					if (node.TreeLevel <= m_TreeLevel)
					{
						lastpos = i - 1;
						break;
					}
				}

				for (int i = pos + 1; i <= lastpos; i++)
				{
					node = m_ScanEngine.GetNode (i);

					if (node.NodeType == enumTopologyNodeType.ProjectDevice ||
						node.NodeType == enumTopologyNodeType.ProjectGateway)
					{
						flag = false;
						break;
					}
				}
			}

			if (!flag)
			{
				flag = clsHelper.ShowMessage (m_Addin, enumLanguageId.MsgMarkNodeAsNotScanned, PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo, "") == PWID.Enumerations.QuaneVelEnumMessageReturn.Yes;
			}

			if (flag && pos >= 0)
			{
				clsTopologyNode node = null;
				List <string> list = new List <string> ();

				// Walks backwards so that removing row i only shifts rows that were already
				// visited. Placeholders are dropped at once. Non-gateway project nodes are
				// collected by system tag for one removal action. Gateway-backed rows are simply
				// reset to NotScanned.
				for (int i = lastpos; i > pos; i--)
				{
					node = m_ScanEngine.GetNode (i);

					if (node.NodeType == enumTopologyNodeType.ScanPlaceholder)
					{
						ScanEngine.RemoveNode (i);
					}
					else if (node.ProjectNode != null)
					{
						if (node.ProjectNode.NodeTyp != PWID.Enumerations.QuaneVelEnumProjectNodeTyp.Gateway)
						{
							list.Add (node.SystemTag);
						}
						else
						{
							node.SetScanState (enumTopologyNodeScanState.NotScanned);
						}
					}
				}

				if (list.Count > 0)
				{
                    clsActionRemoveDevices action = new clsActionRemoveDevices (m_Addin, list.ToArray ());

					action.StateChanged += new clsBaseAction.DelgateStateChangedEvent (ActionRemoveDevices_StateChanged);

					// When the removal starts, this row's own reset waits for
					// ActionRemoveDevices_StateChanged on success.
					if (!m_ScanEngine.StartAction (action))
					{
						action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionRemoveDevices_StateChanged);
						return;
					}
				}
				else
				{
					// With nothing to remove, only a channel row or a single-child node is reset
					// to NotScanned.
					flag = m_NodeType == enumTopologyNodeType.ProjectChannel;
	
					if (!flag && m_ProjectNode != null && m_ProjectNode.Children != null)
						flag = m_ProjectNode.Children.Count == 1;

					if (flag)
						SetScanState (enumTopologyNodeScanState.NotScanned);
				}
			}
		}

		/// ---------------------------------------------------------------------
		private void DTMMenu_Click (object sender, EventArgs e)
		{
			// Menu items without a UI run directly through the UI kernel, which must implement
			// IQuaneVelUIKernelAction or the cast throws. Items with a UI are passed to the engine
			// as a clsIssueShowDtmUi issue.
			QuaneVelMenuItem menu = ((MenuItem) sender).Tag as QuaneVelMenuItem;

			if (menu != null)
			{
				if (!menu.HasUi)
					((IQuaneVelUIKernelAction) m_Addin.UIKernel).BeginDoProjectNodeAction (
						clsGuid.GetGuid (false),
						m_ProjectNode, 
						menu.UiTyp, 
						menu.UiTypInfo, 
						true,
						null,
						null);
				else
					m_ScanEngine.StartIssue (
						new clsIssueShowDtmUi (
								this, 
								m_ProjectNode, 
								menu.UiTyp,
								menu.UiTypInfo));
			}
		}

		/// ---------------------------------------------------------------------
		private void ActionUploadDownload_StateChanged (object sender, enumActionState newstate)
		{
			// Any of the three done states unhooks and disposes the action; other states are
			// ignored.
			switch (newstate)
			{
				case enumActionState.DONESUCCESS:
				case enumActionState.DONECANCEL:
				case enumActionState.DONEERROR:
					clsBaseAction action = sender as clsBaseAction;

					if (action != null)
					{
						action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionUploadDownload_StateChanged);
						action.Dispose ();
					}
					break;
			}
		}

		/// ---------------------------------------------------------------------
		private void ActionRemoveDevices_StateChanged (object sender, enumActionState newstate)
		{
			// Only success unhooks the handler and resets this row, using the same channel or
			// single-child rule as NotScanned_Click. Cancel and error states are ignored here.
			if (newstate == enumActionState.DONESUCCESS)
			{
                ((clsActionRemoveDevices) sender).StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionRemoveDevices_StateChanged);

				bool removechannel = m_NodeType == enumTopologyNodeType.ProjectChannel;
	
				if (!removechannel && m_ProjectNode != null && m_ProjectNode.Children != null)
					removechannel = m_ProjectNode.Children.Count == 1;

				if (removechannel)
					SetScanState (enumTopologyNodeScanState.NotScanned);
			}
		}

		/// ---------------------------------------------------------------------
		private void ActionScan_StateChanged (object sender, enumActionState newstate)
		{
			// On any done state the reference is cleared before disposal, so StartScan and Dispose
			// do not dispose it again. The final state is Issue if the scan left issues, otherwise
			// Scanned. This also holds for a cancelled scan, and OnScanFinished follows in every
			// case.
			switch (newstate)
			{
				case enumActionState.DONESUCCESS:
				case enumActionState.DONECANCEL:
				case enumActionState.DONEERROR:
					clsActionScanBase source = sender as clsActionScanBase;

					if (source != null)
					{
						m_ScanAction = null;

						source.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionScan_StateChanged);

						source.ScanProgress -= new DelegateScanProgress (ActionScan_OnScanProgress);

						source.Dispose ();
					}

					if (m_IssueList.Count > 0)
						SetScanState (enumTopologyNodeScanState.Issue);
					else
						SetScanState (enumTopologyNodeScanState.Scanned);

					if (OnScanFinished != null)
						OnScanFinished (this);

					break;
			}
		}

		/// ---------------------------------------------------------------------
		private void ActionScan_OnScanProgress (object source, clsTopologyNode node, int progress, string msg)
		{
			// The node argument is the row the action reports, not necessarily this one.
			TriggerScanActive ();

			if (ScanProgress != null)
				ScanProgress (this, node, progress, msg);
		}

		/// ---------------------------------------------------------------------
		private void AddDeviceWithParameter_StateChanged_SetNewDevice (object sender, enumActionState newstate)
		{
			// pos records the last step reached and is included in the debug output if an
			// exception escapes.
			string pos = "0";

			try
			{
                PWDebug.TraceIn ();

                clsActionAddDeviceWithParameter action = sender as clsActionAddDeviceWithParameter;

                string proj = "";
                if (action != null && action.NewDevice != null)
                    proj = action.NewDevice.Caption;
                else
                    proj = "no device";

                PWDebug.ShowData(0, "AddDeviceWithParameter_StateChanged_SetNewDevice newstate=" + newstate.ToString() + " Device=" + proj);

				switch (newstate)
				{
					case enumActionState.DONESUCCESS:
						pos = "1";
                        // addchannelflag is true, so a new device with several children gets child
                        // rows at once.
                        SetProjectNodeInfo(action.NewDevice, true);

                        pos = "2";
						if (m_IssueList.Count == 0)
						{
                            pos = "2.1";
                            // With no issues, a non-device row with at most one child needs
                            // scanning and becomes NotScanned. For example, a gateway with one
                            // child becomes NotScanned, while a childless device or a node with
                            // three children becomes Scanned.
                            if (m_NodeType != enumTopologyNodeType.ProjectDevice && m_ProjectNode.Children.Count <= 1)
								SetScanState (enumTopologyNodeScanState.NotScanned);
							else
								SetScanState (enumTopologyNodeScanState.Scanned);
						}
						else
						{
                            pos = "2.2";
                            SetScanState (enumTopologyNodeScanState.Issue);
						}

                        pos = "3";
                        lock (m_IssueList)
						{
							// Success discards the issues saved by SetNewDevice; the action's own
							// new-node issue, if any, is added next.
							m_IssueListSave = null;
						}

                        pos = "4";
                        if (action.NewNodeIssue != null)
                            AddIssue(action.NewNodeIssue);

                        pos = "5";
                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceWithParameter_StateChanged_SetNewDevice);
                        action.Dispose();

                        pos = "6";
						if (m_ScanEngine != null)
							m_ScanEngine.BlockUpdateOnAddNode = false;

                        pos = "7";
                        break;

					case enumActionState.DONECANCEL:
					case enumActionState.DONEERROR:
                        action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent(AddDeviceWithParameter_StateChanged_SetNewDevice);
                        action.Dispose();

						// The engine reference is read once and that copy is used for both calls
						// below.
						clsScanEngine scanengine = m_ScanEngine;

						lock (m_IssueList)
						{
							// The saved issues come back only if no new issue arrived since
							// SetNewDevice cleared the list.
							if (m_IssueList.Count == 0 && m_IssueListSave != null)
							{
								m_IssueList = m_IssueListSave;
								
								if (scanengine != null)
									scanengine.StartIssue (null);
							}

							m_IssueListSave = null;
						}

						if (scanengine != null)
							scanengine.BlockUpdateOnAddNode = false;
						break;
				}

				PWDebug.TraceOut ();
			}
			catch (Exception exp)
			{
				PWDebug.ShowException (exp, newstate.ToString () + " " + pos);

				// After an exception in a done state, the engine is still unblocked so adding
				// nodes does not stay blocked.
				if (m_ScanEngine != null &&
					(newstate == enumActionState.DONESUCCESS ||
					 newstate == enumActionState.DONECANCEL ||
					 newstate == enumActionState.DONEERROR))
					m_ScanEngine.BlockUpdateOnAddNode = false;
			}
		}

		/// ---------------------------------------------------------------------
		private void ActionExchangeNode_StateChanged (object sender, enumActionState newstate)
		{
			// On a done state, a device produced by the exchange gets a new row under the action's
			// parent node, one level deeper. The action is disposed whether or not a device was
			// produced.
			clsActionExchangeNode action = sender as clsActionExchangeNode;

			switch (newstate)
			{
				case enumActionState.DONESUCCESS:
				case enumActionState.DONECANCEL:
				case enumActionState.DONEERROR:

					action.StateChanged -= new clsBaseAction.DelgateStateChangedEvent (ActionExchangeNode_StateChanged);

					if (action.NewDevice != null)
					{
						action.ScanEngine.AddNode (action.ParentNode, new clsTopologyNode (action.Addin, action.ScanEngine, action.NewDevice, action.ParentNode, action.ParentNode.TreeLevel + 1));
                        
                    }

					action.Dispose();
           
					break;
			}
		}

		/// ---------------------------------------------------------------------
		private void SetScanState (enumTopologyNodeScanState scanstate)
		{
			bool changed = false;

			lock (m_LockObject)
			{
				if (m_ScanState != scanstate)
				{
					m_ScanState = scanstate;
					changed = true;
				}
			}

			if (changed)
			{
				switch (scanstate)
				{
					case enumTopologyNodeScanState.NotScanned:
						lock (m_IssueList)
						{
							m_IssueList.Clear ();
						}
						m_ErrorLogList = new List<clsErrorLogEntry> ();
						m_ScanEngine.NodeStateChangedToNotScanned (this);
						break;

					case enumTopologyNodeScanState.ScanActive:
						lock (m_IssueList)
						{
							m_IssueList.Clear ();
						}
						m_ErrorLogList = new List<clsErrorLogEntry> ();
						break;
				}
			}

			if (OnScanState != null)
				OnScanState (this);
		}

		/// <summary>
		/// Sets State of this node to changed when the connected issue was changed
		/// </summary>
		/// ---------------------------------------------------------------------
		public void OnIssueStateChange (clsIssueBase issue)
		{
			// Any other issue state has no effect. The issue need not be in this node's list. A
			// Changed node returns to NotScanned when RemoveIssue removes its last issue.
			if (issue.State == enumIssueState.Changed)
				SetScanState (enumTopologyNodeScanState.Changed);
		}

		/// ---------------------------------------------------------------------
		private void ProjectNode_TagnameEvent (object sender, QuaneVelEventBaseArgs e)
		{
			// Reads the value from the project node rather than the event args. Going through the
			// property raises OnDeviceTagChange.
			this.DeviceTag = m_ProjectNode.Tagname;
		}

		/// ---------------------------------------------------------------------
		private void ProjectNode_AddressEvent (object sender, QuaneVelEventBaseArgs e)
		{
			// Likewise goes through the property so OnDeviceAddressChange fires with the node's
			// current address.
			this.DeviceAddress = m_ProjectNode.Address;
		}

		/// ---------------------------------------------------------------------
		private void ProjectNode_GetObjectPointer (IAsyncResult result)
		{
			object devicepointer = null;
            string logmsg = "";

            IQuaneVelProjectNode projectnode = result.AsyncState as PWID.Interfaces.IQuaneVelProjectNode;

			if (projectnode != null)
			{
				try
				{
					devicepointer = projectnode.EndGetObjectPointer (result);

					if (devicepointer == null)
						logmsg = "GetObjectPointer failed";
				}
				catch (System.Exception exp)
				{
					logmsg = "GetObjectPointer Exception: " + exp.Message;
				}
			}
			else
			{
				logmsg = "GetObjectPointer failed";
			}

			// Scan Phase ------------------------------
			if (devicepointer != null)
			{
				// Checked in this order: an object with IDtmChannel plus IDtm or IDtm2 from
				// Jigfdt.Fdt100 uses clsActionScanFDT121, even if it also implements Fdt.Dtm.IDtm.
				// An Fdt.Dtm.IDtm needs non-null Channels for clsActionScanFDT20.
				if (devicepointer is Jigfdt.Fdt100.IDtmChannel && (devicepointer is Jigfdt.Fdt100.IDtm || devicepointer is Jigfdt.Fdt100.IDtm2))
				{
					m_ScanAction = new clsActionScanFDT121 (m_Addin, this, projectnode, devicepointer as Jigfdt.Fdt100.IDtmChannel);
				}
				else if (devicepointer is Fdt.Dtm.IDtm)
				{
					Fdt.Dtm.IDtm dtm = devicepointer as Fdt.Dtm.IDtm;

					if (dtm.Channels != null)
						m_ScanAction = new clsActionScanFDT20 (m_Addin, this, projectnode, dtm.Channels);
					else
						logmsg = "FDT 2.0 Dtm does not support IChannels";
				}

				if (m_ScanAction != null)
				{
					m_ScanAction.StateChanged += new clsBaseAction.DelgateStateChangedEvent (ActionScan_StateChanged);

					m_ScanAction.ScanProgress += new DelegateScanProgress (ActionScan_OnScanProgress);

					m_ScanAction.StartAction ();
				}
				else
				{
					// A message already set for missing Channels is kept; otherwise a generic
					// invalid-type text is used. The pointer is released with a fresh id and the
					// case joins the failure path below.
					if (logmsg == "")
						logmsg = "GetObjectPointer Invalid object type";

					projectnode.BeginReleaseObjectPointer (clsGuid.GetGuid (false), null, null);
					devicepointer = null;
				}
			}

			// Failure leaves a ScanNotSupported issue, which moves the state to Issue, plus a
			// technical log entry and a localized one, then raises OnScanFinished.
			if (devicepointer == null)
			{
				AddIssue (new clsIssueScanNotSupported (this));
				AddErrorLogEntry (enumErrorLogClass.ErrorLog, logmsg);
				AddErrorLogEntry (enumErrorLogClass.ScanError, clsHelper.GetString (m_Addin, enumLanguageId.ScanStartNotSupportedDeviceType));

				if (OnScanFinished != null)
					OnScanFinished (this);
			}
		}
		#endregion methods

		#region members ........................................................

		private clsPWBaseAddin							m_Addin;
		
		/// <summary>
		/// Guards only the compare-and-set of m_ScanState in SetScanState. The issue and message
		/// lists lock on themselves.
		/// </summary>
		private object									m_LockObject = new object ();

		private List<clsIssueBase>						m_IssueList = new List<clsIssueBase> ();

		/// <summary>
		/// Non-null only while a SetNewDevice action is pending. It holds the issues to restore if
		/// that action fails before any new issue is added.
		/// </summary>
		private List<clsIssueBase>						m_IssueListSave = null;

		private List<clsMsgBoxData>						m_MsgBoxList = new List<clsMsgBoxData> ();

		private clsScanEngine							m_ScanEngine;

		/// <summary>
		/// Has no initializer, so it starts at the enum's default value until a constructor path or
		/// SetScanState changes it.
		/// </summary>
		private enumTopologyNodeScanState				m_ScanState;

		/// <summary>
		/// Kept for placeholder rows. The typed constructor or SetProjectNodeInfo (null, Device or
		/// Gateway node) replaces it.
		/// </summary>
		private enumTopologyNodeType					m_NodeType = enumTopologyNodeType.ScanPlaceholder;

		private IQuaneVelProjectNode					m_ProjectNode;

		private string									m_DeviceTag = "";

		private string									m_DeviceName = "";

		private string									m_DeviceAddress = "";

		/// <summary>
		/// The project node Id; NotScanned_Click passes it to clsActionRemoveDevices to remove
		/// devices.
		/// </summary>
		private string									m_SystemTag = "";

		private List<clsErrorLogEntry>					m_ErrorLogList = new List<clsErrorLogEntry> ();

		private clsTopologyNode							m_Parent;

		/// <summary>
		/// Set only in the object-pointer callback. Cleared when the scan ends, when a new scan
		/// starts, or on Dispose.
		/// </summary>
		private clsActionScanBase						m_ScanAction;

		/// <summary>
		/// Child rows are always one level deeper. The walks over the engine's node list use this
		/// to find where a subtree ends.
		/// </summary>
		private int										m_TreeLevel;

		private Icon									m_DeviceIcon;

		private bool									m_InitialConnected = false;

		private enumMasterConfiguration					m_MasterConfiguration;

		/// <summary>
		/// Renewed for each StartScan and passed to BeginGetObjectPointer.
		/// </summary>
		private string									m_InvokeId = "";
		#endregion members
	}
}
