using System;
using System.Collections.Generic;
using System.Drawing;
using System.Collections.ObjectModel;
using System.Collections;

// QuaneVel specific document parameters
using PWID;
using PWID.Enumerations;
using PWID.Classes;
using PWID.Interfaces;
using PWUtil5;


namespace PWDiagnosisDeviceStateManager.BusinessObjects
{
	/// <summary>
	/// Model representing a QuaneVel Node
	/// </summary>
	public class PWNode : clsPWBase, IComparable, IComparable<PWNode>
	{
		// Eventhandler - NodeStateChanged
		public event EventHandler NodeStateChanged;
		// boolean indicating wether this node has been selected
		private bool		m_Selected = false;
		// variable containing name of the node if not 
		// derived from IQuaneVelProjectNode
		private string		m_Name = "";
		// boolean indicating wether this node is currently scanned
		// for diagnoses
		private bool		m_IsCurrentlyScanned = false;
		// the current state of the node in the Manager "state machine"
		private NodeState	m_NodeState = NodeState.INACTIVE;
		// this variable describes whether a device is actually 
		// supposed to be put into automatic mode or not. this is determined
		// internally through DDMs or DTMs
		public bool NeedsAutomaticMode = false;

		// the original QuaneVel projectnode that is represented by this 
		// class
		private IQuaneVelProjectNode m_ProjectNode = null;
		
		// the child nodes of this project node
		private List<PWNode> m_Children = null;
		// the initial online state of the device
		private QuaneVelEnumNodeOnlineState m_InitialOnlineState = QuaneVelEnumNodeOnlineState.Offline;

		// all protocols that are used (required and supported)
		private ArrayList m_UsedProtocols = null;

		/// <summary>
		/// Root node built from the project's top-level nodes. It has no project node, so every
		/// property backed by m_ProjectNode falls back to its default and Name returns "HOST PC".
		/// </summary>
		public PWNode(ReadOnlyCollection<IQuaneVelProjectNode> nodes)
		{
			m_Name = "HOST PC";
			FillChildren(nodes);
		}

		/// <summary>
		/// Wraps one project node, builds its filtered children recursively, then subscribes to the
		/// node's change events so that each one raises NodeStateChanged.
		/// </summary>
		public PWNode(IQuaneVelProjectNode projectnode)
		{
			m_ProjectNode = projectnode;
			FillChildren(projectnode.Children);
			m_ProjectNode.OnlineStateEvent += new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
			m_ProjectNode.AddressEvent += new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
			m_ProjectNode.TagnameEvent += new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
			m_ProjectNode.IconEvent += new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
		}

