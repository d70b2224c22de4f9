/*
 * Builds a tree of project nodes and keeps the selection state that the upload/download work runs
 * on. When no root is given, every parentless Device node in the project goes under a plain "HOST
 * PC" Traversable. Otherwise the given node becomes an UpDownNode root, and in both cases child
 * UpDownNodes are built recursively by Traversable. The constructor then gathers the distinct
 * protocols used anywhere in the tree and subscribes to each Device node's NodeChanged, which is
 * re-raised as NodeRefresh. Selected protocols and selected Device nodes are written to, and
 * restored from, the root nodes' persistent data as XML. Restoring depends on the protocol list
 * that the constructor builds.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

using PWUtil5;
using PWID.Interfaces;
using PWID.Classes;
using PWID.Enumerations;
using PWUpDownload.BusinessObjects.EventArg;

using PWUpDownload.BusinessObjects.NodeFunctions;

namespace PWUpDownload.BusinessObjects
{
    /// <summary>
    /// The central class of the UpDownload App.
    /// </summary>
    public class Manager : clsBase
    {
        private IQuaneVelProject mPWProject;
        /// <summary>
        /// Holds distinct protocols keyed by Id, filled once in the constructor; GetProtocolForID
        /// looks here, so a stored protocol id not used in this tree cannot be restored.
        /// </summary>
        private ArrayList mCollectedProtocols;
        /// <summary>
        /// Only read when persistent data is written; a null value produces an empty
        /// SelectedProtocols element.
        /// </summary>
        private ArrayList mSelectedProtocols;
        /// <summary>
        /// Either an UpDownNode, when a root was passed in, or a plain Traversable whose children
        /// are UpDownNodes; the persistence methods branch on which one it is, and the recursive
        /// helpers skip it because their casts give null.
        /// </summary>
        private Traversable mRootNode;
        private Functions mFunctions;

        /// <summary>
        /// Root node of the tree.
        /// </summary>
        public Traversable RootNode
        {
            get
            {
                return this.mRootNode;
            }
        }

        /// <summary>
        /// Collected Enumerable
        /// </summary>
        public System.Collections.ArrayList CollectedProtocols
        {
            get
            {
                return this.mCollectedProtocols;
            }
        }

        public ArrayList SelectedProtocols 
        { 
            get
            {
                return this.mSelectedProtocols;
            }
            set
            {
                mSelectedProtocols = value;
            } 
        }

        public Functions Functions
        {
            get
            {
                return this.mFunctions;
            }
        }

        public NodeFunction CurrentExecutingFunction { get; set; }

        # region Constructor
        /// <summary>
        /// Creates an updown manager object.
        /// </summary>
        /// <param name="proj">The project.</param>
        public Manager(
            PWID.Interfaces.IQuaneVelUIKernel uikernel,
            IQuaneVelProject proj, IQuaneVelProjectNode root)
        {
            this.mPWProject = proj;

            // Scans the whole project collection; a node counts as a root only if it is a Device
            // and has a null or empty Parents list, so modules and devices that sit under a
            // controller are left out.
            if (root == null)
            {
                ArrayList rootnodes = new ArrayList();

                for (int ii = 0; ii < proj.Collection.Count; ii++)
                {
                    IQuaneVelProjectNode pn = proj.Collection[ii];

                    if (pn.NodeTyp == QuaneVelEnumProjectNodeTyp.Device)
                    {
                        if (pn.Parents == null || pn.Parents.Count < 1)
                        {
                            rootnodes.Add(pn);
                        }
                    }
                }
                // Traversable wraps each project node in an UpDownNode whose parent is this host
                // node, then sorts the children by Name.
                this.mRootNode = new Traversable(rootnodes);
            }
            else
            {
                // The given node has no UpDownNode parent, so its Parent property stays null.
                this.mRootNode = new UpDownNode(root);
            }

            // The list must exist before CollectProtocols runs below, because ProtocolAlreadyAdded
            // and Add both use it.
            this.mCollectedProtocols = new ArrayList();
            this.mFunctions = new Functions(uikernel, this.mPWProject);

            // Running this in the constructor ensures the protocol list is complete before
            // LoadPersistentData can try to reselect protocols by id.
            this.CollectProtocols(this.mRootNode);
            // Only Device nodes are subscribed, so NodeRefresh fires only for Device nodes.
            this.RegisterNodeEvents(this.mRootNode);
        }
        #endregion

        /// <summary>
        /// Flattens the tree first, then for each node detaches the handler and disposes it.
        /// Removing a handler that was never added, as on non-Device nodes, does nothing. The
        /// fields are cleared whether or not disposing is true.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (this.mRootNode != null)
                {
                    List<Traversable> tlist = new List<Traversable>();
                    // The flattened list is in pre-order, so the root is disposed first and then
                    // each subtree depth first.
                    AddToList(tlist, this.mRootNode);

                    foreach (Traversable t in tlist)
                    {
                        UpDownNode n = t as UpDownNode;

                        if (n != null)
                        {
                            n.NodeChanged -= this.Node_NodeChanged;
                        }

                        t.Dispose();
                    }
                }
                if (this.mFunctions != null)
                {
                    this.mFunctions.Dispose();
                }
            }
            this.mRootNode = null;
            this.mFunctions = null;

            return base.Dispose(disposing);
        }

        /// <summary>
        /// Carries the changed UpDownNode; raised from Node_NodeChanged.
        /// </summary>
        public event EventHandler<NodeRefreshEventArgs> NodeRefresh;

        // checks to see if the protocol "prot" is already in the mCollectedProtocols array.
        private bool ProtocolAlreadyAdded(QuaneVelProtocol prot)
        {
            // A linear scan that compares Ids, so building the list costs roughly the square of
            // its size; the first instance of a protocol Id is the one that stays.
            bool alreadyin = false;
            QuaneVelProtocol p = null;
            for (int ii = 0; ii < this.mCollectedProtocols.Count; ii++)
            {
                p = this.mCollectedProtocols[ii] as QuaneVelProtocol;
                if (p.Id == prot.Id)
                {
                    alreadyin = true;
                    break;
                }
            }
            return alreadyin;
        }

        /// <summary>
        /// Search for a specific node for a given id.
        /// </summary>
        /// <param name="id">Id / GUID of a node.</param>
        /// <param name="t">The rootnode or a different node.</param>
        /// <returns>The node that matches the GUID or NULL.</returns>
        private UpDownNode GetNodeForID(string id, Traversable t)
        {
            // A pre-order depth-first search that returns the first node whose ID matches. The
            // host root is not an UpDownNode, so it is skipped, but its children are searched.
            UpDownNode n = t as UpDownNode;

            if ((n != null) && (n.ID == id))
            {
                return n;
            }
            else
            {
                if (t.Childs != null && t.Childs.Length > 0)
                {
                    for (int ii = 0; ii < t.Childs.Length; ii++)
                    {
                        UpDownNode tf = GetNodeForID(id, t.Childs[ii]);
                        if (tf != null)
                        {
                            return tf;
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Search a specific protocol in the collectedprotocols
        /// </summary>
        /// <param name="id">Id / GUID of a protocol</param>
        /// <returns>The specific protocol</returns>
        private QuaneVelProtocol GetProtocolForID(string id)
        {
            // Returns the first collected protocol with a matching Id, or null when none matches.
            QuaneVelProtocol p = null;

            foreach (QuaneVelProtocol t in this.mCollectedProtocols)
            {
                if (t.Id == id)
                {
                    p = t;
                    break;
                }
            }
            return p;
        }

        /// <summary>
        /// Sets the Nodes with a specific function to "selected" if needed.
        /// </summary>
        /// <param name="protocols">Specific QuaneVelProtocol</param>
        /// <param name="t">The rootnode or a different node.</param>
        public void SelectByProtocol(ArrayList protocols, Traversable t)
        {
            // Every Device node in the subtree is first deselected and then selected again if any
            // of its used protocols shares an Id with an entry in protocols. For example, a node
            // using [A, B] with protocols [B] ends up selected, while [C] leaves it deselected.
            // Non-Device nodes keep their state.
            if ((protocols == null) || (t == null))
            {
                return;
            }
            UpDownNode n = t as UpDownNode;
            ArrayList usedProtocols = null;

                if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device)
                {
                    usedProtocols = n.GetUsedProtocols();
                    n.Selected = false;

                    foreach (QuaneVelProtocol t2 in usedProtocols)
                    {
                        foreach (QuaneVelProtocol p in protocols)
                        {
                            if (t2.Id == p.Id)
                            {
                                n.Selected = true;
                                break;
                            }
                        }
                        // Stops scanning the node's other protocols once a single match is found.
                        if (n.Selected)
                        {
                            break;
                        }
                    }
                }
            // Recursion goes into the children of every node, whatever its type, so devices under
            // modules are reached too.
            if (t.Childs != null && t.Childs.Length > 0)
            {
                foreach (Traversable tr in t.Childs)
                {
                    SelectByProtocol(protocols, tr);
                }
            }
        }

        /// <summary>
        /// Resets the NodeStates to INACTIVE of all Nodes.
        /// </summary>
        /// <param name="t">Rootnode.</param>
        public void ResetNodeStates(Traversable t)
        {
            // Only Device nodes are reset; the NodeState setter raises NodeChanged only for nodes
            // whose state actually changes. Unlike SelectByProtocol, t must not be null here.
            UpDownNode n = t as UpDownNode;

            if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device)
            {
                n.NodeState = NodeState.INACTIVE;
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int ii = 0; ii < t.Childs.Length; ii++)
                {
                    ResetNodeStates(t.Childs[ii]);
                }
            }
        }

        private void RegisterNodeEvents(Traversable t)
        {
            UpDownNode n = t as UpDownNode;

            if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device)
            {
                n.NodeChanged += this.Node_NodeChanged;
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int ii = 0; ii < t.Childs.Length; ii++)
                {
                    RegisterNodeEvents(t.Childs[ii]);
                }
            }
        }

        /// <summary>
        /// Childs always returns an array built from a list that is never null, so the loop needs
        /// no null check.
        /// </summary>
        private void AddToList(List<Traversable> list, Traversable t)
        {
            list.Add(t);
            foreach(Traversable childtraversable in t.Childs)
            {
                AddToList(list, childtraversable);
            }
        }

        /// <summary>
        /// Recursively collect the supported protocols for the application, starting with t.
        /// </summary>
        /// <param name="t">Traversable node.</param>
        private void CollectProtocols(Traversable t)
        {
            // Unlike the selection helpers, this takes protocols from every UpDownNode, not only
            // Device nodes. GetUsedProtocols caches its list on the node, so later calls return
            // the same list.
            if (t == null)
            {
                return;
            }
            UpDownNode n = t as UpDownNode;

            if (n != null)
            {
                ArrayList usedProtocols = n.GetUsedProtocols();
                QuaneVelProtocol pp = null;

                for (int ii = 0; ii < usedProtocols.Count; ii++)
                {
                    pp = usedProtocols[ii] as QuaneVelProtocol;
                    if (pp != null && !ProtocolAlreadyAdded(pp))
                    {
                        this.mCollectedProtocols.Add(pp);
                    }
                }
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int ii = 0; ii < t.Childs.Length; ii++)
                {
                    CollectProtocols(t.Childs[ii]);
                }
            }
        }

        /// <summary>
        /// Forwards a change only when someone is subscribed and the sender really is an
        /// UpDownNode; the node is passed on in the event args.
        /// </summary>
        private void Node_NodeChanged(Object sender, EventArgs e)
        {
            if (this.NodeRefresh != null)
            {
                UpDownNode node = sender as UpDownNode;
                
                if (node != null)
                {
                    this.NodeRefresh(this, new NodeRefreshEventArgs(node));
                }
            }
        }

        //******************************************************************************************
        // PersistentData
        //******************************************************************************************

        public void LoadPersistentData()
        {
            // A single root reads its own data. Under the host root, each top-level device's data
            // is read in turn; the direct cast is valid because Traversable fills that list only
            // with UpDownNodes. Restoring only adds selections and never clears any, so the ids
            // from all roots are combined.
            UpDownNode rootnode = this.mRootNode as UpDownNode;

            if (rootnode != null)
            {
                ExecuteRestoreSelection(rootnode);
            }
            else
            {
                foreach (Traversable t in this.mRootNode.Childs)
                {
                    UpDownNode n = (UpDownNode)t;
                    ExecuteRestoreSelection(n);
                }
            }
        }

        private void ExecuteRestoreSelection(UpDownNode n)
        {
            string xmldata = n.GetPersistentData();
            // An empty string means nothing was read, which is what GetPersistentData returns when
            // the asynchronous call could not be started.
            if (xmldata != "")
            {
                RestoreSelection(xmldata);
            }
        }

        private void RestoreSelection(string xmldata)
        {
            XmlDocument xmldoc = new XmlDocument();
            // The "//" XPath finds Protocol and Node elements at any depth. GeneratePersistentData
            // writes them under SelectedProtocols and SelectedNodes.
            xmldoc.LoadXml(xmldata);

            XmlNodeList protocols = xmldoc.SelectNodes("//Protocol");
            XmlNodeList unodes = xmldoc.SelectNodes("//Node");

            // Protocols are restored before nodes. If a ReselectProtocolEvent handler clears node
            // selections, for example through SelectByProtocol, the node ids applied afterwards
            // are still selected in the end.
            if (protocols.Count > 0)
            {
                foreach (XmlNode xnode in protocols)
                {
                    string id = xnode.Attributes["id"].Value;
                    ReselectProtocol(id);
                }
            }

            if (unodes.Count > 0)
            {
                foreach (XmlNode xnode in unodes)
                {
                    string id = xnode.Attributes["id"].Value;
                    ReselectNode(id);
                }
            }
        }

        /// <summary>
        /// This is a public delegate field, not an event, so callers assign it directly. It is
        /// invoked once for each stored protocol id found in the collected list.
        /// </summary>
        public delegate void ReselectProtocolHandler(QuaneVelProtocol p);
        public ReselectProtocolHandler ReselectProtocolEvent;

        private void ReselectProtocol(string id)
        {
            // An id with no matching collected protocol is ignored without notice.
            QuaneVelProtocol p = GetProtocolForID(id);
            if ((p != null) && (this.ReselectProtocolEvent != null))
            {
                ReselectProtocolEvent(p);
            }
        }

        private void ReselectNode(string id)
        {
            // Searches the whole tree. The Selected setter ignores Module nodes, so a stored
            // Module id has no effect.
            UpDownNode n = this.GetNodeForID(id, this.mRootNode);

            if (n != null)
            {
                n.Selected = true;
            }
        }

        #region GeneratePersistentData
        private string GeneratePersistentData()
        {
            // Example with protocols P1 and P2 and selected node N1: <?xml
            // version="1.0"?><PersistentData><SelectedProtocols><Protocol id="P1"/><Protocol
            // id="P2"/></SelectedProtocols><SelectedNodes><Node
            // id="N1"/></SelectedNodes></PersistentData>.
            string xmlstring = @"<?xml version=""1.0""?><PersistentData>";

            xmlstring += AddSelectedProtocols();
            xmlstring += AddSelectedNodes();

            xmlstring += @"</PersistentData>";

            return xmlstring;
        }

        private string AddSelectedProtocols()
        {
            string xmldata = "<SelectedProtocols>";
            if (this.mSelectedProtocols != null)
            {
                foreach (QuaneVelProtocol p in this.mSelectedProtocols)
                {
                    xmldata += string.Format(
                        @"<Protocol id=""{0}""/>", p.Id);
                }
            }
            xmldata += "</SelectedProtocols>";

            return xmldata;
        }

        private string AddSelectedNodes()
        {
            string xmldata = "<SelectedNodes>";
            ArrayList tmpN = new ArrayList();

            // Collects one Node element for each selected Device node, in pre-order over the whole
            // tree.
            NodeEntries(tmpN, this.mRootNode);
            foreach (string s in tmpN)
            {
                xmldata += s;
            }

            xmldata += "</SelectedNodes>";

            return xmldata;
        }

        private void NodeEntries(ArrayList list, Traversable t)
        {
            UpDownNode n = t as UpDownNode;

            // Only Device nodes are recorded, matching the nodes that SelectByProtocol and
            // ResetNodeStates manage.
            if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device)
            {
                if (n.Selected == true)
                {
                    list.Add(string.Format(@"<Node id=""{0}""/>", n.ID));
                }
            }
            if (t.Childs != null && t.Childs.Length > 0)
            {
                for (int ii = 0; ii < t.Childs.Length; ii++)
                {
                    NodeEntries(list, t.Childs[ii]);
                }
            }
        }
        #endregion

        /// <summary>
        /// A single root returns the result of its write. Under the host root, the same whole-tree
        /// document is written to each top-level device, the individual results are not checked,
        /// and true is returned. When loading, each of those copies therefore reapplies the same
        /// ids.
        /// </summary>
        public bool SavePersistentData()
        {
            UpDownNode rootnode = this.mRootNode as UpDownNode;

            if (rootnode != null)
            {
                return rootnode.SetPersistentData(GeneratePersistentData());
            }
            else
            {
                foreach (Traversable t in this.mRootNode.Childs)
                {
                    UpDownNode n = (UpDownNode)t;
                    n.SetPersistentData(GeneratePersistentData());
                }
            }

            return true;
        }
    }
}
