/*
 * Tests the Manager and its upload node function without a frame. Project nodes, catalogue
 * entries, the project and the UI kernel are Moq mocks, and the project's BeginUploadNode only
 * logs the call and queues its callback. Each test decides when an upload finishes by running
 * queued callbacks, one with Dequeue or all with Pump. This makes the order of uploads and the
 * node states between them deterministic. The constructor sets the add-in's static GlobalVariables
 * (language, error handler, error behaviour) by reflection, for each test anew.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;
using Moq;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUpDownload;
using PWUpDownload.BusinessObjects;
using PWUpDownload.BusinessObjects.NodeFunctions;
using Xunit;

namespace PWUpDownload.Tests
{
    /// <summary>
    /// The manager's rules over project nodes as the kernel hands them: stand-in nodes (Moq) whose
    /// upload the stand-in project completes one by one when Pump is called.
    /// </summary>
    public class ManagerTests
    {
        /// <summary>
        /// An async result that is already complete and carries the upload outcome; EndUploadNode
        /// returns its Ok.
        /// </summary>
        private class Ar : IAsyncResult
        {
            public object AsyncState { get; set; }
            public bool Ok;
            public WaitHandle AsyncWaitHandle => null;
            public bool CompletedSynchronously => false;
            public bool IsCompleted => true;
        }

        /// <summary>
        /// The single protocol of every catalogue entry, so the manager should collect just "{P1}".
        /// </summary>
        private static readonly QuaneVelProtocol Prot = new QuaneVelProtocol("{P1}", "Profibus");
        private readonly Dictionary<string, Mock<IQuaneVelProjectNode>> m_Nodes = new Dictionary<string, Mock<IQuaneVelProjectNode>>();
        /// <summary>
        /// Lists of children by parent id. Each node's Children wraps its list with AsReadOnly, so
        /// a child registered later shows through the wrapper returned earlier.
        /// </summary>
        private readonly Dictionary<string, List<IQuaneVelProjectNode>> m_Children = new Dictionary<string, List<IQuaneVelProjectNode>>();
        /// <summary>
        /// Completion callbacks in FIFO order; nothing completes until a test runs them.
        /// </summary>
        private readonly Queue<Action> m_Pending = new Queue<Action>();
        /// <summary>
        /// Each started operation as "op:id", in start order.
        /// </summary>
        private readonly List<string> m_Log = new List<string>();
        /// <summary>
        /// Ids whose upload completes with Ok false.
        /// </summary>
        private readonly HashSet<string> m_Failing = new HashSet<string>();
        private readonly Mock<IQuaneVelProject> m_Project = new Mock<IQuaneVelProject>();
        private readonly Mock<IQuaneVelUIKernel> m_UI = new Mock<IQuaneVelUIKernel>();
        private readonly Mock<IQuaneVelErrorHandler> m_Errors = new Mock<IQuaneVelErrorHandler>();

        public ManagerTests()
        {
            Type g = typeof(AddinBase).Assembly.GetType("PWUpDownload.GlobalVariables");
            g.GetField("MainLanguage").SetValue(null, new PWUtil5.clsLanguage(Path.GetTempPath(), "PWUPDOWNLOADADDINLNG", "", "ENG", "English", 1033));
            g.GetField("PWErrorHandler").SetValue(null, m_Errors.Object);
            SetBehaviour(ErrorBehaviourEnum.ABORT);
            // Every upload is routed through Begin, which logs it and queues the completion
            // instead of finishing it.
            m_Project.Setup(p => p.BeginUploadNode(It.IsAny<string>(), It.IsAny<string>(), It.IsAny<bool>(), It.IsAny<bool>(), It.IsAny<AsyncCallback>(), It.IsAny<object>()))
                .Returns((string i, string id, bool c, bool v, AsyncCallback cb, object st) => Begin("upload", id, cb, st));
            m_Project.Setup(p => p.EndUploadNode(It.IsAny<IAsyncResult>())).Returns((IAsyncResult a) => ((Ar)a).Ok);
            m_Project.Setup(p => p.CancelUpload(It.IsAny<IAsyncResult>())).Returns(true);
            // The project's Collection is rebuilt on every read from all nodes created so far.
            m_Project.Setup(p => p.Collection).Returns(() => new ReadOnlyCollection<IQuaneVelProjectNode>(m_Nodes.Values.Select(m => m.Object).ToList()));
        }

        private static void SetBehaviour(ErrorBehaviourEnum b)
        {
            typeof(AddinBase).Assembly.GetType("PWUpDownload.GlobalVariables").GetField("ErrorBehaviour").SetValue(null, b);
        }

        private IAsyncResult Begin(string op, string id, AsyncCallback cb, object st)
        {
            m_Log.Add(op + ":" + id);
            // Ok is false only for an upload of an id in m_Failing.
            Ar ar = new Ar { AsyncState = st, Ok = !(op == "upload" && m_Failing.Contains(id)) };
            m_Pending.Enqueue(() => cb(ar));
            return ar;
        }

        /// <summary>
        /// Runs queued callbacks until the queue is empty, including ones queued while pumping. For
        /// example, A's completion starts B and queues B's completion, which runs in the same Pump.
        /// </summary>
        private void Pump()
        {
            while (m_Pending.Count > 0) m_Pending.Dequeue()();
        }

        /// <summary>
        /// Creates a Device node that is online and has a one-protocol catalogue entry, and
        /// registers it with its parent. The parent must already exist, or the dictionary lookup
        /// throws.
        /// </summary>
        private IQuaneVelProjectNode Node(string id, string parent)
        {
            Mock<IQuaneVelCatalogueNode> cat = new Mock<IQuaneVelCatalogueNode>();
            cat.Setup(c => c.RequiredProtocols).Returns(new ReadOnlyCollection<QuaneVelProtocol>(new[] { Prot }));
            cat.Setup(c => c.SupportedProtocols).Returns(new ReadOnlyCollection<QuaneVelProtocol>(new[] { Prot }));
            cat.Setup(c => c.UseCaseSupported(It.IsAny<QuaneVelEnumDeviceUseCase>())).Returns(true);
            Mock<IQuaneVelProjectNode> n = new Mock<IQuaneVelProjectNode>();
            m_Nodes[id] = n;
            m_Children[id] = new List<IQuaneVelProjectNode>();
            List<IQuaneVelProjectNode> parents = new List<IQuaneVelProjectNode>();
            if (parent != null)
            {
                parents.Add(m_Nodes[parent].Object);
                m_Children[parent].Add(n.Object);
            }
            n.Setup(x => x.Id).Returns(id);
            n.Setup(x => x.Tagname).Returns(id);
            n.Setup(x => x.NodeTyp).Returns(QuaneVelEnumProjectNodeTyp.Device);
            n.Setup(x => x.CatalogueObject).Returns(cat.Object);
            n.Setup(x => x.Parents).Returns(parents.AsReadOnly());
            n.Setup(x => x.Children).Returns(m_Children[id].AsReadOnly());
            n.Setup(x => x.OnlineState).Returns(QuaneVelEnumNodeOnlineState.Online);
            return n.Object;
        }

        private Manager NewManager(IQuaneVelProjectNode root)
        {
            return new Manager(m_UI.Object, m_Project.Object, root);
        }

        /// <summary>
        /// Depth-first search by ID; nodes that are not UpDownNodes are searched but never
        /// returned.
        /// </summary>
        private static UpDownNode Find(Traversable t, string id)
        {
            UpDownNode n = t as UpDownNode;
            if (n != null && n.ID == id) return n;
            return t.Childs.Select(c => Find(c, id)).FirstOrDefault(f => f != null);
        }

        private int m_Finished;

        /// <summary>
        /// Marks the given ids selected, counts finished events, and runs the upload from the root.
        /// The first upload starts synchronously inside Run, as the log checks right after show.
        /// </summary>
        private void RunUpload(Manager m, params string[] selected)
        {
            foreach (string id in selected) Find(m.RootNode, id).Selected = true;
            m.Functions.UploadNF.NodeFunctionFinishedEvent += nf => m_Finished++;
            m.Functions.UploadNF.Run(m.RootNode);
        }

        [Fact]
        public void TreeHoldsTheNodesUnderTheRootOrEveryTopNodeUnderHostPc()
        {
            IQuaneVelProjectNode gw = Node("GW", null);
            Node("B", "GW");
            Node("A", "GW");
            Node("OTHER", null);
            using (Manager m = NewManager(gw))
            {
                Assert.Equal("GW", ((UpDownNode)m.RootNode).ID);
                // B was created before A, yet A comes first, so children are ordered by name.
                Assert.Equal(new[] { "A", "B" }, m.RootNode.Childs.Select(c => c.Name));
                Assert.Equal(new[] { "{P1}" }, m.CollectedProtocols.Cast<QuaneVelProtocol>().Select(p => p.Id));
            }
            // Without a root node, a "HOST PC" root holds every node without a parent, each with
            // its own subtree.
            using (Manager m = NewManager(null))
            {
                Assert.Equal("HOST PC", m.RootNode.Name);
                Assert.Equal(new[] { "GW", "OTHER" }, m.RootNode.Childs.Select(c => c.Name));
                Assert.Equal(new[] { "A", "B" }, m.RootNode.Childs[0].Childs.Select(c => c.Name));
            }
        }

        [Fact]
        public void NodesRunOneAfterAnother()
        {
            IQuaneVelProjectNode gw = Node("GW", null);
            Node("A", "GW");
            Node("B", "GW");
            using (Manager m = NewManager(gw))
            {
                RunUpload(m, "A", "B");
                // Only A has started; B waits for A's completion.
                Assert.Equal(new[] { "upload:A" }, m_Log);
                Assert.Equal(NodeState.ACTIVE, Find(m.RootNode, "A").NodeState);
                // Completing A alone marks it SUCCESS and starts B.
                m_Pending.Dequeue()();
                Assert.Equal(new[] { "upload:A", "upload:B" }, m_Log);
                Assert.Equal(NodeState.SUCCESS, Find(m.RootNode, "A").NodeState);
                Pump();
                Assert.Equal(NodeState.SUCCESS, Find(m.RootNode, "B").NodeState);
                // The finished event fires once for the whole run, not once per node.
                Assert.Equal(1, m_Finished);
            }
        }

        [Fact]
        public void AbortStopsBeforeTheNextNode()
        {
            IQuaneVelProjectNode gw = Node("GW", null);
            Node("A", "GW");
            Node("B", "GW");
            using (Manager m = NewManager(gw))
            {
                RunUpload(m, "A", "B");
                // As the dialog does: the active node is marked before the function aborts.
                Find(m.RootNode, "A").NodeState = NodeState.ABORT_STARTED;
                // Abort runs while A's completion is still queued, and Pump then delivers it.
                m.Functions.UploadNF.Abort();
                Pump();
                Assert.Equal(new[] { "upload:A" }, m_Log);
                // B never started and stays INACTIVE; A's upload was asked to cancel, and the run
                // still finishes once.
                Assert.Equal(NodeState.INACTIVE, Find(m.RootNode, "B").NodeState);
                m_Project.Verify(p => p.CancelUpload(It.IsAny<IAsyncResult>()));
                Assert.Equal(1, m_Finished);
            }
        }

        [Fact]
        public void ContinueSuppressesMessageBoxesAndRunsTheNextNodeAfterAnError()
        {
            SetBehaviour(ErrorBehaviourEnum.CONTINUE);
            IQuaneVelProjectNode gw = Node("GW", null);
            IQuaneVelProjectNode a = Node("A", "GW");
            Node("B", "GW");
            // A's upload will complete with Ok false.
            m_Failing.Add("A");
            using (Manager m = NewManager(gw))
            {
                RunUpload(m, "A", "B");
                // A critical message box about node a, raised while the run is still going, is
                // cancelled so CONTINUE mode shows no dialog.
                QuaneVelEventShowMessageBoxValidArgs box = new QuaneVelEventShowMessageBoxValidArgs("", a, "failed", "", QuaneVelEnumMessageTypes.vbCritical);
                m_UI.Raise(u => u.ShowMessageBoxValidEvent += null, box);
                Assert.True(box.Cancel);
                Pump();
                Assert.Equal(NodeState.ERROR, Find(m.RootNode, "A").NodeState);
                Assert.Equal(NodeState.SUCCESS, Find(m.RootNode, "B").NodeState);
                // The error is still recorded once through the error handler's BeginAdd.
                m_Errors.Verify(e => e.BeginAdd(It.IsAny<string>(), It.IsAny<IQuaneVelDescriptor>(), It.IsAny<string>(), null, null), Times.Once());
                // The same box raised after the run has ended is not cancelled, so suppression
                // only lasts while the run is active.
                box = new QuaneVelEventShowMessageBoxValidArgs("", a, "failed", "", QuaneVelEnumMessageTypes.vbCritical);
                m_UI.Raise(u => u.ShowMessageBoxValidEvent += null, box);
                Assert.False(box.Cancel);
            }
        }
    }
}
