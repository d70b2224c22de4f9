/*
 * Shows the manager's node tree with a check box for each node and a state label for each device,
 * and lets the user pick protocols and nodes and start one of the manager's four node functions on
 * the root node. A tree check writes the node's Selected flag. A protocol check makes the manager
 * select nodes by protocol. The manager's NodeRefresh event redraws every node from its model.
 * While a function runs, CurrentExecutingFunction holds it, the other buttons and the protocol
 * list are disabled, and tree checks don't change the selection; the function's finished event
 * clears it again.
 */
using System;
using System.Collections;
using System.Drawing;
using System.Windows.Forms;
using PWID.Classes;
using PWID.Enumerations;
using PWUtil5;
using PWUpDownload.BusinessObjects;
using PWUpDownload.BusinessObjects.EventArg;
using PWUpDownload.BusinessObjects.NodeFunctions;

namespace PWUpDownload.GUI
{
    /// <summary>
    /// Dialog of the up/download manager: the node tree under the manager's root with each node's
    /// state, the protocols to select nodes by, and the functions connect, disconnect, upload and
    /// download that the manager's node functions run one node after another (Abort stops them).
    /// The selection is restored from and saved to the project node's persistent data.
    /// </summary>
    public class MainForm : Form
    {
        /// <summary>
        /// Passed as the third argument of the language lookup in RefreshTree and indexed by
        /// (int)NodeState, so its order has to follow the numeric values of NodeState; a state
        /// value of 7 or more would be out of range.
        /// </summary>
        private static readonly string[] CSTATETEXT = { "inactive", "active", "success", "error", "not supported", "abort started", "aborted" };

        private Manager mManager;
        private TreeView tvNodes = new TreeView();
        private CheckedListBox clbProtocols = new CheckedListBox();
        private Button bConnect = new Button(), bDisconnect = new Button(), bUpload = new Button(), bDownload = new Button(), bAbort = new Button(), bClose = new Button();
        /// <summary>
        /// Set while the form itself changes a check box, so tvNodes_AfterCheck and
        /// clbProtocols_ItemCheck skip that change instead of writing it back to the manager.
        /// </summary>
        private bool mUpdating;

        public MainForm(Manager manager, AddinBase addin)
        {
            mManager = manager;
            Text = addin.Name;
            Name = "MainForm";
            Size = new Size(640, 480);
            StartPosition = FormStartPosition.CenterParent;

            tvNodes.Name = "tvNodes";
            tvNodes.CheckBoxes = true;
            tvNodes.Dock = DockStyle.Fill;
            tvNodes.AfterCheck += tvNodes_AfterCheck;
            clbProtocols.Name = "clbProtocols";
            clbProtocols.Dock = DockStyle.Top;
            clbProtocols.CheckOnClick = true;
            clbProtocols.ItemCheck += clbProtocols_ItemCheck;

            FlowLayoutPanel right = new FlowLayoutPanel { Dock = DockStyle.Right, Width = 160, FlowDirection = FlowDirection.TopDown };
            right.Controls.Add(clbProtocols);
            // Each function button gets RunFunction as click handler and NodeFunction_Finished on
            // its function's finished event; Dispose removes these same four subscriptions.
            AddButton(right, bConnect, "bConnect", "Connect", manager.Functions.ConnectNF);
            AddButton(right, bDisconnect, "bDisconnect", "Disconnect", manager.Functions.DisconnectNF);
            AddButton(right, bUpload, "bUpload", "Upload", manager.Functions.UploadNF);
            AddButton(right, bDownload, "bDownload", "Download", manager.Functions.DownloadNF);
            // Abort and Close pass null, so they get no RunFunction handler; their own Click
            // handlers follow below.
            AddButton(right, bAbort, "bAbort", "Abort", null);
            AddButton(right, bClose, "bClose", "Close", null);
            bAbort.Enabled = false;
            bAbort.Click += delegate { AbortFunction(); };
            bClose.Click += delegate { Close(); };
            Controls.Add(tvNodes);
            Controls.Add(right);

            foreach (QuaneVelProtocol p in manager.CollectedProtocols)
            {
                clbProtocols.Items.Add(new ProtocolItem(p));
            }
            // The tree structure is built once; afterwards RefreshTree only updates check states
            // and texts, not the nodes themselves.
            tvNodes.Nodes.Add(CreateTreeNode(manager.RootNode));
            tvNodes.ExpandAll();

            // Stored protocols are checked without selecting nodes by them; the stored nodes follow.
            manager.ReselectProtocolEvent = ReselectProtocol;
            // The callback is set first so that stored protocols reach the list while the
            // persistent data loads.
            manager.LoadPersistentData();
            // Index -1 matches no item, so this just collects the items now checked, which hands
            // the restored protocol list to the manager.
            manager.SelectedProtocols = CheckedProtocols(-1, CheckState.Unchecked);
            manager.NodeRefresh += Manager_NodeRefresh;
            // Subscribed only after loading, so this one manual refresh shows the loaded selection
            // and states.
            RefreshTree(tvNodes.Nodes[0]);

            new clsControlLanguageHelper(addin.MainLanguage, this);
        }

