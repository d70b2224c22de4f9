using System;
using System.Text;
using System.Collections;
using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Interfaces.NodeItemInformationCapabilities;
using PWID.Enumerations;
using PWID.EventArgs;
using C1.Win.C1FlexGrid;
using System.Collections.Generic;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    /// <summary>
    /// The baseclass for all nodefunctions.
    /// Knows how to handle all projectnodes(including implicitly connected ones) of a given tree in an abstract way.
    /// Shields children out!
    /// </summary>
    public abstract class NodeFunction : clsPWBase {
        /// <summary>
        /// Descripes which callback is fired.
        /// </summary>
        public delegate void NodeFunctionFinishedEventHandler(NodeFunction nF);

        #region class members
        /// <summary>
        /// Drives both the per-node steps and callback filtering: each async callback acts only
        /// while this still equals its own action, so a late callback from an earlier step is
        /// ignored.
        /// </summary>
        private ACTIONSTATE m_ActionState;	//describes the state within the async pattern

        /// <summary>
        /// Each handle stays set while its operation may still be running, so CancelAction knows
        /// what can be cancelled; the matching callback clears it.
        /// </summary>
        private IAsyncResult m_ConnectResult;
        private IAsyncResult m_DisconnectResult;
        private IAsyncResult m_DownloadResult;
        private IAsyncResult m_UploadResult;

        private IQuaneVelUIKernel m_PWUIKernel;

        /// <summary>
        /// IDs of nodes (and all their ancestors) whose message boxes are suppressed for the
        /// current run; filled only under the CONTINUE error policy.
        /// </summary>
        private List<string> m_PrivateDialogsDisabledNodes;

        private string mErrorNameString = "NodeFunctionErrorText";
        private string mDefErrMsg = "{0} failed on DTM: {1}";
        private string mLocalizedErrMsg = "";
        #endregion

        #region protected

        /// <summary>
        /// Projectobject given via constructor from SEGGUI.
        /// </summary>
        protected IQuaneVelProject m_PWProject;

        /// <summary>
        /// Contains all nodes of users selection.
        /// </summary>
        protected ArrayList NodeList;

        /// <summary>
        /// Methodpointer to callback, function that inherits this base class can register to.
        /// </summary>
        public NodeFunctionFinishedEventHandler NodeFunctionFinishedEvent;

        /// <summary>
        /// Inherited function can follow this handle.
        /// </summary>
        protected bool mAbort;


        /// <summary>
        /// Holds current Node information for Abort.
        /// </summary>
        protected UpDownNode ExecutedNode;


        /// <summary>
        /// Describes the DeviceUseCase that is to be used for this function.
        /// </summary>
        protected abstract QuaneVelEnumDeviceUseCase UseCase { get; }
        /// <summary>
        /// List of online(button)states that are not applicable for the corresponding nodefunction.
        /// </summary>
        protected abstract ArrayList ForbiddenOnlineStates { get; }

        /// <summary>
        /// Contains the actual statementblock these derived classes specialise. Executes only on children!
        /// </summary>
        /// <param name="node"></param>
        /// <param name="flag"></param>
        /// <returns></returns>
        protected abstract bool InnerExecFunction(UpDownNode node, bool flag);
        /// <summary>
        /// Passed as the "childs" argument to InnerExecFunction; every shown subclass returns
        /// false, so nodes are handled one at a time rather than with their children.
        /// </summary>
        protected abstract bool FlagParam { get; }

        /// <summary>
        /// Filled during traversal and drained one node per callback in
        /// DisconnectImplicitlyConnectedNode, so order is first-collected, first-disconnected.
        /// </summary>
        private List<UpDownNode> mNodesToDisconnect = new List<UpDownNode>();//list of implicitly connected nodes that are to disconnect
        #endregion

        #region PrivateMethods

        /// <summary>
        /// Default Constructor.
        /// </summary>
        public NodeFunction(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) {
            m_PWProject = proj;

            m_PWUIKernel = uikernel;
            // Subscribed here and removed in Dispose; without the removal the kernel would keep
            // this instance alive and keep calling it.
            m_PWUIKernel.ShowMessageBoxValidEvent += new EventHandler<QuaneVelEventShowMessageBoxValidArgs>(PWUIKernel_ShowMessageBoxValidEvent);
            m_PrivateDialogsDisabledNodes = new List<string>();
            // Format string with {0} = function name and {1} = node name, used by ProcessNextNode
            // when logging a failed node.
            mLocalizedErrMsg = GlobalVariables.MainLanguage.GetString("NodeFunction", mErrorNameString, mDefErrMsg);
        }

        /// <summary>
        /// Method to dispose unmanaged resources.
        /// </summary>
        /// <param name="disposing">True if managed resources should be disposed; otherwise, false.</param>
        protected override bool Dispose(bool disposing) {
            if (disposing) {
                // dispose managed resources
                if (m_PWUIKernel != null) {
                    m_PWUIKernel.ShowMessageBoxValidEvent -= new EventHandler<QuaneVelEventShowMessageBoxValidArgs>(PWUIKernel_ShowMessageBoxValidEvent);
                }
                if (m_PrivateDialogsDisabledNodes != null) {
                    m_PrivateDialogsDisabledNodes.Clear();
                }
            }
            // These fields are cleared even when disposing is false, so the instance cannot be
            // reused after Dispose.
            m_PWUIKernel = null;
            m_PWProject = null;
            m_PrivateDialogsDisabledNodes = null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// For DebugOutput.
        /// </summary>
        public virtual String Name {
            get { return "NodeFunctions Baseclass"; }
        }

        /// <summary>
        /// Gets actual statefunction in progress.
        /// </summary>
        public ACTIONSTATE ActionState {
            get { return m_ActionState; }
        }

        /// <summary>
        /// Disconnects the topmost implicitly connected ancestor if one exists, otherwise the node
        /// itself; the callback state still carries the node's own ID so ExecutedFunctionReturned
        /// can match it.
        /// </summary>
        public bool DisconnectNode(UpDownNode node) {
            m_ActionState = ACTIONSTATE.DISCONNECT;
            LogStateOfNodeFunction();
            string id = node.ID;
            // Has a side effect: the found parent's IsImplicitlyConnected flag is cleared, so it
            // is not picked up again later.
            UpDownNode parent = GetImplicitlyConnectedParent(node);
            if (parent != null) {
                id = parent.ID;
            }
            PWDebug.ShowData(null, 0, String.Format("UpDownloadManager: Start DISCONNECTING node id={0}", id));
            // Returns false when the project refuses to start the operation; Execute then treats
            // the node as failed, since no callback will arrive.
            return (null != (m_DisconnectResult = m_PWProject.BeginDisconnectNode(clsGuid.GetGuid(false), id, false, new AsyncCallback(ProjectNode_DisconnectCallback), node.ID)));//execute BeginFunction
        }

        /// <summary>
        /// Returns first implicitly connected node seen as parent upwards from endnode.
        /// </summary>
        /// <param name="node"></param>
        /// <returns></returns>
        private UpDownNode GetImplicitlyConnectedParent(UpDownNode node) {
            UpDownNode parent = null;
            // Recursing first makes the highest qualifying ancestor win; e.g. with root R and
            // device D both implicitly connected, R is returned, not D.
            if (node != null && node.Parent != null) {//not for the endnode itself but from parents on
                parent = GetImplicitlyConnectedParent(node.Parent);
            }

            if (parent == null && node != null && node.Type == QuaneVelEnumProjectNodeTyp.Device && node.IsImplicitlyConnected) {//note wether this node-method is a child or parent node itself
                parent = node;
                parent.IsImplicitlyConnected = false;
            }

            return parent;
        }

        public bool ConnectNode(string id, bool childs) {
            m_ActionState = ACTIONSTATE.CONNECT;
            LogStateOfNodeFunction();
            PWDebug.ShowData(null, 0, String.Format("UpDownloadManager: Start CONNECTING node id={0}", id));
            return (null != (m_ConnectResult = m_PWProject.BeginConnectNode(clsGuid.GetGuid(false), id, childs, false, new AsyncCallback(ProjectNode_ConnectCallback), id)));
        }

        public bool DownloadNode(string id, bool childs) {
            m_ActionState = ACTIONSTATE.DOWNLOAD;
            LogStateOfNodeFunction();
            PWDebug.ShowData(null, 0, String.Format("UpDownloadManager: Start DOWNLOADING node id={0}", id));
            return (null != (m_DownloadResult = m_PWProject.BeginDownloadNode(clsGuid.GetGuid(false), id, childs, false, new AsyncCallback(ProjectNode_DownloadCallback), id)));
        }

        public bool UploadNode(string id, bool childs) {
            m_ActionState = ACTIONSTATE.UPLOAD;
            LogStateOfNodeFunction();
            PWDebug.ShowData(null, 0, String.Format("UpDownloadManager: Start UPLOADING node id={0}", id));
            return (null != (m_UploadResult = m_PWProject.BeginUploadNode(clsGuid.GetGuid(false), id, childs, false, new AsyncCallback(ProjectNode_UploadCallback), id)));
        }

        /// <summary>
        /// Subclasses with several steps per node return false until their last step, so
        /// ExecutedFunctionReturned calls Execute again on the same node instead of moving on.
        /// </summary>
        public virtual bool ActionFinished {get {return true;}} //currently always "true"

        /// <summary>
        /// Resets state, flattens the selected device nodes in pre-order into NodeList and starts
        /// the first; with no selected devices nothing runs and no finished event is raised.
        /// </summary>
        public virtual void Run(Traversable rootnode) {
            ResetClassVariables();
            TraverseTree(rootnode);//create NodeList

            if (NodeList.Count > 0) {
                UpDownNode node = NodeList[0] as UpDownNode;
                m_ActionState = ACTIONSTATE.START;
                LogStateOfNodeFunction();
                Execute(node);//start with root node
            }
        }

        public void ResetClassVariables() {
            mAbort = false;
            NodeList = new ArrayList();
            // Clears suppression left from an earlier run, so dialogs are suppressed only for
            // nodes of this run.
            m_PrivateDialogsDisabledNodes.Clear();
            mNodesToDisconnect.Clear();
        }

        /// <summary>
        /// Enumerates tree.
        /// </summary>
        /// <param name="t"></param>
        protected void TraverseTree(Traversable t) {

            //node condition:
            UpDownNode n = t as UpDownNode;

            // Only selected device nodes are queued, but the recursion below still walks every
            // child, so selected devices under unselected parents are found.
            if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device && n.Selected) {//only device nodes for consideration now

                // Kept so the state before the run can be compared later; the node's OnlineState
                // changes as the run proceeds.
                n.InitialOnlineState = n.OnlineState;

                if (GlobalVariables.ErrorBehaviour == ErrorBehaviourEnum.CONTINUE) {
                    DisablePrivateDialogs(n);//dialogs that the user might get are to be suppressed due to "do not abort"-policy
                }

                CollectNodesToDisconnect(n);

                NodeList.Add(n);//only these nodes can contain children, see NodeInformation.nodetyp
            }

            if (t.Childs != null) {
                foreach(Traversable item in t.Childs) {
                    // Direct cast: any child that is not an UpDownNode throws here.
                    UpDownNode child = (UpDownNode)item;
                    TraverseTree(child);
                }
            }
        }

        /// <summary>
        /// Ancestors go first so that, when draining, implicitly connected parents come before this
        /// node.
        /// </summary>
        protected virtual void CollectNodesToDisconnect(UpDownNode n) {//all implicitly connected parents are to be disconnected as well, accumulate here

            HandleImplicitlyConnectedParent(n.Parent);

            //Don't disconnect a node that was:
            if (n.OnlineState != QuaneVelEnumNodeOnlineState.Online && n.OnlineState != QuaneVelEnumNodeOnlineState.Connected) {
                if (!mNodesToDisconnect.Contains(n)) {
                    mNodesToDisconnect.Add(n);
                }
            }
        }//method

        private void DisablePrivateDialogs(UpDownNode node) {
            if (node != null) {

                if (!m_PrivateDialogsDisabledNodes.Contains(node.ID)) {
                    m_PrivateDialogsDisabledNodes.Add(node.ID);//section related nodes are considered to be parents to that drawn nodes, so they can have an unsuspected dialog event
                }

                if (node.Parent != null) {
                    DisablePrivateDialogs(node.Parent);
                }
            }
        }

        /// <summary>
        /// Inherited (e.g. by Connect/Disconnect) handling of parent nodes.
        /// </summary>
        /// <param name="node"></param>
        protected virtual void HandleImplicitlyConnectedParent(UpDownNode node) {

            // Recurses to the root first, so ancestors are marked and queued top-down.
            if (node != null && node.Parent != null) {
                HandleImplicitlyConnectedParent(node.Parent);
            }

            if (IsImplicitConnectRequired(node)) {

                node.IsImplicitlyConnected = true;
                if (!mNodesToDisconnect.Contains(node)) {
                    mNodesToDisconnect.Add(node);//all parent nodes that are not part of the "real" NodeList can have childs
                }
            }
        }

        private bool IsImplicitConnectRequired(UpDownNode node) {
            // Only an unselected device that is currently offline but connectable counts as
            // implicitly connected; selected nodes are handled through NodeList.
            return  node != null && node.Type == QuaneVelEnumProjectNodeTyp.Device && !node.Selected && node.OnlineState == QuaneVelEnumNodeOnlineState.Offline;
        }

        /// <summary>
        /// Either an async Begin call starts and its callback continues the chain, or
        /// ProcessNextNode is called here; if mAbort is set nothing happens and no finished event
        /// is raised.
        /// </summary>
        protected virtual void Execute(UpDownNode node) {
            if (!mAbort) {
                if (node.UseCaseSupported(this.UseCase)) {
                    bool execResult = false;

                    if (PreExecution(node)) { ////execute BeginFunction
                        ExecutedNode = node;
                        execResult = InnerExecFunction(node, FlagParam); 
                    }
                    // Runs even when PreExecution rejected the node, so overrides must cope with a
                    // node that was never started.
                    PostExecution(node);

                    // A false result means no callback will come, so the node is advanced here as
                    // a failure; a forbidden online state therefore also counts as an error.
                    if (!execResult) { //cover case that automatic callback fails to deliver correct return value --> this implicitly states no callback was fired
                        PWDebug.ShowData(null, 2, String.Format("UpDownloadManager: ...failed to start action for node id={0}.", node.ID));
                        ProcessNextNode(node, execResult);
                    }
                } else {
                    // Nodes without the use case count as success so the chain goes on; the upload
                    // and download subclasses then mark them NOT_SUPPORTED.
                    ProcessNextNode(node, true);
                }
            }
        }

        protected virtual void SetNotSupportedWhenUpOrDownloadIsExecuted(UpDownNode node) { 
        
        }

        private void ExecutedFunctionReturned(string id, bool success) {

            UpDownNode node = ExecutedNode;
            // Ignores results for a node that is being aborted; with no node in progress the call
            // goes to CompleteFinishProcessIfNotAlreadyDone.
            if (node != null && node.NodeState != NodeState.ABORT_STARTED && node.NodeState != NodeState.ABORTED) {

                // A failure reported for a child of the current node also ends the current node,
                // since its children fail along with it.
                bool isNodeReturned = node.ID.Equals(id) || (!success && node.IsParentOfNode(id));//parent node

                if (isNodeReturned) {
                    // Cleared before going on so that a second callback for the same ID is
                    // ignored.
                    ExecutedNode = null; //reset variable

                    bool isFinsished = true;

                    if (success) {
                        isFinsished = ActionFinished;
                    }

                    if (isFinsished) {
                        ProcessNextNode(node, success);
                    } else {
                        Execute(node);
                    }
                } 
            } else {
                CompleteFinishProcessIfNotAlreadyDone(success);
            }
        }

        /// <summary>
        /// Depends on the current handled node. If the given id marks a parent node (CircleFunction) and is unsuccessful
        /// all childnodes of this parent node are also not successful.
        /// So ExecutedFunctionReturned method will never be executed.
        /// </summary>
        /// <param name="id"></param>
        /// <param name="success"></param>
        /// <returns></returns>
        private bool IsErrorOccurredOnParent(string id, bool success) {
            // Throws a NullReferenceException if ExecutedNode is null.
            return !success && ExecutedNode.IsParentOfNode(id);
        }

        protected virtual void CompleteFinishProcessIfNotAlreadyDone(bool success) { 
            //do nothing
        }

        protected virtual void PostExecution(UpDownNode node) {
            //Empty method --> overrided in Upload/Download NodeFunction
        }

        private bool PreExecution(UpDownNode n) {
            if (n.UseCaseSupported(this.UseCase) && !NodeStateForbiddenCheck(n)) {
                n.NodeState = NodeState.ACTIVE;
                return true;
            }
            return false;
        }

        protected bool NodeStateForbiddenCheck(UpDownNode n) {
            // The list is rebuilt on each get, so each check allocates a new ArrayList.
            foreach (QuaneVelEnumNodeOnlineState state in this.ForbiddenOnlineStates) {
                if (n.OnlineState == state) {
                    return true; //circle alert currently black color! === forbidden --> don't proceed
                }
            }
            return false;
        }

        /// <summary>
        /// Advances the chain. The node is removed from NodeList whether it succeeded or not, so
        /// every node runs at most once per Run.
        /// </summary>
        protected void ProcessNextNode(UpDownNode n, bool success) {

            if(NodeList.Contains(n)) {
                NodeList.Remove(n);//remove node anyway
            }

            if (!success) {

                n.NodeState = NodeState.ERROR;
                //Add element to PWErrorLog
                AddToPWErrorLog(n, String.Format(mLocalizedErrMsg, this.Name, n.Name));//here, only complete error in description. No special error handling yet!!!

                // Under ABORT, or any unknown policy, the first failure stops the run and only the
                // disconnect-and-finish tail runs.
                if (!DoContinueOnError(n)) {
                    mAbort = true;
                    //Disconnect all temporarily connected
                    DisconnectImplicitlyConnectedNodesAndFinish();
                    return;                //CONTINUE on user wish, not on any children error point of view
                }
            } else { //set success node state
                SetNodeStateToSuccessOrToNotSupported(n);
            }//if not successful

            if (!mAbort && NodeList.Count > 0) {
                // Always takes the head of the queue; removing the finished node above is what
                // moves the queue forward.
                UpDownNode node = NodeList.ToArray()[0] as UpDownNode;
                m_ActionState = ACTIONSTATE.START;
                // Resets the state to START so multi-step subclasses begin the new node at their
                // first step.
                LogStateOfNodeFunction();//Current state has to be known (num of tasks must be decremented)

                Execute(node);//same NodeFunction initiation on stack as StartNodeFunction
            } else {
                DisconnectImplicitlyConnectedNodesAndFinish();
            }
        }

        protected void SetNodeStateToSuccessOrToNotSupported(UpDownNode n) {
            if (n.UseCaseSupported(this.UseCase)) {
                n.NodeState = NodeState.SUCCESS;//after execution for each Node
            } else {
                SetNotSupportedWhenUpOrDownloadIsExecuted(n);
            }
        }

        protected virtual void DisconnectImplicitlyConnectedNodesAndFinish() {
            m_ActionState = ACTIONSTATE.DISCONNECT_IMPLICITLY_CONNECTED_NODES;
            LogStateOfNodeFunction();

            // Disconnects one node at a time: each disconnect callback calls this method again
            // until the list is empty, and only then is Finish reached.
            bool started = DisconnectImplicitlyConnectedNode();
            if (!started) {//nothing to disconnect, 'cause never connected before or Connect function itself (may be or a circle)
                PWDebug.ShowData(null, 2, "UpDownloadManager: Finished DISCONNECTING all implicitly connected nodes.");
                Finish();//finished
            }
        }

        protected void LogStateOfNodeFunction() {
            PWDebug.ShowData(null, 2, "UpDownloadManager: New state of current function = " + m_ActionState.ToString() + ".");
        }

        /// <summary>
        /// Finishs the actual task and raises fastfix event.
        /// </summary>
        protected void Finish() {//used only as abort point sending, NodeFunctionFinishedEvent.Invoke() when no more stack items
            // Dialogs are enabled again before listeners hear about the end, so follow-up actions
            // are not suppressed.
            EnablePrivateDialogs();
            RaiseNodeFunctionFinishedEevent();
            PWDebug.ShowData(null, 2, "UpDownloadManager: Finished all.");
        }

        protected void RaiseNodeFunctionFinishedEevent() {
            if (NodeFunctionFinishedEvent != null) {
                NodeFunctionFinishedEvent.Invoke(this);
            }
        }

        private bool DisconnectImplicitlyConnectedNode() {
            bool started = false;
            if (mNodesToDisconnect != null && mNodesToDisconnect.Count > 0) {//consider real NodeList for Connect/Upload and all the nodes gathered for Disconnect/Download

                // Removed before disconnecting so the recursion below and the re-entering callback
                // can never take the same node twice.
                UpDownNode n = mNodesToDisconnect[0];//first remove, then disconnect!
                mNodesToDisconnect.Remove(n);

                // Nodes that are already offline are skipped but still taken off the list.
                if(n.OnlineState == QuaneVelEnumNodeOnlineState.Online || n.OnlineState == QuaneVelEnumNodeOnlineState.Connected) { //only disconnect if actually connected before
                    PWDebug.ShowData(null, 2, String.Format("UpDownloadManager: Start DISCONNECTING implicitly connected node id={0}.", n.ID));
                    started = (null != m_PWProject.BeginDisconnectNode(clsGuid.GetGuid(false), n.ID, false, new AsyncCallback(ProjectNode_DisconnectImplicitConnectedNodeCallback), n.ID));//disconnect all temporarily connected nodes
                }

                if (!started) {//can happen for circles e.g.
                    PWDebug.ShowData(null, 2, String.Format("UpDownloadManager: Not started(not neccessary) DISCONNECTING implicitly connected node id={0}.", n.ID));
                    // Recursion depth grows with the number of queued nodes that need no
                    // disconnect.
                    started = DisconnectImplicitlyConnectedNode();//if the current node cannot be disconnected try the next
                }
            }
            return started;
        }

        private void EnablePrivateDialogs() {
            m_PrivateDialogsDisabledNodes.Clear();
        }

        /// <summary>
        /// The "Help, there is too much time left" answer of the user.
        /// </summary>
        public virtual void Abort() {
            mAbort = true;
            //see descendants
        }

        private bool DoContinueOnError(UpDownNode n) {
            // Anything other than CONTINUE aborts.
            switch (GlobalVariables.ErrorBehaviour) {
                case ErrorBehaviourEnum.ABORT:
                    return false;
                case ErrorBehaviourEnum.CONTINUE:
                    return true;
                default:
                    return false;
            }
        }

        private void AddToPWErrorLog(IQuaneVelDescriptor pwDesc, string description) {
            // Asynchronous add; the result is not awaited or checked.
            GlobalVariables.PWErrorHandler.BeginAdd(clsGuid.GetGuid(false), pwDesc, description, null, null);//asynchronous
        }

        private void LogFunctionCallbackResult(string action, string id, bool success) {
            PWDebug.ShowData(0, String.Format("UpDownloadManager: Finished {0} node id={1} with success={2}.", action, id, success));
        }

        #endregion

        #region Delegates
        /// <summary>
        /// Forces app to disconnect the nodeframe image if node is physically disconnected.
        /// </summary>
        /// <param name="ar"></param>
        private void ProjectNode_ConnectCallback(IAsyncResult ar) {//only on connect, when finished
            // Filters out callbacks that arrive after the state moved to another action, for
            // example after cancellation.
            if (m_ActionState == ACTIONSTATE.CONNECT) {
                string id = ar.AsyncState as string;
                bool success = false;
                m_ConnectResult = null;//reset workaround 13.04.07

                // Any exception from the End call is turned into failure, so the chain always
                // continues through ExecutedFunctionReturned.
                try {
                    success = m_PWProject.EndConnectNode(ar);
                } catch { }

                LogFunctionCallbackResult("CONNECTING", id, success);

                ExecutedFunctionReturned(id, success);
            }//if action...
        }

        /// <summary>
        /// NodeFunction to "restart" after implicitly connected nodes are disconnected(because no callback exists).
        /// </summary>
        /// <param name="ar"></param>
        private void ProjectNode_DisconnectImplicitConnectedNodeCallback(IAsyncResult ar) {
            //all prior temporarily connected nodes are now disconnected

            DisconnectImplicitlyConnectedNodesAndFinish();
        }

        /// <summary>
        /// NofInIOs update is done when connect callback of child nodes occured.
        /// </summary>
        /// <param name="ar"></param>
        private void ProjectNode_DisconnectCallback(IAsyncResult ar) {//only on disconnect, when finished
            if (m_ActionState == ACTIONSTATE.DISCONNECT) {
                string id = ar.AsyncState as string;
                bool success = false;
                m_DisconnectResult = null;//reset workaround 13.04.07

                try {
                    success = m_PWProject.EndDisconnectNode(ar);
                } catch { }

                LogFunctionCallbackResult("DISCONNECTING", id, success);

                ExecutedFunctionReturned(id, success);
            }//if action...
        }

        private void ProjectNode_UploadCallback(IAsyncResult ar) {//only on uploade, when finished
            if (m_ActionState == ACTIONSTATE.UPLOAD) {
                string id = ar.AsyncState as string;
                bool success = false;
                m_UploadResult = null;//reset workaround 13.04.07

                try {
                    success = m_PWProject.EndUploadNode(ar);
                } catch { }

                LogFunctionCallbackResult("UPLOADING", id, success);

                ExecutedFunctionReturned(id, success);
            }//if action...
        }

        private void ProjectNode_DownloadCallback(IAsyncResult ar) {//only on download, when finished
            if (m_ActionState == ACTIONSTATE.DOWNLOAD) {
                string id = ar.AsyncState as string;
                bool success = false;
                m_DownloadResult = null;//reset workaround 13.04.07

                try {
                    success = m_PWProject.EndDownloadNode(ar);
                } catch { }

                LogFunctionCallbackResult("DOWNLOADING", id, success);

                ExecutedFunctionReturned(id, success);
            }//if action...
        }

        /// <summary>
        /// Tries connect, disconnect, upload and download in turn and stops at the first cancel
        /// that fails; a handle is cleared only when its cancel succeeded. With no pending
        /// operation it returns true.
        /// </summary>
        protected bool CancelAction() {//tryCancel
            bool success = true;
            IAsyncResult resulter = null;

            //this will finish with success == false (exception) and one of the above callbacks
            if (success) {
                resulter = m_ConnectResult;//local var to cover the check
                if (resulter != null) {
                    success = m_PWProject.CancelConnect(resulter);
                    if (success) {
                        m_ConnectResult = null;
                    }//success
                }//resulter
            }
            if (success) {
                resulter = m_DisconnectResult;//local var to cover the check
                if (resulter != null) {
                    success = m_PWProject.CancelDisconnect(resulter);
                    if (success) {
                        m_DisconnectResult = null;
                    }//success
                }//resulter
            }
            if (success) {
                resulter = m_UploadResult;//local var to cover the check
                if (resulter != null) {
                    success = m_PWProject.CancelUpload(resulter);
                    if (success) {
                        m_UploadResult = null;
                    }//success
                }//resulter
            }
            if (success) {
                resulter = m_DownloadResult;//local var to cover the check
                if (resulter != null) {
                    success = m_PWProject.CancelDownload(resulter);
                    if (success) {
                        m_DownloadResult = null;
                    }//success
                }//resulter
            }//if success to cancel  

            return success;
        }

        /// <summary>
        /// Raised by the kernel before a message box is shown; cancelling it hides dialogs from
        /// nodes of a run with the CONTINUE policy.
        /// </summary>
        private void PWUIKernel_ShowMessageBoxValidEvent(object sender, QuaneVelEventShowMessageBoxValidArgs e) {
            if (e.Source != null) {
                if (m_PrivateDialogsDisabledNodes.Contains(e.Source.Id)) {
                    e.Cancel = true;//suppress dialog
                }
            }
        }
        #endregion
    }
}
