/*
 * Manager builds a tree of PWNode objects from the project's device nodes, keeps per-node
 * selection and state, and connects the project's diagnosis events to GUI refresh callbacks. The
 * constructor builds the tree, gathers every distinct protocol used in it, hooks NodeStateChanged
 * on device nodes and subscribes to two diagnosis events; Dispose undoes these subscriptions.
 * Selection is changed directly or by protocol, and it is saved to and restored from an XML
 * string, either on the root project node or on the add-in's persistent data item. Callers receive
 * notifications through the DoRefreshEvent and ReselectProtocolEvent delegate fields and the
 * BeforeStartDiagnosisUpdateEvent event.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Linq;
using System.Windows.Forms;
using System.Collections;
using System.Xml;

using PWID;
using PWID.Enumerations;
using PWID.Classes;
using PWID.Interfaces;
using PWID.Collections;
using PWID.EventArgs;

using PWUtil5;


namespace PWDiagnosisDeviceStateManager.BusinessObjects
{
    public class Manager : clsPWBase
    {
        /// <summary>
        /// Invoked by RefreshGUI for device nodes only; the flag is true when the refresh comes
        /// from a project diagnosis update and false when it comes from the node's own
        /// NodeStateChanged event.
        /// </summary>
        public delegate void RefreshNecessaryHandler( PWNode n, bool isCalledByDiagnosisUpdateEvent );
        /// <summary>
        /// Invoked once for each saved protocol id that RestoreSelection can match to a collected
        /// protocol, so the subscriber can mark that protocol as selected again.
        /// </summary>
        public delegate void ReselectProtocolHandler( QuaneVelProtocol p );

        IQuaneVelKernel m_PWBO;
        AddinBase m_Addin;
        /// <summary>
        /// Distinct protocols (by Id) used anywhere in the tree, filled once by the constructor
        /// through CollectProtocols.
        /// </summary>
        ArrayList mCollectedProtocols;
        /// <summary>
        /// Assigned from outside through SelectedProtocols and only read when the selection is
        /// written out by AddSelectedProtocols.
        /// </summary>
        ArrayList mSelectedProtocols;
        /// <summary>
        /// Overwritten on every read of CurrentlySelectedDeviceNodes; it is kept as a field so
        /// Dispose can clear the last list handed out.
        /// </summary>
        ArrayList m_CurrentlySelectedDeviceNodes;
        public RefreshNecessaryHandler DoRefreshEvent;
        public ReselectProtocolHandler ReselectProtocolEvent;

        #region properties
        private PWNode m_RootNode;
        public PWNode RootNode
        {
            get
            {
                return m_RootNode;
            }
        }
        public ArrayList CollectedProtocols
        {
            get
            {
                return mCollectedProtocols;
            }
        }
        public ArrayList SelectedProtocols
        {
            get
            {
                return mSelectedProtocols;
            }
            set
            {
                mSelectedProtocols = value;
            }
        }

        /// <summary>
        /// Returns a new copy of the selected device nodes ordered by List.Sort with the default
        /// comparer for PWNode, so the order depends on how PWNode compares itself.
        /// </summary>
        public List<PWNode> CurrentlySelectedDeviceNodesSorted
        {
            get
            {
                List<PWNode> sortedList = new List<PWNode>();
                foreach (PWNode curNode in this.CurrentlySelectedDeviceNodes)
                {
                    sortedList.Add(curNode);
                }
                sortedList.Sort();
                return sortedList;
            }
        }
        /// <summary>
        /// Each read walks the whole tree again and returns a fresh list, so later selection
        /// changes are not reflected in a list already returned.
        /// </summary>
        public ArrayList CurrentlySelectedDeviceNodes
        {
            get
            {
                m_CurrentlySelectedDeviceNodes = new ArrayList();
                GetCurrentlySelectedDeviceNodes(ref m_CurrentlySelectedDeviceNodes, m_RootNode);
                return m_CurrentlySelectedDeviceNodes;
            }
        }
        /// <summary>
        /// Depth-first, pre-order walk: a selected device DTM node is added before any of its
        /// descendants, so parents come before children in the result.
        /// </summary>
        private void GetCurrentlySelectedDeviceNodes(ref ArrayList currentlySelectedNodes, PWNode traversableNode)
        {
            if (traversableNode != null)
            {
                if (traversableNode.IsNodeDeviceDTM)
                {
                    if (traversableNode.Selected == true)
                    {
                        currentlySelectedNodes.Add(traversableNode);
                    }
                }
            }
            if (traversableNode.Children != null && traversableNode.Children.Count > 0)
            {
                for (int i = 0; i < traversableNode.Children.Count; i++)
                {
                    this.GetCurrentlySelectedDeviceNodes(ref currentlySelectedNodes, traversableNode.Children[i]);
                }
            }
        }
        #endregion properties

        #region constructor

        /// <summary>
        /// When root is null, a synthetic root is built over every device project node that
        /// supports diagnosis and has no parents; otherwise the given project node becomes the
        /// root.
        /// </summary>
        public Manager(AddinBase addin, IQuaneVelKernel pwbo, IQuaneVelProjectNode root)
        {
            this.m_Addin = addin;
            this.m_PWBO = pwbo;

            if (root == null)
            {
                List<IQuaneVelProjectNode> rootNodes = new List<IQuaneVelProjectNode>();
                foreach (IQuaneVelProjectNode curProjNode in m_PWBO.Project.Collection)
                {
                    if (curProjNode.NodeTyp == QuaneVelEnumProjectNodeTyp.Device)
                    {
                        if (curProjNode is IQuaneVelProjectNodeDiagnosis)
                        {
                            if ((curProjNode.Parents == null) || (curProjNode.Parents.Count < 1))
                            {
                                rootNodes.Add(curProjNode);
                            }
                        }
                    }
                }
                m_RootNode = new PWNode(rootNodes.AsReadOnly());
            }
            else
            {
                m_RootNode = new PWNode(root);
            }

            // The list must exist before CollectProtocols runs, because ProtocolAlreadyAdded reads
            // it for every protocol found.
            this.mCollectedProtocols = new ArrayList();
            CollectProtocols(m_RootNode);

            // NodeStateChanged is hooked only on Device nodes, and that only works once the tree
            // is complete, so this step follows the tree construction.
            RegisterNodeEvents(m_RootNode);
            m_PWBO.Diagnosis.BeforeStartProjectnodeDiagnosisUpdateEvent += new EventHandler<QuaneVelEventProjectNodeArgs>(Diagnosis_BeforeStartProjectnodeDiagnosisUpdateEvent);
            m_PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent += new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);
        }

        /// <summary>
        /// Unsubscribes from the node and diagnosis events before the references are set to null,
        /// because the unsubscription needs both m_RootNode and m_PWBO.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_RootNode != null)
                {
                    UnregisterNodeEvents(m_RootNode);
                }

                if (m_PWBO != null)
                {
                    // Removing a newly created delegate works because delegate equality compares
                    // the target and the method, so this matches the handler added in the
                    // constructor.
                    m_PWBO.Diagnosis.BeforeStartProjectnodeDiagnosisUpdateEvent -= new EventHandler<QuaneVelEventProjectNodeArgs>(Diagnosis_BeforeStartProjectnodeDiagnosisUpdateEvent);
                    m_PWBO.Diagnosis.ProjectNodeDiagnosisUpdateEvent -= new EventHandler<QuaneVelEventDiagnosisDataItemArgs>(Diagnosis_ProjectNodeDiagnosisUpdateEvent);
                }

                if (m_CurrentlySelectedDeviceNodes != null)
                {
                    m_CurrentlySelectedDeviceNodes.Clear();
                }
            }

            // These references are released whether or not disposing is true; only the
            // unsubscription and clearing depend on it.
            m_Addin = null;
            m_PWBO = null;

            m_CurrentlySelectedDeviceNodes = null;

            m_RootNode = null;

            return base.Dispose(disposing);
        }
        #endregion constructor

        #region public methods
        /// <summary>
        /// Recursively clears IsCurrentlyScanned on every device DTM node under parent, parent
        /// included; other node kinds are left unchanged.
        /// </summary>
        public void SetAllNodesIsCurrentlyScannedPropertyToFalse(PWNode parent)
        {
            PWNode t = parent;
            if( t != null ) {
                if( t.IsNodeDeviceDTM ) {
                    t.IsCurrentlyScanned = false;
                }
            }

            foreach( PWNode testNode in parent.Children ) {
                this.SetAllNodesIsCurrentlyScannedPropertyToFalse(testNode);
            }
        }

        /// <summary>
        /// Depth-first search for the PWNode whose ProjectNode is the same reference as
        /// updatedProjectNode; the first match wins and the search stops there.
        /// </summary>
        private PWNode GetNodeToUpdate( PWNode currentNodeToCheck, IQuaneVelProjectNode updatedProjectNode )
        {
            PWNode result = null;
            try {
                PWNode t = currentNodeToCheck;
                if( t != null && t.ProjectNode == updatedProjectNode ) {
                    result = t;
                }
                else if( currentNodeToCheck.Children != null && currentNodeToCheck.Children.Count > 0 ) {
                    foreach( PWNode childNode in currentNodeToCheck.Children ) {
                        result = GetNodeToUpdate( childNode, updatedProjectNode );
                        if( result != null ) {
                            break;
                        }
                    }
                }
            }
            catch( Exception ex ) {
                string msg = "Error in GetNodeToUpdate of class PWDiagnosisDeviceStateManager.BusinessObjects.Manager!";
                PWDebug.ShowError( currentNodeToCheck, msg + Environment.NewLine + ex.ToString() );
                result = null;
            }
            return result;
        }

        /// <summary>
        /// Linear scan comparing Ids, so duplicate protocol objects with the same Id are counted
        /// once; collecting n distinct protocols costs about n²/2 comparisons.
        /// </summary>
        private bool ProtocolAlreadyAdded( QuaneVelProtocol prot )
        {
            bool result = false;
            for( int i = 0; i < mCollectedProtocols.Count; i++ ) {
                QuaneVelProtocol curProt = mCollectedProtocols[ i ] as QuaneVelProtocol;
                // Every entry is cast to QuaneVelProtocol. Only non-null protocols are ever added
                // by CollectProtocols.
                if( curProt.Id == prot.Id ) {
                    result = true;
                    break;
                }

            }
            return result;
        }

        /// <summary>
        /// Depth-first search by node ID that returns the first match in pre-order, or null when no
        /// node in the tree carries the id.
        /// </summary>
        private PWNode GetNodeForID( String id, PWNode t )
        {
            PWNode node = t;
            if( node != null && node.ID == id ) {
                return node;
            }

            if( t.Children != null && t.Children.Count > 0 ) {
                for( int i = 0; i < t.Children.Count; i++ ) {
                    PWNode node2 = GetNodeForID( id, t.Children[ i ] );
                    if( node2 != null ) {
                        return node2;
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// Looks only in the protocols gathered at construction, so a saved id for a protocol no
        /// longer used in the tree yields null.
        /// </summary>
        private QuaneVelProtocol GetProtocolForID( String id )
        {
            QuaneVelProtocol result = null;
            foreach( QuaneVelProtocol prot in mCollectedProtocols ) {
                if( prot.Id == id ) {
                    result = prot;
                    break;
                }
            }
            return result;
        }

        /// <summary>
        /// Each Device node is first deselected and then selected again if any of its used
        /// protocols shares an Id with the list. Example: a node using P1 and P2 with protocols
        /// {P2} ends up selected, and one using only P3 ends up deselected. Non-device nodes keep
        /// their selection, and the walk always continues into children.
        /// </summary>
        public void SelectByProtocol( ArrayList protocols, PWNode node )
        {
            if( protocols == null || node == null ) {
                return;
            }

            if( node.Type == QuaneVelEnumProjectNodeTyp.Device ) {
                ArrayList nodeProts = node.GetUsedProtocols();
                node.Selected = false;
                if( nodeProts != null ) {
                    foreach( QuaneVelProtocol prot1 in nodeProts ) {
                        foreach( QuaneVelProtocol prot2 in protocols ) {
                            if( prot1.Id == prot2.Id ) {
                                node.Selected = true;
                                break;
                            }
                        }
                        // Exits the outer loop too once a match is found, since the inner break
                        // only leaves the inner loop.
                        if( node.Selected == true ) {
                            break;
                        }
                    }
                }
            }

            if( node.Children != null && node.Children.Count > 0 ) {
                foreach( PWNode child in node.Children ) {
                    SelectByProtocol( protocols, child );
                }
            }
        }

        /// <summary>
        /// Sets every Device node in the subtree to INACTIVE; nodes of other types keep their
        /// state.
        /// </summary>
        public void ResetNodeStates( PWNode t )
        {
            if( t != null && t.Type == QuaneVelEnumProjectNodeTyp.Device ) {
                t.NodeState = NodeState.INACTIVE;
            }

            if( t.Children != null && t.Children.Count > 0 ) {
                for( int i = 0; i < t.Children.Count; i++ ) {
                    ResetNodeStates( t.Children[ i ] );
                }
            }
        }

        /// <summary>
        /// Maps the project's diagnosis state onto the priority enum; some names differ, for
        /// example Unknown becomes DiagnosisPassive, OK becomes DiagnosisActive and OutOfService
        /// becomes OutOfSpecification. Any state not listed falls back to NotSupported.
        /// </summary>
        public static DiagnosisStatePriority GetDiagnosisStatePriority( QuaneVelEnumProjectNodeDiagnosisState diagnosisState )
        {
            DiagnosisStatePriority state = DiagnosisStatePriority.NotSupported;

            switch( diagnosisState ) {
                case ( QuaneVelEnumProjectNodeDiagnosisState.NotSupported ):
                    state = DiagnosisStatePriority.NotSupported;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.Unknown ):
                    state = DiagnosisStatePriority.DiagnosisPassive;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.OK ):
                    state = DiagnosisStatePriority.DiagnosisActive;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired ):
                    state = DiagnosisStatePriority.MaintenanceRequired;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.OutOfService ):
                    state = DiagnosisStatePriority.OutOfSpecification;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck ):
                    state = DiagnosisStatePriority.CheckFunction;
                    break;

                case ( QuaneVelEnumProjectNodeDiagnosisState.Failure ):
                    state = DiagnosisStatePriority.Failure;
                    break;

                default:
                    state = DiagnosisStatePriority.NotSupported;
                    break;
            }
            return state;
        }
        #endregion public methods

        #region private methods
        private void RegisterNodeEvents( PWNode t )
        {
            PWNode curNode = t;
            if( curNode != null ) {
                if( curNode.Type == QuaneVelEnumProjectNodeTyp.Device ) {
                    curNode.NodeStateChanged += new EventHandler( PWNode_NodeStateChanged );
                }
            }

            if( t.Children != null && t.Children.Count > 0 ) {
                for( int i = 0; i < t.Children.Count; i++ ) {
                    RegisterNodeEvents( t.Children[ i ] );
                }
            }
        }

        /// <summary>
        /// Unlike RegisterNodeEvents this removes the handler from every node regardless of type;
        /// removing a handler that was never added leaves the event unchanged.
        /// </summary>
        private void UnregisterNodeEvents( PWNode t )
        {
            PWNode curNode = t;
            if( curNode != null ) {
                curNode.NodeStateChanged -= new EventHandler( PWNode_NodeStateChanged );
            }

            if( t.Children.Count > 0 ) {
                for( int i = 0; i < t.Children.Count; i++ ) {
                    UnregisterNodeEvents( t.Children[ i ] );
                }
            }
        }

        /// <summary>
        /// Walks the whole tree in pre-order, adding each non-null protocol whose Id is not yet in
        /// mCollectedProtocols, so the list keeps first-seen order.
        /// </summary>
        private void CollectProtocols( PWNode node )
        {
            if( node == null ) {
                return;
            }
            ArrayList protocols = node.GetUsedProtocols();
            if( protocols != null ) {
                for( int i = 0; i < protocols.Count; i++ ) {
                    QuaneVelProtocol prot = protocols[ i ] as QuaneVelProtocol;
                    if( prot != null ) {
                        if( ProtocolAlreadyAdded( prot ) == false ) {
                            this.mCollectedProtocols.Add( prot );
                        }
                    }
                }
            }

            if( node.Children != null && node.Children.Count > 0 ) {
                for( int i = 0; i < node.Children.Count; i++ ) {
                    CollectProtocols( node.Children[ i ] );
                }
            }
        }

        /// <summary>
        /// Forwards only Device nodes; the refresh is dropped when no DoRefreshEvent subscriber is
        /// set.
        /// </summary>
        private void RefreshGUI( PWNode n, bool isCalledByDiagnosisUpdateEvent )
        {
            if( n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device ) {
                if( DoRefreshEvent != null ) {
                    DoRefreshEvent( n, isCalledByDiagnosisUpdateEvent );
                }
            }
        }
        #endregion private methods

        public delegate void BeforeStartDiagnosisUpdateDelegate( object sender, PWNode node );
        public event BeforeStartDiagnosisUpdateDelegate BeforeStartDiagnosisUpdateEvent;


        /// <summary>
        /// When the tree has no root project node, the XML goes into the add-in's persistent data
        /// item; otherwise it is stored on the root project node under the id from
        /// clsGuid.GetGuid(false).
        /// </summary>
        public void SavePersistentData()
        {
            if( m_RootNode == null || m_RootNode.ProjectNode == null ) {
                IQuaneVelPersistentDataItem item = m_Addin.PersistentDataItem;
                if( item != null ) {
                    item.Value = GeneratePersistentData();
                }
            }
            else {
                if( m_RootNode.ProjectNode != null ) {
                    // Begin is followed at once by End, so the save finishes before the method
                    // returns; an exception from EndSetPersistentData is caught and ignored.
                    IAsyncResult result = m_RootNode.ProjectNode.BeginSetPersistentData( clsGuid.GetGuid( false ), m_Addin, GeneratePersistentData(), null, null );
                    if( result != null ) {
                        try {
                            m_RootNode.ProjectNode.EndSetPersistentData( result );
                        }
                        catch { }
                    }
                }
            }
        }

        /// <summary>
        /// Reads from the same place SavePersistentData writes to, chosen by the same root test,
        /// and returns true only when non-empty data was found and applied.
        /// </summary>
        public bool LoadPersistentData()
        {
            bool result = false;
            string data = "";
            if( m_RootNode == null || m_RootNode.ProjectNode == null ) {
                IQuaneVelPersistentDataItem item = m_Addin.PersistentDataItem;
                if( item != null ) {
                    // The "as string" cast leaves data null when the stored value is not a string,
                    // which the IsNullOrEmpty test below treats as no data.
                    data = item.Value as string;
                }
            }
            else {
                if( m_RootNode.ProjectNode != null ) {
                    IAsyncResult asyncResult = m_RootNode.ProjectNode.BeginGetPersistentData( clsGuid.GetGuid( false ), m_Addin, null, null );
                    if( asyncResult != null ) {
                        try {
                            data = m_RootNode.ProjectNode.EndGetPersistentData( asyncResult );
                        }
                        catch { }
                    }
                }
            }
            if( string.IsNullOrEmpty( data ) == false ) {
                RestoreSelection( data );
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Sets Selected on every device DTM node in the subtree and never clears a selection.
        /// </summary>
        private void SelectNodeAndItsChilds( PWNode n )
        {
            PWNode node = n;
            if( node != null ) {
                if( node.IsNodeDeviceDTM ) {
                    node.Selected = true;
                }
            }

            foreach( PWNode childNode in n.Children ) {
                SelectNodeAndItsChilds( childNode );
            }
        }

        /// <summary>
        /// Protocols are restored before nodes. Both XPath queries use "//", so Protocol and Node
        /// elements are found at any depth, and each must carry an id attribute. Restoring only
        /// selects matching nodes and never deselects others.
        /// </summary>
        private void RestoreSelection( string xmldata )
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;
            doc.LoadXml( xmldata );
            XmlNodeList selectedProtocols = doc.SelectNodes( "//Protocol" );
            XmlNodeList selectedNodes = doc.SelectNodes( "//Node" );

            if( selectedProtocols.Count > 0 ) {
                foreach( XmlNode curSelProt in selectedProtocols ) {
                    string data = curSelProt.Attributes[ "id" ].Value;
                    ReselectProtocol( data );
                }
            }
            if( selectedNodes.Count > 0 ) {
                foreach( XmlNode curSelNode in selectedNodes ) {
                    string data = curSelNode.Attributes[ "id" ].Value;
                    ReselectNode( data );
                }
            }
        }

        /// <summary>
        /// Saved ids that no longer match a collected protocol are skipped without notice.
        /// </summary>
        private void ReselectProtocol( String id )
        {
            QuaneVelProtocol prot = GetProtocolForID( id );
            if( prot != null ) {
                if( ReselectProtocolEvent != null ) {
                    ReselectProtocolEvent( prot );
                }
            }
        }

        /// <summary>
        /// A saved node id that is not found in the current tree is ignored.
        /// </summary>
        private void ReselectNode( String id )
        {
            PWNode node = GetNodeForID( id, m_RootNode );
            if( node != null ) {
                node.Selected = true;
            }
        }

        /// <summary>
        /// Builds the XML by string concatenation. Example: selected protocol "A" and selected node
        /// "N1" give &lt;?xml
        /// version="1.0"?&gt;&lt;PersistentData&gt;&lt;SelectedProtocols&gt;&lt;Protocol
        /// id="A"/&gt;&lt;/SelectedProtocols&gt;&lt;SelectedNodes&gt;&lt;Node
        /// id="N1"/&gt;&lt;/SelectedNodes&gt;&lt;/PersistentData&gt;, which RestoreSelection reads
        /// back.
        /// </summary>
        private String GeneratePersistentData()
        {
            string result = "<?xml version=\"1.0\"?>" + "<PersistentData>";
            result += AddSelectedProtocols();
            result += AddSelectedNodes();
            result += "</PersistentData>";
            return result;
        }

        /// <summary>
        /// Writes nothing between the tags when mSelectedProtocols is null, so an empty
        /// SelectedProtocols element is still produced.
        /// </summary>
        private String AddSelectedProtocols()
        {
            string result = "<SelectedProtocols>";
            if( mSelectedProtocols != null ) {
                foreach( QuaneVelProtocol curProt in mSelectedProtocols ) {
                    result += String.Format( "<Protocol id=\"{0}\"/>", curProt.Id );
                }
            }
            result += "</SelectedProtocols>";
            return result;
        }
        /// <summary>
        /// Collects one Node element for each selected device node in pre-order and joins them in
        /// that order.
        /// </summary>
        private String AddSelectedNodes()
        {
            string result = "<SelectedNodes>";

            ArrayList list = new ArrayList();
            NodeEntries( list, m_RootNode );
            foreach( string curEntry in list ) {
                result += curEntry;
            }

            result += "</SelectedNodes>";
            return result;
        }

        /// <summary>
        /// A node is written only if it is a Device, is selected and its ID still resolves in the
        /// project, so nodes removed from the project are not saved.
        /// </summary>
        private void NodeEntries( ArrayList list, PWNode t )
        {
            PWNode node = t;
            if( node != null ) {
                if( IsProjectNodeAlive( node ) == true ) {
                    if( node.Type == QuaneVelEnumProjectNodeTyp.Device ) {
                        if( node.Selected ) {
                            list.Add( String.Format( "<Node id=\"{0}\"/>", node.ID ) );
                        }
                    }
                }
            }

            if( t != null ) {
                if( t.Children != null && t.Children.Count > 0 ) {
                    for( int i = 0; i < t.Children.Count; i++ ) {
                        NodeEntries( list, t.Children[ i ] );
                    }
                }
            }
        }

        /// <summary>
        /// Treats a node as alive while the project can still look it up by ID.
        /// </summary>
        private bool IsProjectNodeAlive( PWNode n )
        {
            return n != null && m_PWBO.Project.GetProjectNode( n.ID ) != null;
        }

        /// <summary>
        /// Resolves the id to a project node and searches the tree below the root; the root itself
        /// is never compared, and an unknown id gives null.
        /// </summary>
        public PWNode GetNode( string projectNodeId )
        {
            IQuaneVelProjectNode projecttNode = m_PWBO.Project.GetProjectNode( projectNodeId );
            return this.FindNode( projecttNode, m_RootNode.Children );
        }

        /// <summary>
        /// Matches by Id rather than by reference and searches depth-first, stopping at the first
        /// match in pre-order.
        /// </summary>
        private PWNode FindNode(IQuaneVelProjectNode projectNodeToFind, ReadOnlyCollection<PWNode> nodes )
        {
            PWNode n = null;
            if( projectNodeToFind != null && nodes != null && nodes.Count > 0) {
                foreach( PWNode curNode in nodes )
                {
                    PWNode t = curNode;
                    if( t != null && projectNodeToFind.Id == t.ID ) {
                        n = t;
                    }
                    else {
                        n = FindNode( projectNodeToFind, curNode.Children );
                    }

                    if( n != null ) {
                        break;
                    }
                }
            }

            return n;
        }

        /// <summary>
        /// Selects every device DTM node in the whole tree, starting at the root.
        /// </summary>
        public void SelectAllNodes()
        {
            this.SelectNodeAndItsChilds( m_RootNode );
        }

        /// <summary>
        /// Handler for NodeStateChanged on device nodes; it passes false so subscribers can tell it
        /// apart from a diagnosis update.
        /// </summary>
        private void PWNode_NodeStateChanged( object sender, EventArgs e )
        {
            PWNode sendingNode = sender as PWNode;
            if( sendingNode != null ) {
                RefreshGUI( sendingNode, false );
            }
        }

        /// <summary>
        /// Raised by the project for a diagnosis data item; the item's node is looked up in this
        /// tree, and nodes outside the tree are ignored.
        /// </summary>
        private void Diagnosis_ProjectNodeDiagnosisUpdateEvent( object sender, PWID.EventArgs.QuaneVelEventDiagnosisDataItemArgs e )
        {
            PWDebug.TraceIn();
            IQuaneVelProjectNode curProjNode = e.DataItem.Node;
            PWNode curNode = this.GetNodeToUpdate( this.m_RootNode, curProjNode );
            if( curNode != null ) {
                RefreshGUI( curNode, true );
            }
            PWDebug.TraceOut();
        }

        /// <summary>
        /// Relays the project's before-update notification as BeforeStartDiagnosisUpdateEvent with
        /// this manager as sender, only for nodes that belong to this tree.
        /// </summary>
        private void Diagnosis_BeforeStartProjectnodeDiagnosisUpdateEvent( object sender, QuaneVelEventProjectNodeArgs e )
        {
            PWDebug.TraceIn();
            PWNode curNode = this.GetNodeToUpdate( this.m_RootNode, e.ProjectNode );
            if( curNode != null ) {
                if( BeforeStartDiagnosisUpdateEvent != null ) {
                    BeforeStartDiagnosisUpdateEvent( this, curNode );
                }
            }
            PWDebug.TraceOut();
        }
    }

}