        /// <summary>
        /// Lets the CheckedListBox show the protocol's Name while CheckedProtocols can still read
        /// the protocol object back.
        /// </summary>
        private class ProtocolItem
        {
            public readonly QuaneVelProtocol Protocol;
            public ProtocolItem(QuaneVelProtocol p) { Protocol = p; }
            public override string ToString() { return Protocol.Name; }
        }

        private void AddButton(Control parent, Button b, string name, string text, NodeFunction nf)
        {
            b.Name = name;
            b.Text = text;
            b.Width = 150;
            parent.Controls.Add(b);
            if (nf != null)
            {
                b.Click += delegate { RunFunction(nf); };
                nf.NodeFunctionFinishedEvent += NodeFunction_Finished;
            }
        }

        /// <summary>
        /// Mirrors the Traversable tree recursively; each TreeNode's Tag keeps its Traversable so
        /// the handlers can map a tree node back to the model.
        /// </summary>
        private TreeNode CreateTreeNode(Traversable t)
        {
            TreeNode tn = new TreeNode(t.Name) { Tag = t };
            foreach (Traversable c in t.Childs)
            {
                tn.Nodes.Add(CreateTreeNode(c));
            }
            return tn;
        }

        /// <summary>
        /// Walks the subtree depth first and copies each UpDownNode's Selected to its check box. A
        /// device also shows its state, e.g. tag "D1" with state text "active" becomes "D1
        /// [active]". Nodes that aren't UpDownNodes keep their text, but their children are still
        /// visited.
        /// </summary>
        private void RefreshTree(TreeNode tn)
        {
            UpDownNode n = tn.Tag as UpDownNode;
            if (n != null)
            {
                // Without this flag, setting Checked would fire tvNodes_AfterCheck, which would
                // write Selected back and refresh again.
                mUpdating = true;
                tn.Checked = n.Selected;
                mUpdating = false;
                tn.Text = n.Type == QuaneVelEnumProjectNodeTyp.Device
                    ? String.Format("{0}  [{1}]", n.Tag, GlobalVariables.MainLanguage.GetString("NodeState", n.NodeState.ToString(), CSTATETEXT[(int)n.NodeState]))
                    : n.Tag;
            }
            foreach (TreeNode c in tn.Nodes)
            {
                RefreshTree(c);
            }
        }

