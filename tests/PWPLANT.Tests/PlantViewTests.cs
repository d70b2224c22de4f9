/*
 * Starts the real frame on its own STA thread, opens the plant view add-in's window and drives it
 * from xUnit tests. Kernel changes go through the kernel's Begin/End actions on the test thread,
 * and Wait then polls until the view shows them. Every read or write of the view's private grid
 * and handlers goes through Ui, which runs it on the frame's UI thread. All tests of the class
 * share one PlantFixture, so nodes added by one test stay in the plant and each test finds rows by
 * its own captions. Forward lets a test swap the add-in's kernel for a proxy that answers chosen
 * calls itself.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using Moq;
using System.Threading;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

/// <summary>
/// The started frame (real kernel) with the plant view opened from its View menu, as the add-in
/// is registered in QuaneVelFrame.reg. Message boxes are answered Yes and recorded.
/// </summary>
public class PlantFixture : IDisposable
{
    public readonly frmMain Main;
    public readonly List<string> Messages = new List<string>();
    /// <summary>The open plant view (a test may close and open it again).</summary>
    public Control View => ((Control)Window()).Controls[0];
    public C1FlexGrid Grid => (C1FlexGrid)Field("gridData");

    public PlantFixture()
    {
        // The frame's Debug output folder, four levels up from the test assembly's folder; the
        // registry file and the frame's files are taken from there.
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        // The frame's internal registry and settings helpers, as its own tests use them.
        Assembly frame = typeof(frmMain).Assembly;
        // Applies the frame's registry file through its internal static helper before any frame
        // object is made.
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply").Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
        Type si = frame.GetType("QuaneVelFrame.clsSystemInformation");
        // The helper's constructor is not public, hence Activator.CreateInstance with nonPublic
        // true; the settings folder it reports must exist before the frame starts.
        Directory.CreateDirectory((string)si.GetProperty("CommonAppSettingsPath").GetValue(Activator.CreateInstance(si, true)));
        frmMain main = null;
        ManualResetEvent created = new ManualResetEvent(false), started = new ManualResetEvent(false);
        Thread t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            // Runs on the frame's thread while tests read the list, hence the lock; every prompt
            // is answered Yes and the event is marked Cancel.
            main.ShowMessageBoxValidEvent += (s, e) => { lock (Messages) Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Yes; e.Cancel = true; };
            main.InitialiseFinishedEvent += (s, e) => started.Set();
            // Signalled only after main is assigned and both handlers are attached, so the read of
            // main below sees the form.
            created.Set();
            Application.Run(main);
        });
        // Windows Forms needs a single-threaded apartment; as a background thread it does not keep
        // the test process alive.
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        Assert.True(created.WaitOne(60000), "The frame's window was not made.");
        Main = main;
        Assert.True(started.WaitOne(180000));
        // The frame gives its add-ins no language yet (so no captions): set it as the frame would,
        // then open the window as the frame's View menu entry does.
        IQuaneVelAddinKernel addin = Main.AddinCollection.First(a => ((IQuaneVelDescriptor)a).Id == "{46D40014-EF62-42a1-82D9-83CEF704E978}");
        Addin = addin;
        // Locale 1033 is set and awaited before the window opens, so the view is built with
        // captions.
        Assert.True(addin.EndSetLanguage(Done(addin.BeginSetLanguage(1033, null, null))));
        Open();
    }

    public void Open()
    {
        // The UI type info string is the key Window searches for; the End call is not awaited, and
        // Open polls for the window instead.
        Main.BeginShowWindow(clsGuid.GetGuid(false), (IQuaneVelDescriptor)Addin, QuaneVelEnumUserinterfaceType.UserControl, "####PLANTVIEWLOAD####", null, null);
        Assert.True(Wait(() => Window() != null));
    }

    public ToolStripMenuItem ViewItem()
    {
        ToolStripMenuItem view = (ToolStripMenuItem)Main.MainMenuStrip.Items.Cast<ToolStripItem>().First(i => i.Text == "&View");
        return view.DropDownItems.OfType<ToolStripMenuItem>().FirstOrDefault(i => i.Text == "&Plant view");
    }

    public object Addin;
    /// <summary>
    /// The add-in's private kernel reference; DroppedProjectNodeIsAssigned replaces it with a proxy
    /// and puts the real one back afterwards.
    /// </summary>
    public FieldInfo AddinField() => Addin.GetType().GetField("m_PWBO", BindingFlags.NonPublic | BindingFlags.Instance);

    /// <summary>
    /// Null while the plant view is closed, for example between EndUnload and Open in
    /// ReopenedViewSubscribesTheDeviceOnce.
    /// </summary>
    public IQuaneVelWindow Window() => Main.WindowCollection.FirstOrDefault(w => w.UiTypInfo == "####PLANTVIEWLOAD####");

    /// <summary>
    /// Reads from the view open now, since View looks the window up again on every use.
    /// </summary>
    public object Field(string name) => View.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(View);

    public T Ui<T>(Func<T> f)
    {
        // Row and other helpers call Ui from inside Ui lambdas; invoking from the UI thread onto
        // itself and then waiting would block for good.
        if (!Main.InvokeRequired) return f(); // nested call, already on the UI thread
        // BeginInvoke runs the Func on the frame's thread; EndInvoke hands back its return value,
        // cast to T.
        IAsyncResult ar = Main.BeginInvoke(f);
        Assert.True(ar.AsyncWaitHandle.WaitOne(60000), "The frame's UI thread does not answer.");
        return (T)Main.EndInvoke(ar);
    }

    /// <summary>The action's result once it has ended, waited for at most two minutes.</summary>
    public IAsyncResult Done(IAsyncResult ar)
    {
        Assert.True(ar.AsyncWaitHandle.WaitOne(120000), "The action does not end.");
        return ar;
    }

    public static bool Wait(Func<bool> cond)
    {
        // Polls at most 600 times at 100 ms, about one minute, then checks once more so the result
        // reflects the final state.
        for (int i = 0; i < 600 && !cond(); i++) Thread.Sleep(100);
        return cond();
    }

    /// <summary>Grid row whose TAG cell holds the text, -1 if none.</summary>
    public int Row(string tag) => Ui(() => Enumerable.Range(1, Grid.Rows.Count - 1).Where(r => (string)Grid[r, "TAG"] == tag).DefaultIfEmpty(-1).First());

    public IQuaneVelPlantNode Add(string caption)
    {
        IQuaneVelPlant plant = Main.QuaneVelKernel.Plant;
        // Adds with no parent argument, which the tests treat as a root node; the grid shows the
        // node only later.
        return plant.EndAddPlantNode(Done(plant.BeginAddPlantNode(clsGuid.GetGuid(), null, null, caption, null, null, null, null)));
    }

    /// <summary>Closes the frame (a new project first, so no save prompt stops the close).</summary>
    public void Dispose()
    {
        IQuaneVelAction action = Main.QuaneVelKernel.Action;
        action.EndNewProject(Done(action.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null)));
        ManualResetEvent closed = new ManualResetEvent(false);
        // The handler is attached on the UI thread before Close so the close is observed; the
        // lambda returns true only because Ui needs a result.
        Ui(() => { Main.FormClosed += (s, e) => closed.Set(); Main.Close(); return true; });
        Assert.True(closed.WaitOne(60000), "The frame does not close.");
    }
}

public class PlantViewTests : IClassFixture<PlantFixture>
{
    private readonly PlantFixture m_F;

    public PlantViewTests(PlantFixture f) { m_F = f; }

    [Fact]
    public void ViewMenuItemIsCheckedWhileOpenAndShowsTheKernelsPlant()
    {
        Assert.True(PlantFixture.Wait(() => m_F.Ui(() => m_F.ViewItem().Checked)));
        IQuaneVelPlantNode node = m_F.Add("Shown");
        // Polled, because the view picks up kernel changes after the add returns.
        Assert.True(PlantFixture.Wait(() => m_F.Row("Shown") > 0));
        // The NODEID column ties the row to the kernel node's Id.
        Assert.Equal(node.Id, m_F.Ui(() => m_F.Grid[m_F.Row("Shown"), "NODEID"]));
        // The "<New root entry>" row stays last.
        Assert.Equal(m_F.Field("m_PlantRootName"), m_F.Ui(() => m_F.Grid[m_F.Grid.Rows.Count - 1, "TAG"]));
    }

    [Fact]
    public void TypedRootEntryCreatesPlantNode()
    {
        m_F.Ui(() =>
        {
            // The last row is the root entry row; editing its first column starts a new entry.
            Assert.True(m_F.Grid.StartEditing(m_F.Grid.Rows.Count - 1, 0));
            m_F.Grid.Editor.Text = "Typed";
            // FinishEditing with false commits the typed text instead of cancelling it.
            m_F.Grid.FinishEditing(false);
            return true;
        });
        Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.Plant.Collection.Any(n => n.Caption == "Typed" && n.Parent == null)));
        Assert.True(PlantFixture.Wait(() => m_F.Row("Typed") > 0));
        Assert.Equal(m_F.Field("m_PlantRootName"), m_F.Ui(() => m_F.Grid[m_F.Grid.Rows.Count - 1, "TAG"]));
    }

    [Fact]
    public void DeleteAsksAndRemoves()
    {
        IQuaneVelPlantNode node = m_F.Add("Gone");
        Assert.True(PlantFixture.Wait(() => m_F.Row("Gone") > 0));
        // Selecting the grid row sets the kernel's selected plant node, which the delete then acts
        // on.
        m_F.Ui(() => { m_F.Grid.Select(m_F.Row("Gone"), 0); return true; });
        Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.SelectedPlantNode == node));
        // Calls the view's private KeyDown handler directly with Delete instead of sending a key
        // to the grid.
        m_F.Ui(() => m_F.View.GetType().GetMethod("gridData_KeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(m_F.View, new object[] { m_F.Grid, new KeyEventArgs(Keys.Delete) }));
        // Checked without waiting: the prompt is already recorded when the handler call returns
        // through Ui.
        Assert.Contains(m_F.Messages, m => m.Contains("Gone"));
        Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.Plant.GetPlantNode(node.Id) == null));
        Assert.True(PlantFixture.Wait(() => m_F.Row("Gone") < 0));
    }

    [Fact]
    public void SelectionFollowsTheRemovalSoEachDeleteRemovesTheNextNode()
    {
        IQuaneVelPlantNode[] nodes = { m_F.Add("Next1"), m_F.Add("Next2"), m_F.Add("Next3") };
        Assert.True(PlantFixture.Wait(() => nodes.All(n => m_F.Row(n.Caption) > 0)));
        // In the grid's order: each removal leaves the next node in the removed row's place.
        nodes = nodes.OrderBy(n => m_F.Row(n.Caption)).ToArray();
        // Earlier tests' prompts are cleared so the last assertion sees only these three.
        lock (m_F.Messages) m_F.Messages.Clear();
        // Only the first node is selected by hand; the view must select each following node as
        // removals happen.
        m_F.Ui(() => { m_F.Grid.Select(m_F.Row(nodes[0].Caption), 0); return true; });
        foreach (IQuaneVelPlantNode node in nodes)
        {
            Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.SelectedPlantNode == node));
            m_F.Ui(() => m_F.View.GetType().GetMethod("gridData_KeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(m_F.View, new object[] { m_F.Grid, new KeyEventArgs(Keys.Delete) }));
            Assert.True(PlantFixture.Wait(() => m_F.Row(node.Caption) < 0));
        }
        // Maps each recorded prompt back to the node whose caption it contains; the sequence must
        // equal the grid order with one prompt per delete, e.g. Next1, Next2, Next3 if the grid
        // shows them so.
        Assert.Equal(nodes.Select(n => n.Caption), m_F.Messages.Select(m => nodes.First(n => m.Contains(n.Caption)).Caption));
    }

    [Fact]
    public void ChildMovedToRootLevelLeavesItsParent()
    {
        IQuaneVelPlant plant = m_F.Main.QuaneVelKernel.Plant;
        IQuaneVelPlantNode parent = m_F.Add("MoveParent");
        // The second argument here is the parent, so MoveChild starts below MoveParent.
        IQuaneVelPlantNode child = plant.EndAddPlantNode(m_F.Done(plant.BeginAddPlantNode(clsGuid.GetGuid(), parent, null, "MoveChild", null, null, null, null)));
        Assert.True(plant.EndMovePlantNode(m_F.Done(plant.BeginMovePlantNode(clsGuid.GetGuid(), null, parent, child, null, null))));
        Assert.Null(child.Parent);
        // Both ends of the link must be updated: the child has no parent and the parent has no
        // children.
        Assert.Empty(parent.Children);
    }

    [Fact]
    public void DroppedProjectNodeIsAssigned()
    {
        // The kernel's catalogue is empty under test (no DTMs), so no real project node can be
        // made: the add-in's kernel is wrapped so that its project knows one test node.
        Mock<IQuaneVelProjectNode> proj = new Mock<IQuaneVelProjectNode>();
        proj.SetupGet(n => n.Id).Returns("PROJ1");
        proj.SetupGet(n => n.Tagname).Returns("Dev1");
        IQuaneVelKernel kernel = m_F.Main.QuaneVelKernel;
        // The mock answers only GetProjectNode with "PROJ1"; any other call, or a null answer, is
        // forwarded to the real project.
        IQuaneVelProject project = Forward<IQuaneVelProject>.Make(kernel.Project, m => m.MethodName == "GetProjectNode" && (string)m.Args[0] == "PROJ1" ? proj.Object : null);
        FieldInfo pwbo = m_F.AddinField();
        // The getter get_Project returns the wrapped project; all other kernel calls reach the
        // real kernel.
        pwbo.SetValue(m_F.Addin, Forward<IQuaneVelKernel>.Make(kernel, m => m.MethodName == "get_Project" ? project : null));
        // The finally block puts the real kernel back even if an assertion fails, since later
        // tests share the add-in.
        try
        {
            IQuaneVelPlantNode node = m_F.Add("Target");
            Assert.True(PlantFixture.Wait(() => m_F.Row("Target") > 0));
            m_F.Ui(() =>
            {
                // CellRect is a non-public member of C1FlexGrid and gives the cell's rectangle in
                // the grid's client coordinates.
                System.Drawing.Rectangle rc = (System.Drawing.Rectangle)typeof(C1FlexGrid).GetMethod("CellRect", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(m_F.Grid, new object[] { m_F.Row("Target"), m_F.Grid.Cols["CHANNEL"].Index });
                // DragEventArgs carries screen coordinates, so a point two pixels inside the
                // CHANNEL cell is converted to the screen.
                System.Drawing.Point p = m_F.Grid.PointToScreen(new System.Drawing.Point(rc.X + 2, rc.Y + 2));
                // The text payload is the project node id that the drop handler looks up through
                // the wrapped project.
                DragEventArgs e = new DragEventArgs(new DataObject(DataFormats.Text, "PROJ1"), 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy);
                return m_F.View.GetType().GetMethod("gridData_DragDrop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(m_F.View, new object[] { m_F.Grid, e });
            });
            Assert.True(PlantFixture.Wait(() => node.ProjectNode == proj.Object));
            Assert.True(PlantFixture.Wait(() => m_F.Ui(() => (string)m_F.Grid[m_F.Row("Target"), "PROJNODEID"]) == "PROJ1"));
        }
        finally { pwbo.SetValue(m_F.Addin, kernel); }
    }

    /// <summary>A test device, as a project node that the plant node may take.</summary>
    private static Mock<IQuaneVelProjectNode> Device(string id)
    {
        // Each string is derived from the id, e.g. "PROJ3" gives tag "PROJ3 tag" and caption
        // "PROJ3 caption".
        Mock<IQuaneVelProjectNode> proj = new Mock<IQuaneVelProjectNode>();
        proj.SetupGet(n => n.Id).Returns(id);
        proj.SetupGet(n => n.Tagname).Returns(id + " tag");
        proj.SetupGet(n => n.Caption).Returns(id + " caption");
        return proj;
    }

    private IQuaneVelPlantNode AddWithDevice(string caption, IQuaneVelProjectNode proj)
    {
        IQuaneVelPlantNode node = m_F.Add(caption);
        Assert.True(PlantFixture.Wait(() => m_F.Row(caption) > 0));
        Assert.True(node.EndSetProjectNode(m_F.Done(node.BeginSetProjectNode(clsGuid.GetGuid(), proj, null, null))));
        // Returns only once the DEVICETAG cell shows the device's tag, so callers start from an
        // assignment the grid displays.
        Assert.True(PlantFixture.Wait(() => m_F.Ui(() => (string)m_F.Grid[m_F.Row(caption), "DEVICETAG"]) == proj.Tagname));
        return node;
    }

    [Fact]
    public void DeviceTakenFromThePlantNodeLeavesNoDeviceCells()
    {
        IQuaneVelPlantNode node = AddWithDevice("Unassigned", Device("PROJ3").Object);
        // Passing null as the project node takes the device away again.
        Assert.True(node.EndSetProjectNode(m_F.Done(node.BeginSetProjectNode(clsGuid.GetGuid(), null, null, null))));
        Assert.True(PlantFixture.Wait(() => m_F.Ui(() => (string)m_F.Grid[m_F.Row("Unassigned"), "PROJNODEID"]) == ""));
        Assert.Equal(new[] { "", "" }, m_F.Ui(() => new[] { "DEVICETAG", "DEVICE" }.Select(c => (string)m_F.Grid[m_F.Row("Unassigned"), c]).ToArray()));
    }

    /// <summary>The view opened again, with a plant node that has a device: the device's events are subscribed once.</summary>
    [Fact]
    public void ReopenedViewSubscribesTheDeviceOnce()
    {
        Mock<IQuaneVelProjectNode> proj = Device("PROJ2");
        AddWithDevice("Reopened", proj.Object);
        IQuaneVelWindow window = m_F.Window();
        // Unloading removes the window, so Window returns null until Open makes a new one.
        Assert.True(window.EndUnload(m_F.Done(window.BeginUnload(clsGuid.GetGuid(false), null, null))));
        m_F.Open();
        Assert.True(PlantFixture.Wait(() => m_F.Row("Reopened") > 0));
        // Moq records event subscriptions as add_ and remove_ calls; across the closed view and
        // the new one the net count must be 1.
        Assert.Equal(1, proj.Invocations.Count(i => i.Method.Name == "add_TagnameEvent") - proj.Invocations.Count(i => i.Method.Name == "remove_TagnameEvent"));
    }
}

/// <summary>Forwards every call of an interface to the real object, except those the filter answers.</summary>
public class Forward<T> : RealProxy
{
    private readonly object m_Target;
    /// <summary>
    /// Returns the answer for a call, or null to forward it, so a filter can never make a call
    /// return null itself.
    /// </summary>
    private readonly Func<IMethodCallMessage, object> m_Filter;

    private Forward(object target, Func<IMethodCallMessage, object> filter) : base(typeof(T)) { m_Target = target; m_Filter = filter; }

    public static T Make(T target, Func<IMethodCallMessage, object> filter) => (T)new Forward<T>(target, filter).GetTransparentProxy();

    public override IMessage Invoke(IMessage msg)
    {
        IMethodCallMessage m = (IMethodCallMessage)msg;
        // The same array goes to the target and back, so values the target writes to ref or out
        // parameters reach the caller.
        object[] args = m.Args;
        object r = m_Filter(m) ?? m.MethodBase.Invoke(m_Target, args);
        // Wraps the result, the arguments as out arguments and the call context into the reply the
        // proxy's caller receives.
        return new ReturnMessage(r, args, args.Length, m.LogicalCallContext, m);
    }
}
