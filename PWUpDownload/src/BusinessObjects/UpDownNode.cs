/*
 * Wraps one project node as a tree node. The base constructor builds the child UpDownNodes
 * recursively, and most properties read straight through to the project node. The node keeps its
 * own Selected and NodeState values. It raises NodeChanged when either changes, or when the
 * project node reports a tag name or online state event. GetUsedProtocols works out which of the
 * node's required protocols its parent supports. Persistent data is read and written through the
 * project node's Begin/End pairs. Project node events are subscribed in the constructor and
 * removed in Dispose, and after Dispose the node must not be read.
 */
using System;
using System.Collections;
using System.Drawing;

using PWID.Classes;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.EventArgs;
using PWUtil5;

namespace PWUpDownload.BusinessObjects
{
    public class UpDownNode : Traversable
    {
        /// <summary>
        /// Set only when the parent is an UpDownNode, so children of the "HOST PC" host node, and a
        /// root passed in directly, have a null Parent.
        /// </summary>
        private UpDownNode mParent;
        /// <summary>
        /// Null until GetUsedProtocols first runs; after that the same list is returned and never
        /// rebuilt.
        /// </summary>
        private ArrayList m_UsedProtocols;
        private IQuaneVelProjectNode m_ProjectNode;
        private QuaneVelEnumNodeOnlineState mInitialOnlineState;

        public QuaneVelEnumNodeOnlineState InitialOnlineState
        {
            get
            {
                return mInitialOnlineState;
            }
            set
            {
                mInitialOnlineState = value;
            }
        }

        public UpDownNode(IQuaneVelProjectNode node) : this(node, null)
        {
        }

        private NodeState mNodeState = NodeState.INACTIVE;

        /// <summary>
        /// The base constructor runs first and creates the whole child subtree, passing this as
        /// each child's parent, before the fields here are set.
        /// </summary>
        public UpDownNode(IQuaneVelProjectNode node, Traversable parent) : base(node)
        {
            this.m_ProjectNode = node;
            this.mParent = parent as UpDownNode;
            // The subscriptions let the project node hold a reference to this node until Dispose
            // removes them.
            this.m_ProjectNode.OnlineStateEvent += this.Node_OnlineStateEvent;
            this.m_ProjectNode.TagnameEvent += this.Node_TagnameEvent;
        }

        /// <summary>
        /// Handlers are removed only when disposing, but m_ProjectNode is cleared in both cases.
        /// After that, properties such as ID, Type and Tag dereference null.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.m_ProjectNode != null)
                {
                    this.m_ProjectNode.OnlineStateEvent -= this.Node_OnlineStateEvent;
                    this.m_ProjectNode.TagnameEvent -= this.Node_TagnameEvent;
                }
            }
            this.m_ProjectNode = null;