        /// <summary>
        /// May be raised off the UI thread; it is then re-posted with BeginInvoke and handled
        /// there.
        /// </summary>
        private void Manager_NodeRefresh(object sender, NodeRefreshEventArgs e)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new EventHandler<NodeRefreshEventArgs>(Manager_NodeRefresh), sender, e);
                return;
            }
            // The form may already be gone when a posted refresh arrives.
            if (!IsDisposed)
            {
                RefreshTree(tvNodes.Nodes[0]);
            }
        }

        private void tvNodes_AfterCheck(object sender, TreeViewEventArgs e)
        {
            UpDownNode n = e.Node.Tag as UpDownNode;
            // Skips the form's own changes, tree nodes without an UpDownNode, and every check
            // during a run, so the selection stays fixed while a function works on it.
            if (mUpdating || n == null || mManager.CurrentExecutingFunction != null)
            {
                return;
            }
            n.Selected = e.Node.Checked;
            // Redraws this node and its descendants from their model state.
            RefreshTree(e.Node);
        }

        /// <summary>
        /// Returns the protocols that will be checked once a pending change is applied. The item at
        /// index takes newValue and all others keep their current state, because ItemCheck fires
        /// before the list updates. Example: items A and B with only A checked; unchecking B (index
        /// 1, Unchecked) gives [A], checking it gives [A, B].
        /// </summary>
        private ArrayList CheckedProtocols(int index, CheckState newValue)
        {
            ArrayList list = new ArrayList();
            for (int i = 0; i < clbProtocols.Items.Count; i++)
            {
                if (i == index ? newValue == CheckState.Checked : clbProtocols.GetItemChecked(i))
                {
                    list.Add(((ProtocolItem)clbProtocols.Items[i]).Protocol);
                }
            }
            return list;
        }

        private void clbProtocols_ItemCheck(object sender, ItemCheckEventArgs e)
        {
            if (mUpdating)
            {
                return;
            }
            // Stores the new list in the manager and has it select nodes for those protocols from
            // the root.
            mManager.SelectedProtocols = CheckedProtocols(e.Index, e.NewValue);
            mManager.SelectByProtocol(mManager.SelectedProtocols, mManager.RootNode);
        }

        /// <summary>
        /// Called by the manager for a stored protocol. Each list item holding that protocol
        /// (compared with ==) is checked with mUpdating set, so no node selection is triggered.
        /// </summary>
        private void ReselectProtocol(QuaneVelProtocol p)
        {
            for (int i = 0; i < clbProtocols.Items.Count; i++)
            {
                if (((ProtocolItem)clbProtocols.Items[i]).Protocol == p)
                {
                    mUpdating = true;
                    clbProtocols.SetItemChecked(i, true);
                    mUpdating = false;
                }
            }
        }

        private void SetRunning(bool running)
        {
            // Idle and running are exclusive: Abort is usable only while running, and everything
            // else only while idle.
            bConnect.Enabled = bDisconnect.Enabled = bUpload.Enabled = bDownload.Enabled = bClose.Enabled = clbProtocols.Enabled = !running;
            bAbort.Enabled = running;
        }

        /// <summary>
        /// True if any Device node at or below t is selected; a selected node of another type alone
        /// doesn't count. Stops at the first hit.
        /// </summary>
        private static bool AnySelected(Traversable t)
        {
            UpDownNode n = t as UpDownNode;
            if (n != null && n.Type == QuaneVelEnumProjectNodeTyp.Device && n.Selected)
            {
                return true;
            }
            foreach (Traversable c in t.Childs)
            {
                if (AnySelected(c)) return true;
            }
            return false;
        }

        /// <summary>
        /// Without a selected device the node function starts nothing and never reports its end.
        /// </summary>
        private void RunFunction(NodeFunction nf)
        {
            if (!AnySelected(mManager.RootNode))
            {
                return;
            }
            // States are reset first, so marks from an earlier run don't carry into this one.
            mManager.ResetNodeStates(mManager.RootNode);
            // Recorded before Run, so a finished event raised during Run itself still matches and
            // resets the buttons.
            mManager.CurrentExecutingFunction = nf;
            SetRunning(true);
            nf.Run(mManager.RootNode);
        }

        /// <summary>
        /// The active node is marked ABORT_STARTED first, so the node function ignores its late
        /// callback; it becomes ABORTED when the function has finished.
        /// </summary>
        private void AbortFunction()
        {
            NodeFunction nf = mManager.CurrentExecutingFunction;
            if (nf != null)
            {
                // Only nodes that are ACTIVE right now are moved; all others keep their state.
                SetStates(mManager.RootNode, NodeState.ACTIVE, NodeState.ABORT_STARTED);
                // Disabled at once so Abort can't be called a second time; the other buttons come
                // back in NodeFunction_Finished.
                bAbort.Enabled = false;
                nf.Abort();
            }
        }

        /// <summary>
        /// Depth first: every UpDownNode in the subtree whose state equals from gets to; all other
        /// nodes are left unchanged.
        /// </summary>
        private static void SetStates(Traversable t, NodeState from, NodeState to)
        {
            UpDownNode n = t as UpDownNode;
            if (n != null && n.NodeState == from)
            {
                n.NodeState = to;
            }
            foreach (Traversable c in t.Childs)
            {
                SetStates(c, from, to);
            }
        }

        /// <summary>
        /// Moved to the UI thread like Manager_NodeRefresh. It acts only when nf is the running
        /// function, so an event from another function doesn't end the current run.
        /// </summary>
        private void NodeFunction_Finished(NodeFunction nf)
        {
            if (InvokeRequired)
            {
                BeginInvoke(new NodeFunction.NodeFunctionFinishedEventHandler(NodeFunction_Finished), nf);
                return;
            }
            if (mManager.CurrentExecutingFunction == nf)
            {
                // Nodes still in ABORT_STARTED get their final ABORTED state now that the function
                // has stopped.
                SetStates(mManager.RootNode, NodeState.ABORT_STARTED, NodeState.ABORTED);
                mManager.CurrentExecutingFunction = null;
                SetRunning(false);
            }
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // No closing while a function runs; the selection is kept in the project.
            e.Cancel = mManager.CurrentExecutingFunction != null;
            if (!e.Cancel)
            {
                // Saved only when the close actually goes ahead.
                mManager.SavePersistentData();
            }
            base.OnFormClosing(e);
        }

        protected override void Dispose(bool disposing)
        {
            // Removes every handler this form added to the manager and its node functions, so
            // later events no longer reach the disposed form.
            if (disposing && mManager != null && mManager.Functions != null)
            {
                mManager.NodeRefresh -= Manager_NodeRefresh;
                mManager.ReselectProtocolEvent = null;
                mManager.Functions.ConnectNF.NodeFunctionFinishedEvent -= NodeFunction_Finished;
                mManager.Functions.DisconnectNF.NodeFunctionFinishedEvent -= NodeFunction_Finished;
                mManager.Functions.UploadNF.NodeFunctionFinishedEvent -= NodeFunction_Finished;
                mManager.Functions.DownloadNF.NodeFunctionFinishedEvent -= NodeFunction_Finished;
            }
            base.Dispose(disposing);
        }
    }
}
