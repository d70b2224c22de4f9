/*
 * Starts the real frame, scans the device catalogue from the test DTM folder and opens the project
 * view add-in's window. The tests then check that the view's grid and the kernel's project stay in
 * step. Project nodes are made from catalogue entries through kernel actions. Clicks, keys and
 * cell edits go to the private grid through reflection, always on the frame's UI thread via Ui.
 * The fixture, its view and its grid are shared by all tests of the class, so each test uses its
 * own tag names and finds rows by node Id. A grid click sets the kernel's selection, and the
 * Delete, copy and paste keys act on it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using Microsoft.Win32;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

/// <summary>
/// The started frame (real kernel, FDT device object with the stand-in DTMs, catalogue scanned) with
/// the project view add-in's window opened as PROJECTVIEW. Message boxes are recorded and answered Yes.
/// </summary>
public class ProjectViewFixture : IDisposable
{
    /// <summary>
    /// Descriptor Id of the project view add-in, matched against the frame's add-in collection.
    /// </summary>
    public const string AddinId = "{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}";
    public readonly frmMain Main;
    public readonly List<string> Messages = new List<string>();
    public readonly IQuaneVelAddinKernel Addin;
    /// <summary>
    /// View and Grid are read once after the window opens; no test here closes it.
    /// </summary>
    public readonly Control View;
    public readonly C1FlexGrid Grid;

    public ProjectViewFixture()
    {
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        Assembly frame = typeof(frmMain).Assembly;
        // Finds Apply whether it is static or instance, public or not.
        BindingFlags flags = BindingFlags.Static | BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply", flags).Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
        Type si = frame.GetType("QuaneVelFrame.clsSystemInformation");
        Directory.CreateDirectory((string)si.GetProperty("CommonAppSettingsPath").GetValue(Activator.CreateInstance(si, true)));
        // Points the FDT DTM folder list in HKEY_LOCAL_MACHINE at the test DTMs' build output so
        // the catalogue scan below finds them; writing there needs administrator rights.
        using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FDT\DTMFolders"))
            k.SetValue("StandIn", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")));
        frmMain main = null;
        ManualResetEvent created = new ManualResetEvent(false), started = new ManualResetEvent(false);
        Thread t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            // Records each prompt under a lock, as tests read the list from their own thread, and
            // answers Yes.
            main.ShowMessageBoxValidEvent += (s, e) => { lock (Messages) Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Yes; e.Cancel = true; };
            main.InitialiseFinishedEvent += (s, e) => started.Set();
            created.Set();
            Application.Run(main);
        });
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        Assert.True(created.WaitOne(60000), "The frame's window was not made.");
        Main = main;
        Assert.True(started.WaitOne(180000));
        IQuaneVelAction action = Kernel.Action;
        // The catalogue is scanned before the window opens; Add picks its entries from it.
        Assert.True(action.EndScanDeviceCatalogue(Done(action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null))));
        Addin = Main.AddinCollection.First(a => ((IQuaneVelDescriptor)a).Id == AddinId);
        Assert.True(Addin.EndSetLanguage(Done(Addin.BeginSetLanguage(1033, null, null))));
        // The window is opened as type PROJECTVIEW and its End call is awaited; the window
        // collection is still polled afterwards.
        Main.EndShowWindow(Done(Main.BeginShowWindow(clsGuid.GetGuid(false), (IQuaneVelDescriptor)Addin, QuaneVelEnumUserinterfaceType.PROJECTVIEW, "", null, null)));
        Assert.True(Wait(() => Window() != null));
        View = ((Control)Window()).Controls[0];
        Grid = (C1FlexGrid)View.GetType().GetField("gridData", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(View);
    }

    public IQuaneVelKernel Kernel => Main.QuaneVelKernel;

    /// <summary>
    /// Found by its UI type, not by a type info string.
    /// </summary>
    public IQuaneVelWindow Window() => Main.WindowCollection.FirstOrDefault(w => w.UiTyp == QuaneVelEnumUserinterfaceType.PROJECTVIEW);

    public T Ui<T>(Func<T> f)
    {
        // Nested calls from inside a Ui lambda already run on the UI thread and must not wait for
        // it.
        if (!Main.InvokeRequired) return f(); // nested call, already on the UI thread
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
        for (int i = 0; i < 600 && !cond(); i++) Thread.Sleep(100);
        return cond();
    }

    /// <summary>Grid row of the node id, -1 if none.</summary>
    public int Row(string id) => Ui(() => Enumerable.Range(1, Grid.Rows.Count - 1).Where(r => (string)Grid[r, "NODEID"] == id).DefaultIfEmpty(-1).First());

    public IQuaneVelProjectNode Add(IQuaneVelProjectNode parent, bool gateway, string tag)
    {
        // The first catalogue entry whose name contains "gateway" in any case; First throws if
        // none does.
        IQuaneVelCatalogueNode gw = Kernel.Catalogue.Collection.First(c => c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) >= 0);
        // For a device: another entry of the same device object whose name lacks "gateway", so it
        // can sit below the gateway's channel.
        IQuaneVelCatalogueNode cat = gateway ? gw : Kernel.Catalogue.Collection.First(c => c != gw && c.DeviceObject == gw.DeviceObject && c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) < 0);
        IQuaneVelProject p = Kernel.Project;
        // An empty parent id adds at project root; the action returns the new node's id, which is
        // resolved back to the node.
        IQuaneVelProjectNode node = p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(Done(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent == null ? "" : parent.Id, cat.Id, false, false, null, null))));
        Assert.True(node.EndSetTagname(Done(node.BeginSetTagname(clsGuid.GetGuid(), tag, null, null))));
        return node;
    }

    /// <summary>Clicks the node's row (the kernel's selection follows) and waits for the row.</summary>
    public void Select(IQuaneVelProjectNode node)
    {
        Assert.True(Wait(() => Row(node.Id) > 0));
        Ui(() => { Grid.Select(Row(node.Id), 0); return true; });
        // Waits until the kernel's selection has followed the click.
        Assert.True(Wait(() => Kernel.SelectedProjectNode == node));
    }

    /// <summary>A key pressed in the grid.</summary>
    public void Key(Keys keys)
    {
        // Control.OnKeyDown is protected; calling it raises the grid's KeyDown, so the view's
        // handlers see the key as if typed.
        Ui(() => typeof(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(Grid, new object[] { new KeyEventArgs(keys) }));
    }

    /// <summary>Closes the frame (a new project first, so no save prompt stops the close).</summary>
    public void Dispose()
    {
        Kernel.Action.EndNewProject(Done(Kernel.Action.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null)));
        ManualResetEvent closed = new ManualResetEvent(false);
        // Attaches the closed handler on the UI thread before closing.
        Ui(() => { Main.FormClosed += (s, e) => closed.Set(); Main.Close(); return true; });
        Assert.True(closed.WaitOne(60000), "The frame does not close.");
    }
}

public class ProjectViewTests : IClassFixture<ProjectViewFixture>
{
    private readonly ProjectViewFixture m_F;

    public ProjectViewTests(ProjectViewFixture f) { m_F = f; }

    [Fact]
    public void TreeShowsTheProjectsNodesInOrder()
    {
        // A gateway comes with exactly one child, its channel, as Single checks.
        IQuaneVelProjectNode gw = m_F.Add(null, true, "GW_ORDER");
        IQuaneVelProjectNode channel = gw.Children.Single();
        // B is added before A so that the expected order is that of insertion, not of the tags.
        IQuaneVelProjectNode b = m_F.Add(channel, false, "ORDER_B");
        IQuaneVelProjectNode a = m_F.Add(channel, false, "ORDER_A");
        // The gateway's only channel is not visible: its devices hang below the gateway, in the project's order.
        Assert.False(channel.Visible);
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(a.Id) > 0 && m_F.Row(b.Id) > 0));
        int row = m_F.Row(gw.Id);
        // The three rows from the gateway's row down hold the gateway and then its devices in the
        // order they were added.
        Assert.Equal(new[] { gw.Id, b.Id, a.Id }, m_F.Ui(() => Enumerable.Range(row, 3).Select(r => (string)m_F.Grid[r, "NODEID"]).ToArray()));
        // Levels 0, 1, 1: the devices sit one level below the gateway because the channel has no
        // row.
        Assert.Equal(new[] { 0, 1, 1 }, m_F.Ui(() => Enumerable.Range(row, 3).Select(r => m_F.Grid.Rows[r].Node.Level).ToArray()));
        Assert.Equal(new[] { "GW_ORDER", "ORDER_B", "ORDER_A" }, m_F.Ui(() => Enumerable.Range(row, 3).Select(r => (string)m_F.Grid[r, "TAG"]).ToArray()));
        // The host PC row stands above all nodes.
        Assert.Equal("HOST PC", m_F.Ui(() => m_F.Grid[1, "TAG"]));
    }

    [Fact]
    public void RenameInTheTagCellReachesTheKernel()
    {
        IQuaneVelProjectNode dev = m_F.Add(m_F.Add(null, true, "GW_RENAME").Children.Single(), false, "OLD_TAG");
        IQuaneVelAction a = m_F.Kernel.Action;
        // Saving to a temp file clears the changed flag, so only the rename can set it again.
        Assert.True(a.EndSaveProject(m_F.Done(a.BeginSaveProject(clsGuid.GetGuid(), Path.Combine(Path.GetTempPath(), "pwproject3_rename.PW5"), false, null, null))));
        Assert.False(m_F.Kernel.Project.Changed);
        m_F.Select(dev);
        OpenTagEditor(dev);
        m_F.Ui(() =>
        {
            m_F.Grid.Editor.Text = "NEW_TAG";
            // Commits the edit; the asserts after it do not wait, so the kernel's tag must change
            // before this call returns.
            m_F.Grid.FinishEditing(false);
            return true;
        });
        Assert.Equal("NEW_TAG", dev.Tagname);
        Assert.StartsWith("<NEW_TAG>", dev.Caption);
        Assert.True(m_F.Kernel.Project.Changed);
        // The grid cell is refreshed later, so it is polled.
        Assert.True(ProjectViewFixture.Wait(() => (string)m_F.Ui(() => m_F.Grid[m_F.Row(dev.Id), "TAG"]) == "NEW_TAG"));
    }

    [Fact]
    public void TagEditEndsOnItsOwnRowWhenADeviceAddedFromTheCatalogueIsSelected()
    {
        IQuaneVelProjectNode gw = m_F.Add(null, true, "GW_EDIT");
        m_F.Select(gw);
        OpenTagEditor(gw);
        // Types into the open editor without committing.
        m_F.Ui(() => m_F.Grid.Editor.Text = "GW-A");
        // The new device becomes the selected row while the gateway's editor is open.
        IQuaneVelProjectNode dev = m_F.Add(gw.Children.Single(), false, "DEV_EDIT");
        Assert.True(ProjectViewFixture.Wait(() => m_F.Ui(() => m_F.Grid.RowSel) == m_F.Row(dev.Id)));
        // The selection change has closed the editor.
        Assert.Null(m_F.Ui(() => m_F.Grid.Editor));
        // The typed text went to the gateway, whose row the editor was opened on, and not to the
        // newly selected device.
        Assert.Equal("GW-A", gw.Tagname);
        Assert.Equal("DEV_EDIT", dev.Tagname);
    }

    // A slow second click on the selected node's tag cell opens the editor.
    private void OpenTagEditor(IQuaneVelProjectNode node)
    {
        BindingFlags nonpublic = BindingFlags.NonPublic | BindingFlags.Instance;
        // Column 0 is the tag column; its rectangle in client coordinates comes from the grid's
        // non-public CellRect.
        System.Drawing.Rectangle rc = m_F.Ui(() => (System.Drawing.Rectangle)typeof(C1FlexGrid).GetMethod("CellRect", nonpublic).Invoke(m_F.Grid, new object[] { m_F.Row(node.Id), 0 }));
        // Two separate mouse-downs 5 pixels inside the cell, each in its own UI call, so the grid
        // handles the first before the second.
        for (int i = 0; i < 2; i++)
            m_F.Ui(() => typeof(Control).GetMethod("OnMouseDown", nonpublic).Invoke(m_F.Grid, new object[] { new MouseEventArgs(MouseButtons.Left, 1, rc.X + 5, rc.Y + 5, 0) }));
        Assert.True(ProjectViewFixture.Wait(() => m_F.Ui(() => m_F.Grid.Editor != null)));
    }

    [Fact]
    public void DeleteAsksAndRemovesAndIsRefusedWhileConnected()
    {
        IQuaneVelProjectNode channel = m_F.Add(null, true, "GW_DELETE").Children.Single();
        IQuaneVelProjectNode dev = m_F.Add(channel, false, "DEL_DEV");
        IQuaneVelProjectNode conn = m_F.Add(channel, false, "DEL_CONN");
        IQuaneVelProject p = m_F.Kernel.Project;
        // Connects one device; its state must then be Connected or Online.
        Assert.True(p.EndConnectNode(m_F.Done(p.BeginConnectNode(clsGuid.GetGuid(), conn.Id, false, false, null, null))));
        Assert.True(conn.OnlineState == QuaneVelEnumNodeOnlineState.Connected || conn.OnlineState == QuaneVelEnumNodeOnlineState.Online);

        lock (m_F.Messages) m_F.Messages.Clear();
        m_F.Select(conn);
        m_F.Key(Keys.Delete);
        // Two prompts are expected: the Yes answer to the question leads to the refusal.
        Assert.True(ProjectViewFixture.Wait(() => m_F.Messages.Count >= 2));
        Assert.Equal(new[] { "Remove node <" + conn.Caption + ">?", "It is not possible to remove devices from project, while a connection with device is open." }, m_F.Messages.ToArray());
        // The refused node stays in the project.
        Assert.NotNull(p.GetProjectNode(conn.Id));

        lock (m_F.Messages) m_F.Messages.Clear();
        // The id is kept so that the row and the node can be looked up after the node is gone.
        string id = dev.Id;
        m_F.Select(dev);
        m_F.Key(Keys.Delete);
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(id) < 0));
        Assert.Null(p.GetProjectNode(id));
        // An unconnected node gets only the question.
        Assert.Equal(new[] { "Remove node <" + dev.Caption + ">?" }, m_F.Messages.ToArray());
    }

    [Fact]
    public void PasteFromTheClipboardAddsTheNode()
    {
        IQuaneVelProjectNode channel = m_F.Add(null, true, "GW_PASTE").Children.Single();
        IQuaneVelProjectNode dev = m_F.Add(channel, false, "PASTE_DEV");
        m_F.Select(dev);
        m_F.Key(Keys.Control | Keys.C);
        // Copying sets the kernel's clipboard node to one of the same catalogue object as the
        // device.
        Assert.True(ProjectViewFixture.Wait(() => m_F.Kernel.SelectedClipboardNode != null && m_F.Kernel.SelectedClipboardNode.CatalogueObject == dev.CatalogueObject));
        // The channel has no row, so its parent, the gateway, is selected as the paste target.
        m_F.Select(channel.Parents[0]);
        m_F.Key(Keys.Control | Keys.V);
        // The pasted device lands below the channel, next to the original.
        Assert.True(ProjectViewFixture.Wait(() => channel.Children.Count == 2));
        IQuaneVelProjectNode pasted = channel.Children.First(c => c != dev);
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(pasted.Id) > m_F.Row(channel.Id)));
    }

    [Fact]
    public void ProfileStringRoundTrips()
    {
        IQuaneVelProjectNode gw = m_F.Add(null, true, "GW_PROFILE");
        IQuaneVelProjectNode dev = m_F.Add(gw.Children.Single(), false, "PROFILE_DEV");
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(dev.Id) > 0));
        IQuaneVelProfileInformation profile = (IQuaneVelProfileInformation)m_F.Addin;
        string before = profile.EndGetInformation(m_F.Done(profile.BeginGetInformation(null, null)));
        // Each setting ends with a newline, so splitting leaves an empty last element.
        string[] lines = before.Split('\n');
        Assert.Equal(new[] { "VIEWMODE=TREEVIEW", "ColSort=TAG;1", "COLLAPSED=", "" }, new[] { lines[0], lines[1], lines[3], lines[4] });
        // Column widths are pipe-separated name and width pairs starting with TAG; the width
        // itself is not fixed, so only the prefix is checked.
        Assert.StartsWith("ColWidth=TAG|", lines[2]);

        // Another layout: gateway collapsed, sorted down by address, tag column 150 wide.
        string tagwidth = lines[2].Split('|')[1];
        // Example: for "ColWidth=TAG|120|…" the width field is "120" and the replace gives
        // "ColWidth=TAG|150|…"; COLLAPSED lists the gateway's id followed by a semicolon.
        string other = "VIEWMODE=TREEVIEW\nColSort=ADDRESS;2\n" + lines[2].Replace("TAG|" + tagwidth + "|", "TAG|150|") + "\nCOLLAPSED=" + gw.Id + ";\n";
        // Setting the string alone does not yet change the view.
        Assert.True(profile.EndSetInformation(m_F.Done(profile.BeginSetInformation(other, null, null))));
        // The view takes it at the end of the next transaction (here: a node removed).
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndRemoveProjectNode(m_F.Done(p.BeginRemoveProjectNode(clsGuid.GetGuid(), dev.Id, null, null))));
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(dev.Id) < 0));
        Assert.True(ProjectViewFixture.Wait(() => m_F.Ui(() => !m_F.Grid.Rows[m_F.Row(gw.Id)].Node.Expanded)));
        // The view reports back exactly the string it was given.
        Assert.Equal(other, profile.EndGetInformation(m_F.Done(profile.BeginGetInformation(null, null))));

        // Back to the first layout.
        Assert.True(profile.EndSetInformation(m_F.Done(profile.BeginSetInformation(before, null, null))));
        // Restores the first layout for later tests; removing the gateway is the transaction that
        // applies it.
        p.EndRemoveProjectNode(m_F.Done(p.BeginRemoveProjectNode(clsGuid.GetGuid(), gw.Id, null, null)));
        Assert.True(ProjectViewFixture.Wait(() => m_F.Row(gw.Id) < 0));
    }
}
