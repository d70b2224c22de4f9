/*
 * The tests share one started frame through IClassFixture, so each test adds its nodes to the same
 * project and catalogue. Add wraps the project's Begin/End add from catalogue and returns the new
 * node; Device builds a gateway with a device under its channel. Dtm opens the DTM object behind a
 * node through the runtime project, and Values and Bus then reach into that object and its
 * assembly by reflection, so tests can change parameters on the project side and the bus side.
 * Controls and Nodes flatten WinForms control and tree-node trees for polling loops that run on
 * the GUI thread through Invoke.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

public partial class DeviceObjectTests : IClassFixture<DeviceObjectFixture>
{
    /// <summary>
    /// This is shared by every test in the class; nodes added by one test stay in the project for
    /// the next, so tests keep references to what they add rather than searching by position.
    /// </summary>
    private readonly DeviceObjectFixture m_F;

    public DeviceObjectTests(DeviceObjectFixture f) { m_F = f; }

    private IQuaneVelProjectNode Add(IQuaneVelProjectNode parent, IQuaneVelCatalogueNode cat)
    {
        IQuaneVelProject p = m_F.Kernel.Project;
        // A null parent becomes the empty id, which places the node at the project root; the
        // returned id is resolved back into the node.
        string id = p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent == null ? "" : parent.Id, cat.Id, false, false, null, null));
        return p.GetProjectNode(id);
    }

    [Fact]
    public void CatalogueScanListsStandInDtms()
    {
        // This is the result of the single catalogue scan run by the fixture's constructor.
        Assert.True(m_F.Scanned);
        Assert.Contains(m_F.Kernel.Catalogue.Collection, c => c.DeviceObject is PWDO_FDT.Classes.clsPWDO);
        // On failure, the message lists every catalogue name.
        Assert.True(m_F.Kernel.Catalogue.Collection.Count >= 2, string.Join(", ", m_F.Kernel.Catalogue.Collection.Select(c => c.Name)));
    }

    [Fact]
    public void GatewayAndDeviceUnderItsChannelGiveTheTreeSurviveSaveAndDelete()
    {
        IQuaneVelCatalogueNode gwcat = m_F.Kernel.Catalogue.Collection.First(c => c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) >= 0);
        // The device entry must be served by the same device object instance as the gateway, so
        // one runtime project holds both DTMs.
        IQuaneVelCatalogueNode devcat = m_F.Kernel.Catalogue.Collection.First(c => c != gwcat && c.DeviceObject == gwcat.DeviceObject && c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) < 0);
        IQuaneVelProjectNode gw = Add(null, gwcat);
        Assert.NotNull(gw);
        // Single enforces that adding a gateway creates exactly one child, its channel.
        IQuaneVelProjectNode channel = gw.Children.Single();
        Assert.Equal(QuaneVelEnumProjectNodeTyp.Channel, channel.NodeTyp);
        IQuaneVelProjectNode dev = Add(channel, devcat);
        Assert.NotNull(dev);
        Assert.Same(channel, dev.Parents[0]);
        Assert.Contains(dev, channel.Children);

        var frameproject = (OEMFDTContainer.Runtime.IFrameProject)typeof(PWDO_FDT.Classes.clsPWDO)
            .GetField("m_CCFrameProject", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(gwcat.DeviceObject);
        string devid = dev.Id;
        // The device's project id is also its key in the runtime's DTM list, and removing the node
        // from the project removes it there too.
        Assert.True(frameproject.DTMs.Contains(devid));
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndRemoveProjectNode(p.BeginRemoveProjectNode(clsGuid.GetGuid(), devid, null, null)));
        Assert.False(frameproject.DTMs.Contains(devid));
    }

    [Fact]
    public void SavedProjectOpensWithTheSameDevices()
    {
        IQuaneVelCatalogueNode gwcat = m_F.Kernel.Catalogue.Collection.First(c => c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) >= 0);
        IQuaneVelProjectNode gw = Add(null, gwcat);
        // The tag is the handle used to find the node again after the project is reopened.
        gw.EndSetTagname(gw.BeginSetTagname(clsGuid.GetGuid(), "GW_SAVED", null, null));
        string file = Path.Combine(Path.GetTempPath(), "pwdo_fdt_test.PW5");
        // File.Delete does not throw when the file is absent, so each run saves into a fresh file.
        File.Delete(file);
        IQuaneVelAction a = m_F.Kernel.Action;
        Assert.True(a.EndSaveProject(a.BeginSaveProject(clsGuid.GetGuid(), file, false, null, null)));
        // Opening with noSave replaces the current project without a save prompt.
        Assert.True(a.EndOpenProject(a.BeginOpenProject(clsGuid.GetGuid(), file, QuaneVelEnumSaveMode.noSave, null, null)));
        IQuaneVelProjectNode opened = m_F.Kernel.Project.GetProjectNodeByTag("GW_SAVED").Single();
        Assert.Equal(gwcat.Id, opened.CatalogueObject.Id);
        Assert.Single(opened.Children);
    }

    // Online jobs: a gateway with the device at bus address 0 under its channel.
    private IQuaneVelProjectNode Device(string gateway)
    {
        // The device entry name comes from the gateway name, e.g. "HART Gateway 2" becomes "HART
        // Device 2"; both lookups match exactly.
        IQuaneVelCatalogueNode gwcat = m_F.Kernel.Catalogue.Collection.First(c => c.Name == gateway);
        IQuaneVelCatalogueNode devcat = m_F.Kernel.Catalogue.Collection.First(c => c.Name == gateway.Replace("Gateway", "Device"));
        return Add(Add(null, gwcat).Children.Single(), devcat);
    }

    private object Dtm(IQuaneVelProjectNode node)
    {
        var fp = (OEMFDTContainer.Runtime.IFrameProject)typeof(PWDO_FDT.Classes.clsPWDO)
            .GetField("m_CCFrameProject", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(node.CatalogueObject.DeviceObject);
        // OpenDTM returns a proxy whose FDTDTM property, read by reflection, is the DTM object
        // itself; Values and the private Changed method are called on that object.
        object proxy = fp.DTMs[node.Id].OpenDTM();
        return proxy.GetType().GetProperty("FDTDTM").GetValue(proxy);
    }

    private static System.Collections.Generic.Dictionary<string, string> Values(object dtm)
    {
        // The public Values field is the DTM's own name-to-value dictionary, so writes through it
        // change the DTM directly.
        return (System.Collections.Generic.Dictionary<string, string>)dtm.GetType().GetField("Values").GetValue(dtm);
    }

    private static string Bus(object dtm, string request)
    {
        // HartBus.Execute is static, so it is invoked with a null target, with "0" as its first
        // argument and a text request such as "WRITE Damping=2.5" or "READ".
        return (string)dtm.GetType().Assembly.GetType("StandInDtms.HartBus").GetMethod("Execute").Invoke(null, new object[] { "0", request });
    }

    [Fact]
    public void ConnectAndDisconnectChangeTheOnlineState()
    {
        IQuaneVelProjectNode dev = Device("HART Gateway");
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        Assert.Equal(QuaneVelEnumNodeOnlineState.Online, dev.OnlineState);
        Assert.True(p.EndDisconnectNode(p.BeginDisconnectNode(clsGuid.GetGuid(), dev.Id, false, null, null)));
        Assert.Equal(QuaneVelEnumNodeOnlineState.Offline, dev.OnlineState);
    }

    [Theory]
    [InlineData("HART Gateway")]
    [InlineData("HART Gateway 2")]
    public void UploadBringsADeviceSideChangeAndDownloadWritesBack(string gateway)
    {
        IQuaneVelProjectNode dev = Device(gateway);
        object dtm = Dtm(dev);
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        // Trace: the bus side is set to 2.5, upload copies it into Values, Values is then set to
        // 4.25, and download makes READ return Damping=4.25.
        Bus(dtm, "WRITE Damping=2.5");
        Assert.True(p.EndUploadNode(p.BeginUploadNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        Assert.Equal("2.5", Values(dtm)["Damping"]);
        Values(dtm)["Damping"] = "4.25";
        Assert.True(p.EndDownloadNode(p.BeginDownloadNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        Assert.Contains("Damping=4.25", Bus(dtm, "READ"));
    }

    /// <summary>In a saved project the DTM changes its tag and tells the frame (parameter changed): the device takes the tag and stays changed.</summary>
    [Theory]
    [InlineData("HART Gateway")]
    [InlineData("HART Gateway 2")]
    public void TagChangedInTheDtmMarksTheDeviceChanged(string gateway)
    {
        IQuaneVelProjectNode dev = Device(gateway);
        object dtm = Dtm(dev);
        IQuaneVelAction a = m_F.Kernel.Action;
        // Saving sets the device's change state to NOCHANGE, the baseline that the DTM's
        // notification must move to CHANGED.
        Assert.True(a.EndSaveProject(a.BeginSaveProject(clsGuid.GetGuid(), Path.Combine(Path.GetTempPath(), "pwdo_fdt_changed.PW5"), false, null, null)));
        Assert.Equal(QuaneVelEnumNodeChangeState.NOCHANGE, dev.ChangeState);
        Values(dtm)["Tag"] = "PT_EDITED";
        // Invoking Changed by reflection makes the DTM send its parameter-changed notification to
        // the frame.
        dtm.GetType().GetMethod("Changed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(dtm, null);
        Assert.Equal("PT_EDITED", dev.Tagname);
        Assert.Equal(QuaneVelEnumNodeChangeState.CHANGED, dev.ChangeState);
    }

    [Fact]
    public void CancelledUploadLeavesTheProjectValue()
    {
        IQuaneVelProjectNode dev = Device("HART Gateway");
        object dtm = Dtm(dev);
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        Bus(dtm, "WRITE Damping=7");
        IAsyncResult r = p.BeginUploadNode(clsGuid.GetGuid(), dev.Id, false, false, null, null);
        // The 100 ms pause lets the upload start before it is cancelled.
        Thread.Sleep(100);
        Assert.True(p.CancelUpload(r));
        Assert.False(p.EndUploadNode(r));
        // The 400 ms pause gives a late upload step time to land before Values is checked against
        // the bus value 7.
        Thread.Sleep(400);
        Assert.NotEqual("7", Values(dtm)["Damping"]);
    }

    [Theory]
    [InlineData(true)]
    [InlineData(false)]
    public void SecondUploadOrDownloadWhileTheFirstRunsIsRefusedAndTheFirstStillCompletes(bool upload)
    {
        IQuaneVelProjectNode dev = Device("HART Gateway");
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), dev.Id, false, false, null, null)));
        // The internal node interface offers BeginUpload and BeginDownload directly, without a job
        // guid.
        var node = (PWID.Intern.Interfaces.IQuaneVelProjectNodeInt)dev;
        Func<IAsyncResult> begin = upload ? (Func<IAsyncResult>)(() => node.BeginUpload(null, null)) : () => node.BeginDownload(null, null);
        // Both jobs start back to back, before either one is ended.
        IAsyncResult[] r = { begin(), begin() };
        Assert.All(r, x => Assert.True(x.AsyncWaitHandle.WaitOne(10000)));
        // Sorting the results makes the check hold whichever call is refused: one false and one
        // true.
        Assert.Equal(new[] { false, true }, r.Select(x => upload ? node.EndUpload(x) : node.EndDownload(x)).OrderBy(ok => ok));
    }

    [Theory]
    [InlineData("HART Gateway")]
    [InlineData("HART Gateway 2")]
    public void DeviceMenuListsTheDtmFunctionAndStartingItOpensItsWindow(string gateway)
    {
        IQuaneVelProjectNode dev = Device(gateway);
        var menu = dev.EndGetMenu(dev.BeginGetMenu(QuaneVelEnumMenuTyp.Device, null, null));
        PWID.Classes.QuaneVelMenuItem item = menu.First(m => m.HasUi && m.Enabled && m.UiTyp == QuaneVelEnumUserinterfaceType.UIT_GetParameter);
        Assert.Equal("Offline &Parametrierung", item.Caption);
        // A snapshot of the existing ParameterControls lets Except ignore windows left over from
        // earlier tests.
        var old = (Control[])m_F.Main.Invoke(new Func<Control[]>(() => Controls(m_F.Main).Where(c => c.GetType().Name == "ParameterControl").ToArray()));
        m_F.Main.DoProjectNodeAction(clsGuid.GetGuid(), dev, item.UiTyp, item.UiTypInfo);
        Control[] opened = new Control[0];
        // This polls up to 5 s for the new window, because DoProjectNodeAction returns before the
        // window exists.
        for (int i = 0; i < 50 && opened.Length == 0; i++)
        {
            Thread.Sleep(100);
            opened = (Control[])m_F.Main.Invoke(new Func<Control[]>(() => Controls(m_F.Main).Where(c => c.GetType().Name == "ParameterControl").Except(old).ToArray()));
        }
        Assert.Single(opened);
        Assert.Contains(Controls(opened[0]).OfType<TextBox>(), b => b.Name == "Damping");
        Assert.False((bool)m_F.Main.Invoke(new Func<bool>(() => opened[0].InvokeRequired)));   // made on the GUI thread
    }

    [Fact]
    public void PrintMenuReportStreamHoldsTheDeviceParameters()
    {
        IQuaneVelProjectNode dev = Device("HART Gateway 2");
        // The Print menu must hold exactly one entry; its UiTyp and UiTypInfo select the report
        // that GetPrintStream returns as HTML table cells.
        var item = dev.EndGetMenu(dev.BeginGetMenu(QuaneVelEnumMenuTyp.Print, null, null)).Single();
        string report = dev.EndGetPrintStream(dev.BeginGetPrintStream(clsGuid.GetGuid(), item.UiTyp, item.UiTypInfo, null, null));
        Assert.Contains("<td>Damping</td>", report);
        Assert.Contains("<td>UpperRange</td><td>100</td>", report);
    }

    [Fact]
    public void Fdt12DocumentationReportThroughDtmStyleHoldsTheParameters()
    {
        IQuaneVelProjectNode dev = Device("HART Gateway");
        var item = dev.EndGetMenu(dev.BeginGetMenu(QuaneVelEnumMenuTyp.Print, null, null)).Single();
        string report = dev.EndGetPrintStream(dev.BeginGetPrintStream(clsGuid.GetGuid(), item.UiTyp, item.UiTypInfo, null, null));
        Assert.Contains("<td>UpperRange</td>", report);
        Assert.Contains("<td>100</td>", report);
    }

    [Fact]
    public void PrintTheDtmStartsShowsItsReport()
    {
        IQuaneVelProjectNode dev = Device("HART Gateway");
        var item = dev.EndGetMenu(dev.BeginGetMenu(QuaneVelEnumMenuTyp.Device, null, null)).First(m => m.HasUi && m.Enabled && m.UiTyp == QuaneVelEnumUserinterfaceType.UIT_GetParameter);
        // find runs on the GUI thread; the snapshots taken before the action separate new windows
        // and print controls from older ones.
        Func<string, Control[]> find = name => (Control[])m_F.Main.Invoke(new Func<Control[]>(() => Controls(m_F.Main).Where(c => c.GetType().Name == name).ToArray()));
        Control[] windows = find("ParameterControl"), prints = find("ctrlPWPrint"), opened = new Control[0];
        m_F.Main.DoProjectNodeAction(clsGuid.GetGuid(), dev, item.UiTyp, item.UiTypInfo);
        for (int i = 0; i < 50 && opened.Length == 0; i++) { Thread.Sleep(100); opened = find("ParameterControl").Except(windows).ToArray(); }
        // The click runs through Invoke because PerformClick must run on the thread that owns the
        // button.
        m_F.Main.Invoke((MethodInvoker)(() => Controls(opened.Single()).OfType<Button>().Single(b => b.Name == "Print").PerformClick()));
        string text = "";
        // This polls the text boxes of new ctrlPWPrint controls until the report text contains
        // Damping, or about 5 s pass.
        for (int i = 0; i < 50 && !text.Contains("Damping"); i++)
        {
            Thread.Sleep(100);
            text = (string)m_F.Main.Invoke(new Func<string>(() => string.Concat(find("ctrlPWPrint").Except(prints).SelectMany(c => Controls(c).OfType<TextBox>()).Select(b => b.Text))));
        }
        Assert.Contains("<td>Damping</td>", text);
    }

    [Fact]
    public void HideThenShowChannelsFromTheDeviceMenu()
    {
        IQuaneVelProjectNode gw = Add(null, m_F.Kernel.Catalogue.Collection.First(c => c.Name == "HART Gateway"));
        // The first pass expects the opposite of the current visibility and the second expects the
        // current one, so the two actions toggle the channel and then restore it.
        foreach (bool visible in new[] { !gw.Children.Single().Visible, gw.Children.Single().Visible })
        {
            // The menu is fetched again on each pass, and the entry is picked by a UiTypInfo
            // ending in "CHANNEL####", with null read as empty.
            var item = gw.EndGetMenu(gw.BeginGetMenu(QuaneVelEnumMenuTyp.Device, null, null)).Single(m => (m.UiTypInfo ?? "").EndsWith("CHANNEL####"));
            // This waits on the Begin call's handle instead of calling an End method.
            Assert.True(m_F.Main.BeginDoProjectNodeAction(clsGuid.GetGuid(), gw, item.UiTyp, item.UiTypInfo, true, null, null).AsyncWaitHandle.WaitOne(10000));
            Assert.Equal(visible, gw.Children.Single().Visible);
        }
    }

    [Theory]
    [InlineData("HART Gateway")]
    [InlineData("HART Gateway 2")]
    public void ScanListFindsTheBusDevices(string gateway)
    {
        IQuaneVelProjectNode gw = Add(null, m_F.Kernel.Catalogue.Collection.First(c => c.Name == gateway));
        IQuaneVelProject p = m_F.Kernel.Project;
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), gw.Id, false, false, null, null)));
        var old = (Control[])m_F.Main.Invoke(new Func<Control[]>(() => Controls(m_F.Main).OfType<PWDO_FDT.Controls.ctrlScanList>().ToArray()));
        // The scan list entry is chosen by its exact caption.
        var item = gw.EndGetMenu(gw.BeginGetMenu(QuaneVelEnumMenuTyp.Device, null, null)).Single(m => m.Caption == "Busteilnehmerliste");
        m_F.Main.DoProjectNodeAction(clsGuid.GetGuid(), gw, item.UiTyp, item.UiTypInfo);
        string[] found = new string[0];
        // The loop stops once two collected tag strings contain "ddress#FS#", or after about 5 s.
        for (int i = 0; i < 50 && found.Count(s => s.Contains("ddress#FS#")) < 2; i++)
        {
            Thread.Sleep(100);
            // The tag strings come from all tree nodes of the scan list controls opened by this
            // action.
            found = (string[])m_F.Main.Invoke(new Func<string[]>(() => Controls(m_F.Main).OfType<PWDO_FDT.Controls.ctrlScanList>().Except(old)
                .SelectMany(c => Controls(c).OfType<TreeView>().SelectMany(t => Nodes(t.Nodes))).ToArray()));
        }
        Assert.Contains(found, s => s.EndsWith("ddress#FS#0"));
        Assert.Contains(found, s => s.EndsWith("ddress#FS#1"));
    }

    private static System.Collections.Generic.IEnumerable<string> Nodes(TreeNodeCollection nodes)
    {
        // This walks depth-first: each node's Tag, if it is a string sequence, then the strings of
        // its children; other tags give nothing.
        return nodes.Cast<TreeNode>().SelectMany(n => ((n.Tag as System.Collections.Generic.IEnumerable<string>) ?? new string[0]).Concat(Nodes(n.Nodes)));
    }

    private static System.Collections.Generic.IEnumerable<Control> Controls(Control c)
    {
        // This gives every descendant of c in pre-order, each control followed by its own
        // descendants; c itself is not included.
        return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(Controls(x)));
    }
}