            return base.Dispose(disposing);
        }

        public event EventHandler NodeChanged;
        /// <summary>
        /// Manager forwards this as NodeRefresh for Device nodes.
        /// </summary>
        private void OnNodeChanged()
        {
            if (this.NodeChanged != null)
            {
                this.NodeChanged(this, new EventArgs());
            }
        }

        /// <summary>
        /// Walks up only the first-parent chain and never compares the node's own Id. For example,
        /// for module M under controller C under R, IsParentOfNode(R's id) is true. The loop ends
        /// when a node has an empty Parents list.
        /// </summary>
        public bool IsParentOfNode(string id)
        {
            bool isParent = false;
            IQuaneVelProjectNode pn = this.m_ProjectNode;
            if (pn != null)
            {
                do
                {
                    if (pn.Parents.Count > 0)
                    {
                        pn = pn.Parents[0];
                        if ((pn != null) && (pn.Id == id))
                        {
                            isParent = true;
                            break;
                        }
                    }
                    else
                    {
                        pn = null;
                    }
                } while (pn != null);
            }
            return isParent;
        }

        public System.Drawing.Icon NodeIcon
        {
            get
            {
                return this.m_ProjectNode.Icon;
            }
        }

        private bool mSelected;
        public bool Selected
        {
            get
            {
                return this.mSelected;
            }
            set
            {
                // Module nodes ignore every assignment, so their Selected value stays false.
                if (this.Type != QuaneVelEnumProjectNodeTyp.Module)
                {
                    // Deselecting always clears IsImplicitlyConnected, even when the node was
                    // already deselected.
                    if (value == false)
                    {
                        this.IsImplicitlyConnected = false;
                    }

                    // NodeChanged is raised only on a real change, so setting the same value again
                    // causes no refresh.
                    if (this.mSelected != value)
                    {
                        this.mSelected = value;
                        this.OnNodeChanged();
                    }
                }
            }
        }

        public string ID
        {
            get
            {
                return this.m_ProjectNode.Id;
            }
        }

        public string Tag
        {
            get
            {
                return this.m_ProjectNode.Tagname;
            }
        }

        public QuaneVelEnumNodeOnlineState OnlineState
        {
            get
            {
                return this.m_ProjectNode.OnlineState;
            }
        }

        public System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol> RequiredProtocols
        {
            get
            {
                return this.m_ProjectNode.CatalogueObject.RequiredProtocols; 
            }
        }

        public System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol> SupportedProtocols
        {
            get
            {
                return this.m_ProjectNode.CatalogueObject.SupportedProtocols;
            }
        }


        /// <summary>
        /// Returns the required protocols whose Id also appears among the parent's supported
        /// protocols, in required order. For example, required [A, B, C] with parent support [B, C,
        /// D] gives [B, C]. A node with no parents gets an empty list. The list is cached and
        /// shared, so callers see the same instance.
        /// </summary>
        public ArrayList GetUsedProtocols()
        {
            ArrayList r = m_UsedProtocols;

            if (r == null)
            {
                IQuaneVelProjectNode pn = null; 
                m_UsedProtocols = new ArrayList();
                r = m_UsedProtocols;

                if (this.m_ProjectNode.Parents != null && this.m_ProjectNode.Parents.Count > 0)
                {
                    System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol>
                        required = m_ProjectNode.CatalogueObject.RequiredProtocols;
                    System.Collections.ObjectModel.ReadOnlyCollection<QuaneVelProtocol>
                        supported = null;
                    string guid = "";

                    // Only the first parent is considered.
                    pn = this.m_ProjectNode.Parents[0]; // catalogobj || modular device
                    
                    // When the parent is a module, its first parent supplies the supported
                    // protocols instead.
                    if (pn.NodeTyp == QuaneVelEnumProjectNodeTyp.Module)
                    {
                        pn = pn.Parents[0]; // controller
                    }
                    supported = pn.CatalogueObject.SupportedProtocols;

                    for (int ii = 0; ii < required.Count; ii++)
                    {
                        guid = required[ii].Id;

                        for (int jj = 0; jj < supported.Count; jj++)
                        {
                            if (guid == supported[jj].Id)
                            {
                                m_UsedProtocols.Add(required[ii]);
                                break;
                            }
                        }
                    }
                }
            }
            return r;
        }

        public QuaneVelEnumProjectNodeTyp Type
        {
            get
            {
                return this.m_ProjectNode.NodeTyp;
            }
        }

        public string Address
        {
            get
            {
                return this.m_ProjectNode.Address; 
            }
        }

        public bool UseCaseSupported(QuaneVelEnumDeviceUseCase useCase)
        {
            return m_ProjectNode.CatalogueObject.UseCaseSupported(useCase);
        }

        /// <summary>
        /// Cleared by the Selected setter on deselection; otherwise it is only changed by callers.
        /// </summary>
        public bool IsImplicitlyConnected { get; set; }

        /// <summary>
        /// The key of the selection in the project node's persistent data: the add-in's id, the same for every dialog.
        /// </summary>
        protected override string IQuaneVelDescriptor_id { get { return "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}"; } }

        /// <summary>
        /// Get the persistent Data for this node.
        /// </summary>
        /// <returns></returns>
        public string GetPersistentData()
        {
            string xmldata = "";
            // The Begin call is finished at once with End, so the read is synchronous. A null
            // IAsyncResult yields an empty string, which Manager treats as no stored data.
            IAsyncResult ir = this.m_ProjectNode.BeginGetPersistentData(
                clsGuid.GetGuid(false), this, null, null);

            if (ir != null)
            {
                xmldata = this.m_ProjectNode.EndGetPersistentData(ir);
            }

            return xmldata;
        }
        
        /// <summary>
        /// Set the persistent date for this node
        /// </summary>
        /// <param name="xmldata"></param>
        /// <returns></returns>
        public bool SetPersistentData(string xmldata)
        {
            bool success = false;
            // Returns false when the Begin call gives no IAsyncResult; otherwise it returns the
            // result of End.
            IAsyncResult ir = this.m_ProjectNode.BeginSetPersistentData(
                clsGuid.GetGuid(false), this, xmldata, null, null);

            if (ir != null)
            {
                success = this.m_ProjectNode.EndSetPersistentData(ir);
            }

            return success;
        }

        public NodeState NodeState
        {
            get
            {
                return this.mNodeState;
            }
            set
            {
                // Logs and raises NodeChanged only when the state differs; a new node starts as
                // INACTIVE.
                if (this.mNodeState != value)
                {
                    PWUtil5.PWDebug.ShowData(null, 
                        0, string.Format("UpDownloadManager: New NodeState '{0}' for node id {1}.", 
                        value, ID));

                    this.mNodeState = value;
                    this.OnNodeChanged();
                }
            }
        }

        public UpDownNode Parent 
        { 
            get
            {
                return this.mParent;
            } 
            set
            {
                this.mParent = value; 
            } 
        }

        public IQuaneVelProjectNode ProjectNode 
        { 
            get
            {
                return this.m_ProjectNode;
            } 
        }

        #region Device Type
        public string DeviceType
        {
            get
            {
                return this.m_ProjectNode.DeviceName;
            }
        }
        #endregion

        /// <summary>
        /// Updates Name, which CompareTo uses, but siblings were sorted only when they were built,
        /// so a rename does not reorder them. NodeChanged is raised even when the project node has
        /// already been cleared.
        /// </summary>
        private void Node_TagnameEvent(object sender, QuaneVelEventBaseArgs e)
        {
            if (this.m_ProjectNode != null)
            {
                this.Name = this.m_ProjectNode.Tagname;
            }
            this.OnNodeChanged();
        }

        /// <summary>
        /// The new state is not stored here; OnlineState always reads it live from the project
        /// node.
        /// </summary>
        private void Node_OnlineStateEvent(object sender, QuaneVelEventBaseArgs e)
        {
            this.OnNodeChanged();
        }
    }
}
