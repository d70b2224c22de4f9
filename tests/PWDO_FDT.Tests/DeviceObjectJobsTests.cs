/*
 * Tests in the partial DeviceObjectTests class drive the shared frame through its kernel's
 * Begin/End pairs. They move a device to a second gateway, once through the project and once
 * through the gateway DTM's topology interface, add devices under an FDT 2 gateway channel and
 * connect them, and open the catalogue node's info window. Two tests read the private
 * m_CCFrameProject field of the clsPWDO device object by reflection to see the FDT runtime's side
 * of the project.
 */
using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

/// <summary>Moving a device to another gateway; the catalogue node's about box; child addresses.</summary>
public partial class DeviceObjectTests
{
    [Fact]
    public void MovedDeviceHangsUnderTheNewGatewayInTheFrameProject()
    {
        IQuaneVelProjectNode gw1 = Add(null, m_F.Catalogue("HART Gateway")), gw2 = Add(null, m_F.Catalogue("HART Gateway"));
        // An exact name match is needed here, because Catalogue("HART Device") uses Contains and
        // would also match "HART Device 2".
        IQuaneVelProjectNode dev = Add(gw1.Children.Single(), m_F.Kernel.Catalogue.Collection.First(c => c.Name == "HART Device"));
        IQuaneVelProject p = m_F.Kernel.Project;
        // The device is moved by id onto gw2's only child, its channel; End returns true on
        // success.
        Assert.True(p.EndMoveProjectNode(p.BeginMoveProjectNode(clsGuid.GetGuid(), dev.Id, gw2.Children.Single().Id, null, null)));
        // The device hangs under a channel, and the channel hangs under the gateway, so two
        // Parents hops lead to gw2.
        Assert.Same(gw2, dev.Parents[0].Parents[0]);
        // The device object belongs to the catalogue entry, so its runtime project can be checked
        // for the device's comm channel toward gw2 after the move.
        var fp = (OEMFDTContainer.Runtime.IFrameProject)typeof(PWDO_FDT.Classes.clsPWDO)
            .GetField("m_CCFrameProject", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(dev.CatalogueObject.DeviceObject);
        Assert.Equal("HART Channel 1", fp.Topology.AllNodes[dev.Id].GetCommChannelID(gw2.Id));
    }

    /// <summary>The gateway's DTM moves the device (FDT 1.2 IFdtTopology.MoveChild): the runtime's NodeMoved reaches the project.</summary>
    [Fact]
    public void DeviceItsGatewayMovesHangsUnderTheNewChannel()
    {
        // An exact name match is used, since Contains("HART Gateway") would also match "HART
        // Gateway 2".
        Func<IQuaneVelProjectNode> gateway = () => Add(null, m_F.Kernel.Catalogue.Collection.First(c => c.Name == "HART Gateway"));
        IQuaneVelProjectNode gw1 = gateway(), gw2 = gateway(), dev = Add(gw1.Children.Single(), m_F.Catalogue("HART Device"));
        var fp = (OEMFDTContainer.Runtime.IFrameProject)typeof(PWDO_FDT.Classes.clsPWDO)
            .GetField("m_CCFrameProject", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(dev.CatalogueObject.DeviceObject);
        // The runtime's DTM entry for gw1 is an IDtmSite, and its Container is the object that
        // carries IFdtTopology.
        var topology = (Jigfdt.Fdt100.IFdtTopology)((OEMFDTContainer.Runtime.Hosting.IDtmSite)fp.DTMs[gw1.Id]).Container;
        // The target is written as the gateway id, a slash, then the channel name.
        Assert.True(topology.MoveChild(dev.Id, gw2.Id + "/HART Channel 1"));
        // The frame project is checked without calling the project's move, so only the runtime's
        // notification can have moved the node.
        Assert.Same(gw2.Children.Single(), dev.Parents[0]);
        Assert.Contains(dev, gw2.Children.Single().Children);
    }

    /// <summary>An FDT 2 gateway gives the devices added (as the frame adds them) the next free addresses; at the third one no bus device answers.</summary>
    [Fact]
    public void Fdt2GatewaysDevicesShowTheirAddressesAndOneWithoutBusDeviceDoesNotConnect()
    {
        IQuaneVelProject p = m_F.Kernel.Project;
        IQuaneVelProjectNode channel = Add(null, m_F.Catalogue("HART Gateway 2")).Children.Single();
        // This overload of BeginAddProjectNodeFromCatalogue takes no bool flags, unlike the one
        // that Add uses.
        Func<IQuaneVelProjectNode> add = () => p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), channel.Id, m_F.Catalogue("HART Device 2").Id, null, null)));
        IQuaneVelProjectNode[] devs = { add(), add(), add() };
        // Three adds in a row get the addresses 0, 1 and 2, in that order.
        Assert.Equal(new[] { "0", "1", "2" }, devs.Select(d => d.Address));
        Assert.True(p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), devs[1].Id, false, false, null, null)));
        // ThrowsAny accepts an exception of any type from either the Begin or the End call.
        Assert.ThrowsAny<Exception>(() => p.EndConnectNode(p.BeginConnectNode(clsGuid.GetGuid(), devs[2].Id, false, false, null, null)));
    }

    /// <summary>The catalogue add-in's Info: the frame's modal window of type 21 (DTMInfoDialog) for the catalogue node.</summary>
    [Fact]
    public void CatalogueNodeInfoShowsTheDtmVersionData()
    {
        IQuaneVelUIKernel ui = m_F.Main;
        // The call is not ended here; r is kept so the test can wait for the modal window to
        // close.
        IAsyncResult r = ui.BeginShowModalWindow(clsGuid.GetGuid(), m_F.Catalogue("HART Gateway 2"), QuaneVelEnumUserinterfaceType.DTMInfoDialog, "", null, null, null);
        // Each row reads as item text, then ": ", then the first subitem; the walk runs on the GUI
        // thread through Invoke because it touches WinForms controls.
        Func<string[]> rows = () => (string[])m_F.Main.Invoke(new Func<string[]>(() => Application.OpenForms.Cast<Form>().SelectMany(Controls)
            .OfType<PWDO_FDT.Controls.ctrlAboutCatalogueNode>().SelectMany(Controls).OfType<ListView>().SelectMany(l => l.Items.Cast<ListViewItem>())
            .Select(i => i.Text + ": " + i.SubItems[1].Text).ToArray()));
        string[] found = new string[0];
        // This polls up to 50 times at 100 ms each, about 5 s, until any row shows up.
        for (int i = 0; i < 50 && found.Length == 0; i++) { Thread.Sleep(100); found = rows(); }
        Assert.Contains("Device: HART Gateway 2", found);
        // Closing the form that holds the about control ends the modal call, which sets r's wait
        // handle.
        m_F.Main.Invoke((MethodInvoker)(() => Application.OpenForms.Cast<Form>().First(f => Controls(f).Any(c => c is PWDO_FDT.Controls.ctrlAboutCatalogueNode)).Close()));
        Assert.True(r.AsyncWaitHandle.WaitOne(10000));
    }
}