		protected override bool Dispose(bool disposing)
		{
			// Only the disposing path touches the project node's event list. References are
			// cleared in both paths, so later property reads return the fallback defaults.
			if (disposing)
				if (m_ProjectNode != null)
				{
					m_ProjectNode.OnlineStateEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_OnlineStateEvent);
					m_ProjectNode.AddressEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_AddressEvent);
					m_ProjectNode.TagnameEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_TagnameEvent);
					m_ProjectNode.IconEvent -= new EventHandler<PWID.EventArgs.QuaneVelEventBaseArgs>(ProjectNode_IconEvent);
				}
			m_ProjectNode = null;
			m_Children = null;
			return base.Dispose (disposing);
		}

		/// <summary>
		/// Fills the Children list with PWNodes created from QuaneVel 
		/// IProjectNodes
		/// </summary>
		/// <param name="nodes"></param>
		private void FillChildren(ReadOnlyCollection<IQuaneVelProjectNode> nodes)
		{
			// A fresh list is made on every call, so Children is never null once a constructor has
			// run, even when nodes is empty.
			m_Children = new List<PWNode>();
			foreach(IQuaneVelProjectNode node in nodes)
			{
				// a node will get children if it is diagnosis capable or a 
				// device dtm. otherwise it will contain no further info
				if (node is IQuaneVelProjectNodeDiagnosis || node.NodeTyp == QuaneVelEnumProjectNodeTyp.Module || node.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel)
					m_Children.Add(new PWNode(node));
			}
			// List.Sort uses IComparable<PWNode>, so children are ordered by SortIndex rather than
			// by name. Equal SortIndex values, including the default 0, give no defined order.
			m_Children.Sort();
		}

		/// <summary>
		/// Invokes the NodeStateChanged Eventhandler
		/// </summary>
		protected void OnNodeStateChanged()
		{
			if (NodeStateChanged != null)
				NodeStateChanged(this, new EventArgs());
		}

		/// <summary>
		/// The initial online state of the device. This is a flag necessary
		/// for the internal state-machine to work.
		/// </summary>
		public QuaneVelEnumNodeOnlineState InitialOnlineState
		{
			get { return m_InitialOnlineState; }
			set { m_InitialOnlineState = value; }
		}

		/// <summary>
		/// Indicates whether this node represents a device dtm.
		/// This is currently not in use, could be relevant for further
		/// customization
		/// </summary>
		public bool IsNodeDeviceDTM
		{
			get
			{
				bool Result = false;
				if (Type == QuaneVelEnumProjectNodeTyp.Device)
					Result = true;

				return Result;
			}
		}

		/// <summary>
		/// The diagnosis state of this node, calculated according
		/// to the clsDiagnosisState enumeration
		/// </summary>
		public DiagnosisStatePriority DiagnosisStatePriority
		{
			get
			{
				// Derived on each read from DiagnosisState. A node without diagnosis support
				// passes Undefined.
				return Manager.GetDiagnosisStatePriority(DiagnosisState);
			}
		}

		/// <summary>
		/// The diagnosis state of this node as a readable string
		/// </summary>
		public string DiagnosisStateText
		{
			get
			{
				string Result = "";

				// Only nodes that implement the diagnosis interface carry a state. All others
				// return an empty string.
				IQuaneVelProjectNodeDiagnosis NodeDiag = m_ProjectNode as IQuaneVelProjectNodeDiagnosis;
				if (NodeDiag != null)
					Result = DiagnosisInfo.GetText(NodeDiag.State);

				return Result;
			}
		}

		/// <summary>
		/// The diagnosis state of this diagnosis
		/// </summary>
		public QuaneVelEnumProjectNodeDiagnosisState DiagnosisState
		{
			get
			{
				QuaneVelEnumProjectNodeDiagnosisState Result = QuaneVelEnumProjectNodeDiagnosisState.Undefined;

				IQuaneVelProjectNodeDiagnosis NodeDiag = m_ProjectNode as IQuaneVelProjectNodeDiagnosis;
				if (NodeDiag != null)
					Result = NodeDiag.State;

				return Result;
			}
		}

		/// <summary>
		/// The timestamp of the last received diagnosis information
		/// as a DateTime object
		/// </summary>
		public DateTime DiagnosisTimeStap
		{
			get
			{
				// DateTime.MinValue means no diagnosis interface, not a received timestamp.
				DateTime Result = DateTime.MinValue;

				IQuaneVelProjectNodeDiagnosis NodeDiag = m_ProjectNode as IQuaneVelProjectNodeDiagnosis;
				if (NodeDiag != null)
					Result = NodeDiag.TimeStamp;

				return Result;
			}
		}

		/// <summary>
		/// The icon representing the diagnosis state. Gets derived from the class 
		/// DiagnosisInfo
		/// </summary>
		public Icon DiagnosisStateIcon
		{
			get
			{
				Icon Result = null;

				IQuaneVelProjectNodeDiagnosis NodeDiag = m_ProjectNode as IQuaneVelProjectNodeDiagnosis;
				if (NodeDiag != null)
					Result = DiagnosisInfo.GetIcon(NodeDiag.State);

				return Result;
			}
		}

		/// <summary>
		/// The current state of this PWNode in the Manager "state machine"
		/// </summary>
		public NodeState NodeState
		{
			get
			{
				return m_NodeState;
			}
			set
			{
				// Assigning the current value again raises no event, so listeners only see real
				// transitions.
				if (m_NodeState != value)
				{
					m_NodeState = value;
					OnNodeStateChanged();
				}
			}
		}
		
		/// <summary>
		/// The icon of this projectnode. If this is a HOST PC node, no icon
		/// is returned
		/// </summary>
		public Icon NodeIcon
		{
			get
			{
				Icon Result = null;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Icon;

				return Result;
			}
		}

		/// <summary>
		/// The selected variable as described above
		/// </summary>
		public bool Selected
		{
			get { return m_Selected; }
			set
			{
				// Modular device nodes ignore selection. The root node has no project node, so Type
				// reports Module and the root cannot be selected either.
				if (this.Type != QuaneVelEnumProjectNodeTyp.Module)
					if (m_Selected != value)
					{
						m_Selected = value;
						OnNodeStateChanged();
					}
			}
		}

		/// <summary>
		/// The string ID
		/// </summary>
		public string ID
		{
			get
			{
				string Result = "";

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Id;

				return Result;
			}
		}

		/// <summary>
		/// The tag name as defined in QuaneVel. If this is not set it will be 
		/// the serial number instead.
		/// </summary>
		public string Tag
		{
			get
			{
				string Result = "";

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Tagname;

				return Result;
			}
		}

		/// <summary>
		/// the device name
		/// </summary>
		public string Device
		{
			get
			{
				string Result = "";

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Caption;

				return Result;
			}
		}

		/// <summary>
		/// The device type of this node as defined within the PTOM, e.g. "BE_2446"
		/// </summary>
		public string DeviceType
		{
			get
			{
				string Result = "";

				if (m_ProjectNode != null)
					Result = m_ProjectNode.DeviceName;

				return Result;
			}
		}


		/// <summary>
		/// The Online State of this node. Although this is an online state,
		/// a virtual device can be also of state "offline" when it has been
		/// defined as an offline device in catalogsettings
		/// </summary>
		public QuaneVelEnumNodeOnlineState OnlineState
		{
			get
			{
				QuaneVelEnumNodeOnlineState Result = QuaneVelEnumNodeOnlineState.Offline;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.OnlineState;

				return Result;
			}
		}

		/// <summary>
		/// all protocols required by this catalog entry
		/// </summary>
		public ReadOnlyCollection<QuaneVelProtocol> RequiredProtocols
		{
			get
			{
				ReadOnlyCollection<QuaneVelProtocol> Result = null;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.CatalogueObject.RequiredProtocols;

				return Result;
			}
		}
		
		/// <summary>
		/// all protocols that can be supported by this catalog entry
		/// </summary>
		public ReadOnlyCollection<QuaneVelProtocol> SupportedProtocols
		{
			get
			{
				ReadOnlyCollection<QuaneVelProtocol> Result = null;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.CatalogueObject.SupportedProtocols;

				return Result;
			}
		}
		
		/// <summary>
		/// What type is this node? Usually defined within QuaneVel as HOST_PC
		/// or Device_Main
		/// </summary>
		public QuaneVelEnumProjectNodeTyp Type
		{
			get
			{
				// With no project node, Module is returned rather than Device.
				QuaneVelEnumProjectNodeTyp Result = QuaneVelEnumProjectNodeTyp.Module;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.NodeTyp;
				
				return Result;
			}
		}
		
		/// <summary>
		/// The Device Address as defined within QuaneVel, e.g. 127 for HART devices
		/// </summary>
		public string Address
		{
			get
			{
				string Result = "";

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Address;

				return Result;
			}
		}
		
		/// <summary>
		/// Returns the tag name if set, "HOST PC" if this is the root computer
		/// node or the manufacturer specific serial number
		/// </summary>
		public string Name
		{
			get 
			{
				// A project node's Tagname always wins, even if it is empty. m_Name is used only
				// by the root node.
				string Result = m_Name;

				if (m_ProjectNode != null)
					Result = m_ProjectNode.Tagname;
				
				return Result; 
			}
		}

		/// <summary>
		/// Returns all child nodes, e.g. all devices if this is the host pc 
		/// node
		/// </summary>
		public ReadOnlyCollection<PWNode> Children
		{
			// A new read-only wrapper over the live list. Callers cannot add or remove children,
			// but later FillChildren calls are not reflected in earlier wrappers.
			get { return m_Children.AsReadOnly(); }
		}

		/// <summary>
		/// Implement this to be able to get a sorted list within the GUI,
		/// can be defined in inheritant classes
		/// </summary>
		public int SortIndex
		{
			get;
			set;
		}

		/// <summary>
		/// Sets or gets wether this node is currently scanned for diagnoses or
		/// not. This is crutially important to get notified of DiagnosisState
		/// changes
		/// </summary>
		public bool IsCurrentlyScanned
		{
			get { return m_IsCurrentlyScanned; }
			set { m_IsCurrentlyScanned = value; }
		}

		/// <summary>
		/// The original IQuaneVelProjectnode from QuaneVel 
		/// </summary>
		public IQuaneVelProjectNode ProjectNode
		{
			get { return m_ProjectNode; }
		}

		/// <summary>
		/// Get all Protocols of which one is defined in the catalog as a
		/// required protocol and the same protocol must also be defined
		/// by a parent nodes' SupportedProtocols signature. This is important
		/// because this node, e.g. a device, is only constructable if a host
		/// device is supporting that special protocol, e.g. HART or PROFIBUS
		/// </summary>
		/// <returns></returns>
		public ArrayList GetUsedProtocols()
		{
			// The result is computed once and cached in m_UsedProtocols, including an empty list.
			// Later catalogue or parent changes are not picked up.
			ArrayList Result = m_UsedProtocols;
			if (Result == null)
				if (m_ProjectNode != null)
				{
					IQuaneVelProjectNode ParentProject = null;
					// The cache is assigned before the parent check, so a node without parents
					// caches and returns an empty list. The root node returns null.
					m_UsedProtocols = new ArrayList();
					Result = m_UsedProtocols;
					
					if (m_ProjectNode.Parents != null && m_ProjectNode.Parents.Count > 0)
					{
				
						ReadOnlyCollection<QuaneVelProtocol> ReqProtocols = this.ProjectNode.CatalogueObject.RequiredProtocols;
						ReadOnlyCollection<QuaneVelProtocol> SuppProtocols = null;
						string ID = "";
						
						// Only the first parent is considered. If it is a device, its own first
						// parent is used as the host whose supported protocols decide.
						ParentProject = this.ProjectNode.Parents[0];
						if (ParentProject.NodeTyp == QuaneVelEnumProjectNodeTyp.Module)
							ParentProject = ParentProject.Parents[0];
						SuppProtocols = ParentProject.CatalogueObject.SupportedProtocols;
						
						// Keeps the order of the required protocols and adds each one at most
						// once. For example, required {A, B, C} with supported {C, A} gives {A,
						// C}.
						for (int i = 0; i < ReqProtocols.Count; i++)
						{
							ID = ReqProtocols[i].Id;
							for (int j = 0; j < SuppProtocols.Count; j++)
								if (ID == SuppProtocols[j].Id)
								{
									m_UsedProtocols.Add(ReqProtocols[i]);
									break;
								}
						}
					}
				}

			return Result;
		}

		/// <summary>
		/// derives if a specific use case is supported by the node
		/// </summary>
		/// <param name="useCase"></param>
		/// <returns></returns>
		public bool UseCaseSupported(QuaneVelEnumDeviceUseCase useCase)
		{
			// Needs a project node. On the root node ProjectNode is null.
			return this.ProjectNode.CatalogueObject.UseCaseSupported(useCase);
		}
		
		/// <summary>
		/// Gets the persistent data of this node with all connection and online
		/// parameters. This xml data can be sent to QuaneVel again in order to
		/// restore a previous state.
		/// </summary>
		/// <returns>a valid xml string containing parameters</returns>
		public string GetPersistentData()
		{
			string Result = "";

			// The begin/end pair runs synchronously here: EndGetPersistentData is called straight
			// away on the returned handle. If Begin returns null, an empty string comes back.
			IAsyncResult Returned = ((IQuaneVelNodePersistentData)ProjectNode).BeginGetPersistentData(
				clsGuid.GetGuid(false), this, null, null);
			if (Returned != null)
				Result = ((IQuaneVelNodePersistentData)ProjectNode).EndGetPersistentData(Returned);

			return Result;
		}

		/// <summary>
		/// Sets persistent data within this node structure. The XML pattern
		/// can be reviewed in the OnlineParameters documents that are part
		/// of the QuaneVel online help.
		/// </summary>
		/// <param name="xmldata"></param>
		public void SetPersistentData(string xmldata)
		{
			((IQuaneVelNodePersistentData)ProjectNode).BeginSetPersistentData(
				clsGuid.GetGuid(false), this, xmldata, null, null);
		}
		
		/// <summary>
		/// callback for IQuaneVelProjectNode event object, invokes NodeStateChanged()
		/// </summary>
		private void ProjectNode_OnlineStateEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
		{
			OnNodeStateChanged();
		}

		/// <summary>
		/// callback for IQuaneVelProjectNode event object, invokes NodeStateChanged()
		/// </summary>
		private void ProjectNode_TagnameEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
		{
			OnNodeStateChanged();
		}

		/// <summary>
		/// callback for IQuaneVelProjectNode event object, invokes NodeStateChanged()
		/// </summary>
		private void ProjectNode_AddressEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
		{
			OnNodeStateChanged();
		}

		/// <summary>
		/// callback for IQuaneVelProjectNode event object, invokes NodeStateChanged()
		/// </summary>
		private void ProjectNode_IconEvent(object sender, PWID.EventArgs.QuaneVelEventBaseArgs e)
		{
			OnNodeStateChanged();
		}

		#region IComparable Members

        int IComparable.CompareTo(object obj)
        {
            int Result = 0;
            PWNode node = obj as PWNode;
            if (node != null)
                Result = this.Name.CompareTo(node.Name);
            return Result;
        }

		#endregion

        #region IComparable<PWNode> Members

        int IComparable<PWNode>.CompareTo(PWNode other)
        {
            // Generic ordering by SortIndex. This is what FillChildren's Sort uses.
            return this.SortIndex.CompareTo(other.SortIndex);
        }

        #endregion
    }
}
