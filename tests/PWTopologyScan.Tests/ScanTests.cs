/*
 * Drives the topology scan window inside a running frame the way a user would. Each test starts a
 * new project holding one gateway from the catalogue. Most tests open the scan window from the
 * project tree menu, click its buttons on the GUI thread and poll until the scan or add settles.
 * Private members of the window, its scan engine and its tree nodes are reached by reflection, so
 * tests can read engine state and call context-menu handlers directly. All tests of the "Frame"
 * collection share one frame, kernel and catalogue, so each test relies on earlier ones having
 * closed their windows and on Dispose removing the saved device assignment file. One theory builds
 * scan add actions by hand against Moq gateway nodes to check how a failing address write ends an
 * add.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Moq;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

namespace PWTopologyScan.Tests
{
    /// <summary>The scan window in the started frame, opened from the project tree menu, on the stand-in gateway.</summary>
    [Collection("Frame")]
    public class ScanTests : IClassFixture<DeviceObjectFixture>, IDisposable
    {
        /// <summary>
        /// The shared fixture with the started frame (Main), its kernel and a catalogue lookup by
        /// name.
        /// </summary>
        private readonly DeviceObjectFixture m_F;

        /// <summary>
        /// xUnit creates the fixture once for this class and hands the same instance to the
        /// constructor for each test, while the class itself is new for each test.
        /// </summary>
        public ScanTests(DeviceObjectFixture f) { m_F = f; }

        /// <summary>A saved assignment that a test wrote goes when it is done.</summary>
        public void Dispose() => System.IO.File.Delete(((IQuaneVelUIKernel)m_F.Main).SystemInformation.CommonAppSettingsPath + "PWScanAssignmentList.dat");

        /// <summary>
        /// Replaces the current project with a new one, discarding the old one unsaved (noSave). It
        /// then adds the named catalogue entry at the top level (empty parent id) and returns the
        /// created node. Each Begin is ended at once, so every step has finished before the next
        /// one runs; callers take the node's single child as the channel.
        /// </summary>
        private IQuaneVelProjectNode Gateway(string name)
        {
            IQuaneVelAction a = m_F.Kernel.Action;
            a.EndNewProject(a.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null));
            IQuaneVelProject p = m_F.Kernel.Project;
            string id = p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), "", m_F.Catalogue(name).Id, false, false, null, null));
            return p.GetProjectNode(id);
        }

        /// <summary>
        /// Runs the delegate on the frame's GUI thread through Control.Invoke and returns its
        /// result. Tests run on another thread, so every access to WinForms controls goes through
        /// this.
        /// </summary>
        private T OnGui<T>(Func<T> f) { return (T)m_F.Main.Invoke(f); }

        /// <summary>
        /// A lazy depth-first walk over all descendants of c, not c itself: each child comes before
        /// its own descendants. It is enumerated by the caller, so it must run inside OnGui.
        /// </summary>
        private static IEnumerable<Control> Controls(Control c)
        {
            return c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(Controls(x)));
        }

        /// <summary>Clicks "Advanced Scan" in the project tree menu (host PC row: no node) and gives the scan window it opens.</summary>
        private ctrlTopologyScan OpenScan()
        {
            // The frame builds the project tree menu in its non-public MenuItems method. A null
            // node gives the menu of the host PC row, as a right-click on that row would.
            var items = OnGui(() => (List<ToolStripItem>)typeof(QuaneVelFrame.frmMain).GetMethod("MenuItems", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(m_F.Main, new object[] { QuaneVelEnumMenuTyp.ProjectTree, null }));
            // Single fails the test at once if the entry is missing or appears twice.
            ToolStripItem item = items.Single(i => i.Text == "Advanced Scan");
            Assert.True(item.Enabled);
            // Snapshot of the scan windows already open, so the new one can be told apart. found
            // starts equal to old, so the loop below keeps polling until the count changes.
            ctrlTopologyScan[] old = OnGui(() => Controls(m_F.Main).OfType<ctrlTopologyScan>().ToArray()), found = old;
            // The click can return before the window exists, so the loop polls up to 100 times
            // every 100 ms, about 10 s.
            OnGui(() => { item.PerformClick(); return 0; });
            for (int i = 0; i < 100 && found.Length == old.Length; i++)
            {
                Thread.Sleep(100);
                found = OnGui(() => Controls(m_F.Main).OfType<ctrlTopologyScan>().ToArray());
            }
            // Except drops the earlier windows; Single fails if no new window, or more than one,
            // appeared in time.
            return found.Except(old).Single();
        }

        /// <summary>A click on the button, also while another tab of the frame is in front.</summary>
        private void Click(Button b)
        {
            // Invokes the protected OnClick instead of PerformClick, because PerformClick raises
            // no click for a button that cannot be selected, e.g. one on a tab that is not in
            // front.
            OnGui(() => typeof(Button).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(b, new object[] { EventArgs.Empty }));
        }

        /// <summary>
        /// Polls up to 300 times every 100 ms, about 30 s, and returns one last check, so a
        /// condition that turns true during the final sleep still passes. The condition runs on the
        /// test thread, so GUI reads inside it need OnGui.
        /// </summary>
        private static bool Wait(Func<bool> done)
        {
            for (int i = 0; i < 300 && !done(); i++) Thread.Sleep(100);
            return done();
        }

        /// <summary>A new project with the gateway, its scan window started.</summary>
        private ctrlTopologyScan Scan(string gateway, out IQuaneVelProjectNode channel)
        {
            // Single: the gateway entry is expected to come with exactly one child, the channel
            // the scan fills.
            channel = Gateway(gateway).Children.Single();
            ctrlTopologyScan scan = OpenScan();
            Start(scan, channel);
            return scan;
        }

        /// <summary>The scan window's Start, until the device at address 0 is added, the scan has ended and the gateway is
        /// disconnected again.</summary>
        private void Start(ctrlTopologyScan scan, IQuaneVelProjectNode ch)
        {
            // Find with true also searches nested controls; [0] takes the first match.
            Click((Button)OnGui(() => scan.Controls.Find("btStart", true)[0]));
            // All three conditions must hold together: PT-101 is in the project, the engine has no
            // scan active, and the gateway (the channel's first parent) is offline again. Waiting
            // only for the device would let the next step run while the connection is still open.
            // On timeout, the message gives the device count.
            Assert.True(Wait(() => ch.Children.Any(c => c.Tagname == "PT-101") && !Engine(scan).ScanActive && ch.Parents[0].OnlineState == QuaneVelEnumNodeOnlineState.Offline), "devices: " + ch.Children.Count);
        }

        /// <summary>The window's Close button; the window is gone when it has unloaded.</summary>
        private void Close(ctrlTopologyScan scan)
        {
            var close = (Button)OnGui(() => scan.Controls.Find("btClose", true)[0]);
            // The Close button stays disabled while the window is busy, so the test waits for it
            // rather than clicking at once.
            Assert.True(Wait(() => OnGui(() => close.Enabled)), "close disabled");
            Click(close);
            // Unloading is asynchronous. The window counts as gone once it is no longer a
            // descendant of the main form.
            Assert.True(Wait(() => OnGui(() => !Controls(m_F.Main).Contains(scan))), "not gone");
        }

        private static PWBaseAddin.TopologyScan.Classes.clsScanEngine Engine(ctrlTopologyScan scan)
        {
            // Reads the window's private m_ScanEngine field. Its ScanActive, ActionActive,
            // IssueHandling and NodeList are then polled from the test thread.
            return (PWBaseAddin.TopologyScan.Classes.clsScanEngine)typeof(ctrlTopologyScan).GetField("m_ScanEngine", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(scan);
        }

        /// <summary>
        /// Each gateway entry is expected to report one device, tagged PT-101 at bus address 0. The
        /// scan adds it under the channel as a "HART Device".
        /// </summary>
        [Theory]
        [InlineData("HART Gateway")]
        [InlineData("HART Gateway 2")]
        public void ScanAddsTheBusDeviceUnderTheChannelWithItsTagAndAddress(string gateway)
        {
            IQuaneVelProjectNode channel;
            Close(Scan(gateway, out channel));
            IQuaneVelProjectNode dev = channel.Children.Single(c => c.Tagname == "PT-101");
            Assert.Equal("HART Device", dev.CatalogueObject.Name);
            Assert.Equal("0", dev.Address);
        }

        [Fact]
        public void ASecondScanOfTheGatewayMarkedAsNotScannedEndsAndFindsItsDeviceAgain()
        {
            IQuaneVelProjectNode channel;
            ctrlTopologyScan scan = Scan("HART Gateway", out channel);
            IQuaneVelProjectNode ch = channel;
            // The gateway's "Mark as not scanned" in the scan tree, answered Yes: its devices go; the first scan's
            // issue control is closed by then.
            var gw = Engine(scan).GetNode(ch.Parents[0]);
            // Sets MsgReturn to Yes on the frame's message box event, so the confirmation raised
            // by the handler needs no user. The handler is removed in finally so later tests see
            // normal prompts.
            EventHandler<PWID.EventArgs.QuaneVelEventShowMessageBoxValidArgs> yes = (s, e) => e.MsgReturn = QuaneVelEnumMessageReturn.Yes;
            m_F.Main.ShowMessageBoxValidEvent += yes;
            try
            {
                // Calls the gateway scan node's private menu handler directly with a null sender,
                // as the "Mark as not scanned" menu item would.
                OnGui(() => typeof(PWBaseAddin.TopologyScan.Classes.clsTopologyNode).GetMethod("NotScanned_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(gw, new object[] { null, EventArgs.Empty }));
            }
            finally { m_F.Main.ShowMessageBoxValidEvent -= yes; }
            // The second Start waits until the removal action has ended and the channel is empty.
            // That way the rescan must find and add PT-101 again from nothing.
            Assert.True(Wait(() => ch.Children.Count == 0 && !Engine(scan).ActionActive), "devices: " + ch.Children.Count);
            Start(scan, ch);
            Close(scan);
        }

        [Fact]
        public void TwoFittingDtmsRaiseTheMatchIssueAndTheChosenOneIsUsedAndRemembered()
        {
            // The scan add-in, looked up by its descriptor id; its DeviceAssignmentList holds the
            // catalogue choices saved for scanned devices.
            var addin = (clsPWAddin)m_F.Main.GetAddin("{626AE439-775D-46E1-AC37-260AED5E0561}");
            // Clears the in-memory list and, below, the saved file, so no earlier choice settles
            // the match and the issue is raised.
            addin.DeviceAssignmentList.List.Clear();
            string dir = ((IQuaneVelUIKernel)m_F.Main).SystemInformation.CommonAppSettingsPath;
            System.IO.File.Delete(dir + "PWScanAssignmentList.dat");
            IQuaneVelProjectNode channel;
            ctrlTopologyScan scan = Scan("HART Gateway 2", out channel);
            // Exactly one scan node is expected to carry a single DeviceMatch issue: TT-102, which
            // more than one catalogue entry fits.
            var node = Engine(scan).NodeList.Single(n => n.IssueList.Count == 1 && n.IssueList[0].IssueType == PWBaseAddin.TopologyScan.Classes.Issues.enumIssueType.DeviceMatch);
            var issue = (PWBaseAddin.TopologyScan.Classes.Issues.clsIssueDeviceMatch)node.IssueList[0];
            // Both "HART Temperature Device" candidates match with value 100. That tie is what the
            // test relies on to get the issue instead of an automatic pick.
            Assert.Equal(new[] { 100, 100 }, issue.CatalogueList.Where(m => m.CatalogueNode.Name.StartsWith("HART Temperature Device")).Select(m => m.MatchValue));
            // Selection, grid row, checkbox and Apply all touch controls, so they run together on
            // the GUI thread. The chosen catalogue node comes back to the test thread.
            IQuaneVelCatalogueNode chosen = OnGui(() =>
            {
                // Selecting the node in the scan tree is what brings up its ctrlIssueDeviceMatch,
                // found just below.
                Controls(scan).OfType<PWTopologyScan.Controls.ctrlScanTree>().Single().SetSelectedNode(node);
                var ctrl = Controls(scan).OfType<PWTopologyScan.Controls.Issues.ctrlIssueDeviceMatch>().Single();
                var grid = (C1.Win.C1FlexGrid.C1FlexGrid)ctrl.Controls.Find("gridData", true)[0];
                // Row 0 of the grid is the header, so candidates start at row 1. The row picked is
                // the one whose catalogue entry's DeviceTypeId contains "(FDT 2)"; First fails if
                // there is none.
                grid.Row = Enumerable.Range(1, grid.Rows.Count - 1).First(r => ((PWBaseAddin.TopologyScan.Classes.clsCatalogueMatch)grid.Rows[r].UserData).CatalogueNode.DeviceTypeId.Contains("(FDT 2)"));
                ((CheckBox)ctrl.Controls.Find("chkSave", true)[0]).Checked = true;
                // Reads the entry back from the row just selected, so the assertions compare
                // against what Apply actually received.
                var cat = ((PWBaseAddin.TopologyScan.Classes.clsCatalogueMatch)grid.Rows[grid.Row].UserData).CatalogueNode;
                // Apply is clicked with chkSave checked, so the choice is also put into the
                // assignment list.
                typeof(Button).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(ctrl.Controls.Find("btApply", true)[0], new object[] { EventArgs.Empty });
                return cat;
            });
            // The add (connect, upload, disconnect) has ended when the node counts as scanned again.
            Assert.True(Wait(() => channel.Children.Any(c => c.Tagname == "TT-102") && node.ScanState == PWBaseAddin.TopologyScan.Classes.enumTopologyNodeScanState.Scanned));
            IQuaneVelProjectNode dev = channel.Children.Single(c => c.Tagname == "TT-102");
            // Same checks identity: the added device uses exactly the chosen catalogue node, and
            // it sits at bus address 1.
            Assert.Same(chosen, dev.CatalogueObject);
            Assert.Equal("1", dev.Address);
            // The choice is now in the add-in's in-memory list; whether it reached disk is checked
            // after unloading.
            Assert.Contains(addin.DeviceAssignmentList.List, a => a.CatalogueMatch.CatalogueNode == chosen);
            // File > Exit: the project goes, then the windows unload; the next start reads the list anew.
            IQuaneVelAction act = m_F.Kernel.Action;
            act.EndNewProject(act.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null));
            // The frame window that hosts the scan control; Single fails if none or several
            // contain it.
            IQuaneVelWindow wnd = ((IQuaneVelUIKernel)m_F.Main).WindowCollection.Single(w => OnGui(() => ((Control)w).Contains(scan)));
            // EndUnload returning true means the window has unloaded, and with it the list has
            // been written.
            Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
            // A fresh list read from the settings directory against the kernel's catalogue.
            // Finding the choice in it shows the choice was saved to disk, not just kept in
            // memory.
            var next = new PWBaseAddin.TopologyScan.Classes.clsDeviceAssignmentList(dir, m_F.Kernel.Catalogue.Collection);
            Assert.Contains(next.List, a => a.CatalogueMatch.CatalogueNode == chosen);
            // The next start's scan, with the list read anew, adds TT-102 with the chosen DTM.
            typeof(clsPWAddin).GetField("m_DeviceAssignmentList", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(addin, next);
            // A new project and a new scan: TT-102 should now be added straight away with the
            // saved entry, without a match issue to answer.
            Close(Scan("HART Gateway 2", out channel));
            Assert.True(Wait(() => channel.Children.Any(c => c.Tagname == "TT-102")));
            Assert.Same(chosen, channel.Children.Single(c => c.Tagname == "TT-102").CatalogueObject);
        }

        [Fact]
        public void TheScanTreesExchangeDeviceKeepsTheBusAddressAndTag()
        {
            // No DTM assignment remembered from another test: TT-102 comes with its matching issue.
            ((clsPWAddin)m_F.Main.GetAddin("{626AE439-775D-46E1-AC37-260AED5E0561}")).DeviceAssignmentList.List.Clear();
            IQuaneVelProjectNode channel;
            ctrlTopologyScan scan = Scan("HART Gateway 2", out channel);
            // TT-102's matching issue, applied with the DTM the grid offers first.
            var tt = Engine(scan).NodeList.Single(n => n.IssueList.Count == 1 && n.IssueList[0].IssueType == PWBaseAddin.TopologyScan.Classes.Issues.enumIssueType.DeviceMatch);
            Button apply = OnGui(() =>
            {
                Controls(scan).OfType<PWTopologyScan.Controls.ctrlScanTree>().Single().SetSelectedNode(tt);
                // Apply is taken as the grid shows it, so the first offered entry is used, and the
                // test waits for the add to finish.
                return (Button)Controls(scan).OfType<PWTopologyScan.Controls.Issues.ctrlIssueDeviceMatch>().Single().Controls.Find("btApply", true)[0];
            });
            Click(apply);
            Assert.True(Wait(() => channel.Children.Any(c => c.Tagname == "TT-102") && tt.ScanState == PWBaseAddin.TopologyScan.Classes.enumTopologyNodeScanState.Scanned));
            IQuaneVelProjectNode old = channel.Children.Single(c => c.Tagname == "TT-102");
            // The device added through the issue sits at bus address 1; the exchange must keep
            // that.
            Assert.Equal("1", old.Address);
            // The catalogue's selection, then TT-102's "Exchange device" in the scan tree.
            IQuaneVelCatalogueNode cat = m_F.Catalogue("HART Temperature Device 2");
            // The replacement must differ from the current entry, otherwise the exchange would
            // prove nothing.
            Assert.NotSame(cat, old.CatalogueObject);
            // The replacement is selected in the kernel's catalogue before the exchange handler
            // runs. The End call returning true confirms the selection took effect.
            Assert.True(m_F.Kernel.EndSetSelectedCatalogueNode(m_F.Kernel.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(), cat, null, null)));
            // GetNode maps the project device to its node in the scan tree, whose private
            // ExchangeDevice_Click is then called like the menu item.
            var node = Engine(scan).GetNode(old);
            OnGui(() => typeof(PWBaseAddin.TopologyScan.Classes.clsTopologyNode).GetMethod("ExchangeDevice_Click", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(node, new object[] { null, EventArgs.Empty }));
            // Waits until a scan node's project node uses the new entry. The device is then looked
            // up again by tag rather than through old.
            Assert.True(Wait(() => Engine(scan).NodeList.Any(n => n.ProjectNode != null && n.ProjectNode.CatalogueObject == cat)));
            IQuaneVelProjectNode dev = channel.Children.Single(c => c.Tagname == "TT-102");
            Assert.Same(cat, dev.CatalogueObject);
            // After the exchange, the device still has tag TT-102 and bus address 1.
            Assert.Equal("1", dev.Address);
            Close(scan);
        }

        /// <summary>A scanned device added from the catalogue or the clipboard, whose gateway throws while it takes the scanned
        /// address: the add ends once, failed with the gateway's exception.</summary>
        [Theory]
        [InlineData(false)]
        [InlineData(true)]
        public void AnAddressTheGatewayRefusesWithAnExceptionEndsTheAddOnceAsFailed(bool fromClipboard)
        {
            // The real channel of a new gateway project; the devices are added under it.
            IQuaneVelProjectNode channel = Gateway("HART Gateway 2").Children.Single();
            var refused = new InvalidOperationException("address refused");
            var gateway = new Mock<IQuaneVelProjectNode>();
            // Moq gateway: BeginSetChildAddress returns a dummy result and EndSetChildAddress
            // throws the prepared exception, so the failure surfaces from the End call.
            gateway.Setup(g => g.BeginSetChildAddress(It.IsAny<string>(), It.IsAny<object>(), null, null)).Returns(new Mock<IAsyncResult>().Object);
            gateway.Setup(g => g.EndSetChildAddress(It.IsAny<IAsyncResult>())).Throws(refused);
            // Moq parent that reports the real channel's id but the Gateway node type, with the
            // Moq gateway as its only parent. The address is therefore set through the mock, while
            // nodes land under the real channel.
            var parent = new Mock<IQuaneVelProjectNode>();
            parent.SetupGet(p => p.Id).Returns(channel.Id);
            parent.SetupGet(p => p.NodeTyp).Returns(QuaneVelEnumProjectNodeTyp.Gateway);
            parent.SetupGet(p => p.Parents).Returns(new System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelProjectNode>(new[] { gateway.Object }));
            // Semantic ids for the HART protocol; the protocol id is the protocol constant as an
            // upper-case string.
            var ids = new PWBaseAddin.TopologyScan.Classes.clsSemanticIdList(new PWID.Classes.QuaneVelProtocol(StandInDtms.HartDtmBase.HartProtocol.ToString().ToUpper(), "HART"));
            // Filled from a scan result at bus address "0", which is the address the gateway will
            // be asked to take.
            ids.FillByScanIdentification(new Fdt.Dtm.DeviceScanInfo { ProtocolId = StandInDtms.HartDtmBase.HartProtocol, Address = new Fdt.Dtm.Network.DeviceAddress { Address = "0" } });
            var addin = (clsPWAddin)m_F.Main.GetAddin("{626AE439-775D-46E1-AC37-260AED5E0561}");
            // A scan placeholder node with no project node behind it, as the scan tree would hold
            // for a scanned device.
            var node = new PWBaseAddin.TopologyScan.Classes.clsTopologyNode(addin, null, PWBaseAddin.TopologyScan.Classes.enumTopologyNodeType.ScanPlaceholder, null, 1, ids);
            PWBaseAddin.BaseClasses.clsBaseAction add;
            if (fromClipboard)
            {
                IQuaneVelProject p = m_F.Kernel.Project;
                // The clipboard variant first adds a real device under the channel and copies it
                // to the clipboard. The channel thus already has one child before the action runs.
                IQuaneVelProjectNode dev = p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), channel.Id, m_F.Catalogue("HART Device 2").Id, false, false, null, null)));
                IQuaneVelClipboard cb = m_F.Kernel.Clipboard;
                add = new PWBaseAddin.TopologyScan.Classes.Actions.clsActionAddClipboardNodeWithAddressInfo(addin, node, parent.Object, cb.GetClipboardNode(cb.EndAddProjectNode(cb.BeginAddProjectNode(clsGuid.GetGuid(), dev, null, null))), ids, false);
            }
            else
                add = new PWBaseAddin.TopologyScan.Classes.Actions.clsActionAddDeviceWithParameter(addin, node, parent.Object, m_F.Catalogue("HART Device 2"), ids, false);
            // StateChanged can fire on another thread, so the states are collected under a lock.
            var ends = new List<PWBaseAddin.BaseClasses.enumActionState>();
            add.StateChanged += (s, st) => { lock (ends) ends.Add(st); };
            // StartAction returning true means the action has started; its end arrives through
            // StateChanged.
            Assert.True(add.StartAction());
            Assert.True(Wait(() => { lock (ends) return ends.Count > 0; }));
            // Two more seconds, so a second end state raised after the first would still be caught
            // by the assertion below.
            Thread.Sleep(2000);
            // Exactly one state, DONEERROR: the add ends once and as failed.
            Assert.Equal(new[] { PWBaseAddin.BaseClasses.enumActionState.DONEERROR }, ends.ToArray());
            // The action keeps the very exception the gateway threw, not a wrapper.
            Assert.Same(refused, add.Exception);
            // The device node the action added stays under the channel: 1 from the catalogue, 2
            // from the clipboard including the copied original.
            Assert.Equal(fromClipboard ? 2 : 1, channel.Children.Count);
        }

        [Fact]
        public void AutomaticModeAddsWithoutIssuesAndCloses()
        {
            IQuaneVelProjectNode channel = Gateway("HART Gateway").Children.Single();
            var addin = (IQuaneVelDescriptor)m_F.Main.GetAddin("{626AE439-775D-46E1-AC37-260AED5E0561}");
            IQuaneVelUIKernel ui = m_F.Main;
            // Opens the scan window directly through the UI kernel with the AdvancedTopologyScan
            // type and this type info, rather than through the project tree menu.
            ui.BeginShowWindow(clsGuid.GetGuid(), addin, QuaneVelEnumUserinterfaceType.AdvancedTopologyScan, "19FC389E-F286-4756-BF62-D7D4AD3DF9EA", null, null);
            Assert.True(Wait(() => channel.Children.Any(c => c.Tagname == "PT-101")));
            // Holds once no open scan window has IssueHandling off. That is also true once the
            // automatic window has closed by itself.
            Assert.True(Wait(() => OnGui(() => !Controls(m_F.Main).OfType<ctrlTopologyScan>().Any(c => !Engine(c).IssueHandling))));
        }
    }
}
