using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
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
    public readonly Control View;
    public readonly C1FlexGrid Grid;

    public PlantFixture()
    {
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        // The frame's internal registry and settings helpers, as its own tests use them.
        Assembly frame = typeof(frmMain).Assembly;
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply").Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
        Type si = frame.GetType("QuaneVelFrame.clsSystemInformation");
        Directory.CreateDirectory((string)si.GetProperty("CommonAppSettingsPath").GetValue(Activator.CreateInstance(si, true)));
        frmMain main = null;
        ManualResetEvent created = new ManualResetEvent(false), started = new ManualResetEvent(false);
        Thread t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            main.ShowMessageBoxValidEvent += (s, e) => { lock (Messages) Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Yes; e.Cancel = true; };
            main.InitialiseFinishedEvent += (s, e) => started.Set();
            created.Set();
            Application.Run(main);
        });
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        created.WaitOne();
        Main = main;
        started.WaitOne(60000);
        // The frame gives its add-ins no language yet (so no captions): set it as the frame would,
        // then open the window as the frame's View menu entry does.
        IQuaneVelAddinKernel addin = Main.AddinCollection.First(a => ((IQuaneVelDescriptor)a).Id == "{46D40014-EF62-42a1-82D9-83CEF704E978}");
        Assert.True(addin.EndSetLanguage(addin.BeginSetLanguage(1033, null, null)));
        Main.BeginShowWindow(clsGuid.GetGuid(false), (IQuaneVelDescriptor)addin, QuaneVelEnumUserinterfaceType.UserControl, "####PLANTVIEWLOAD####", null, null);
        Assert.True(Wait(() => Window() != null));
        View = ((Control)Window()).Controls[0];
        Grid = (C1FlexGrid)Field("gridData");
    }

    public ToolStripMenuItem ViewItem()
    {
        ToolStripMenuItem view = (ToolStripMenuItem)Main.MainMenuStrip.Items.Cast<ToolStripItem>().First(i => i.Text == "&View");
        return view.DropDownItems.OfType<ToolStripMenuItem>().FirstOrDefault(i => i.Text == "&Plant view");
    }

    public IQuaneVelWindow Window() => Main.WindowCollection.FirstOrDefault(w => w.UiTypInfo == "####PLANTVIEWLOAD####");

    public object Field(string name) => View.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(View);

    public T Ui<T>(Func<T> f) => (T)Main.Invoke(f);

    public static bool Wait(Func<bool> cond)
    {
        for (int i = 0; i < 100 && !cond(); i++) Thread.Sleep(100);
        return cond();
    }

    /// <summary>Grid row whose TAG cell holds the text, -1 if none.</summary>
    public int Row(string tag) => Ui(() => Enumerable.Range(1, Grid.Rows.Count - 1).Where(r => (string)Grid[r, "TAG"] == tag).DefaultIfEmpty(-1).First());

    public IQuaneVelPlantNode Add(string caption)
    {
        IQuaneVelPlant plant = Main.QuaneVelKernel.Plant;
        return plant.EndAddPlantNode(plant.BeginAddPlantNode(clsGuid.GetGuid(), null, null, caption, null, null, null, null));
    }

    public void Dispose() { }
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
        Assert.True(PlantFixture.Wait(() => m_F.Row("Shown") > 0));
        Assert.Equal(node.Id, m_F.Ui(() => m_F.Grid[m_F.Row("Shown"), "NODEID"]));
        // The "<New root entry>" row stays last.
        Assert.Equal(m_F.Field("m_PlantRootName"), m_F.Ui(() => m_F.Grid[m_F.Grid.Rows.Count - 1, "TAG"]));
    }

    [Fact]
    public void TypedRootEntryCreatesPlantNode()
    {
        m_F.Ui(() =>
        {
            Assert.True(m_F.Grid.StartEditing(m_F.Grid.Rows.Count - 1, 0));
            m_F.Grid.Editor.Text = "Typed";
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
        m_F.Ui(() => { m_F.Grid.Select(m_F.Row("Gone"), 0); return true; });
        Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.SelectedPlantNode == node));
        m_F.Ui(() => m_F.View.GetType().GetMethod("gridData_KeyDown", BindingFlags.NonPublic | BindingFlags.Instance)
            .Invoke(m_F.View, new object[] { m_F.Grid, new KeyEventArgs(Keys.Delete) }));
        Assert.Contains(m_F.Messages, m => m.Contains("Gone"));
        Assert.True(PlantFixture.Wait(() => m_F.Main.QuaneVelKernel.Plant.GetPlantNode(node.Id) == null));
        Assert.True(PlantFixture.Wait(() => m_F.Row("Gone") < 0));
    }
}

public class TmpProbe : IClassFixture<PlantFixture>
{
    private readonly PlantFixture m_F;
    public TmpProbe(PlantFixture f) { m_F = f; }
    [Fact]
    public void Probe()
    {
        var cat = m_F.Main.QuaneVelKernel.Catalogue.Collection;
        string s = cat.Count + ": " + string.Join(";", cat.Select(c => c.Id + "/" + c.RequiredProtocols.Count));
        var root = cat.FirstOrDefault(c => c.RequiredProtocols.Count == 0);
        string id = "";
        try { id = m_F.Main.QuaneVelKernel.Project.EndAddProjectNodeFromCatalogue(m_F.Main.QuaneVelKernel.Project.BeginAddProjectNodeFromCatalogue("", "", root?.Id, false, false, null, null)); } catch (Exception e) { id = e.ToString(); }
        Assert.True(false, s + " => " + id + " | " + string.Join(";", m_F.Messages));
    }
}
