using System;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using C1.Win.C1FlexGrid;
using PWDiagnosisDeviceStateManager.BusinessObjects;
using PWID.Exceptions;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using Xunit;

namespace PWDO_FDT.DiagnosisScan.Tests
{
    /// <summary>
    /// The kernel's diagnosis update through the device object, which loads the registered scan component for the stand-in DTM:
    /// the device's own status byte on the simulated bus gives the state.
    /// </summary>
    public class StandInDtmDiagnosisTests : IClassFixture<DeviceObjectFixture>
    {
        readonly IQuaneVelKernel m_Kernel;
        readonly DeviceObjectFixture m_F;
        public StandInDtmDiagnosisTests(DeviceObjectFixture f) { m_F = f; m_Kernel = f.Kernel; }

        IQuaneVelProjectNode Add(IQuaneVelProjectNode parent, string name)
        {
            IQuaneVelProject p = m_Kernel.Project;
            // Looks up the catalogue entry by name. If none is found, the failure message lists
            // every catalogue name.
            IQuaneVelCatalogueNode cat = m_Kernel.Catalogue.Collection.FirstOrDefault(c => c.Name == name); Assert.True(cat != null, string.Join("|", m_Kernel.Catalogue.Collection.Select(c => c.Name)));
            // A null parent gives an empty parent id. The new node's id is turned back into the
            // project node.
            return p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent == null ? "" : parent.Id, cat.Id, false, false, null, null)));
        }

        /// <summary>Sets the status of the device on its bus (HartBus, ProfibusBus), in the DTM assembly the runtime loaded.</summary>
        static void SetStatus(IQuaneVelProjectNode device, string bus, object status)
        {
            object dtm = device.EndGetObjectPointer(device.BeginGetObjectPointer(clsGuid.GetGuid(), null, null));
            object address = dtm.GetType().GetProperty("Address").GetValue(dtm);
            // Calls the static SetStatus of the type StandInDtms.<bus> in the DTM's own assembly
            // with the address and the status. The status has to be of the type that bus takes:
            // byte for HartBus, uint for ProfibusBus in these tests.
            dtm.GetType().Assembly.GetType("StandInDtms." + bus).GetMethod("SetStatus").Invoke(null, new[] { address, status });
            // Releases the pointer taken above.
            device.BeginReleaseObjectPointer(clsGuid.GetGuid(), null, null);
        }

        /// <summary>One diagnosis update of the kernel per status byte; the states it reports for the device.</summary>
        QuaneVelDiagnosisDataItem[] Run(IQuaneVelProjectNode device, params byte[] statuses) { return Run(device, "HartBus", statuses.Cast<object>().ToArray()); }

        QuaneVelDiagnosisDataItem[] Run(IQuaneVelProjectNode device, string bus, object[] statuses)
        {
            // The Select runs only through ToArray, one status at a time, in the given order: set
            // the status, update, collect.
            return statuses.Select(b =>
            {
                SetStatus(device, bus, b);
                QuaneVelDiagnosisDataItem item = null;
                // Keeps only items for this very node. If several arrive, the last one wins.
                EventHandler<QuaneVelEventDiagnosisDataItemArgs> h = (s, e) => { if (e.DataItem.Node == device) item = e.DataItem; };
                m_Kernel.Diagnosis.ProjectNodeDiagnosisUpdateEvent += h;
                // The update has to succeed, and the handler is removed again even when it fails.
                try { Assert.True(m_Kernel.Diagnosis.EndDiagnosisUpdate(m_Kernel.Diagnosis.BeginDiagnosisUpdate(clsGuid.GetGuid(), new ReadOnlyCollection<IQuaneVelProjectNode>(new[] { device }), false, 0, null, null))); }
                finally { m_Kernel.Diagnosis.ProjectNodeDiagnosisUpdateEvent -= h; }
                // The item must have arrived and be from the last minute, so a stale item does not
                // pass.
                Assert.True(item != null && item.TimeStamp > DateTime.Now.AddMinutes(-1));
                return item;
            }).ToArray();
        }

        static QuaneVelEnumProjectNodeDiagnosisState[] States(QuaneVelDiagnosisDataItem[] items) { return items.Select(i => i.State).ToArray(); }

        [Fact]
        public void HartCommand0OverTheGatewayChannelGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway").Children.Single(), "HART Device");
            // Status 0x00 gives OK and 0x10 gives MaintenanceRequired. The diagnosis source is the
            // protocol.
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired }, States(Run(dev, 0x00, 0x10)));
            Assert.Equal(QuaneVelEnumProjectNodeDiagnosisSource.Protocol, ((IQuaneVelProjectNodeDiagnosis)dev).DiagnosisSource);
        }

        [Fact]
        public void ProfibusPaDiagnosisOverTheGatewayChannelGivesTheDeviceState()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "Profibus Gateway").Children.Single(), "PA Device");
            // Profibus takes uint statuses: 0 gives OK and 0x01000000 gives Failure.
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.Failure }, States(Run(dev, "ProfibusBus", new object[] { 0u, 0x01000000u })));
            Assert.Equal(QuaneVelEnumProjectNodeDiagnosisSource.Protocol, ((IQuaneVelProjectNodeDiagnosis)dev).DiagnosisSource);
        }

        [Fact]
        public void Fdt121DeviceStateItemGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway").Children.Single(), "HART Device 1.2.1");
            // Status 0x80 gives Failure for the FDT 1.2.1 device.
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.Failure }, States(Run(dev, 0x00, 0x80)));
        }

        [Fact]
        public void Fdt2ReadDeviceStatusGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway 2").Children.Single(), "HART Device 2");
            // Status 0x01 gives OutOfService for the FDT 2 device.
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.OutOfService }, States(Run(dev, 0x00, 0x01)));
        }

        [Fact]
        public void CancelEndsACyclicUpdate()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway").Children.Single(), "HART Device");
            var cycle = new ManualResetEvent(false);
            EventHandler<QuaneVelEventActionUpdateCyleFinishArgs> h = (s, e) => cycle.Set();
            m_Kernel.Diagnosis.DiagnosisUpdateCycleFinishedEvent += h;
            // Starts the update with true and 100 and does not wait for it to end.
            IAsyncResult run = m_Kernel.Diagnosis.BeginDiagnosisUpdate(clsGuid.GetGuid(), new ReadOnlyCollection<IQuaneVelProjectNode>(new[] { dev }), true, 100, null, null);
            // Waits up to 30 seconds for the first finished cycle before cancelling.
            Assert.True(cycle.WaitOne(30000));
            m_Kernel.Diagnosis.DiagnosisUpdateCycleFinishedEvent -= h;
            Assert.True(m_Kernel.Diagnosis.EndCancelDiagnosisUpdate(m_Kernel.Diagnosis.BeginCancelDiagnosisUpdate(clsGuid.GetGuid(), null, null)));
            // The original run then ends with the cancelled exception, and the diagnosis is no
            // longer active.
            Assert.Throws<QuaneVelExceptionActionCancelled>(() => m_Kernel.Diagnosis.EndDiagnosisUpdate(run));
            Assert.False(m_Kernel.Diagnosis.Active);
        }

        /// <summary>View, Device State Manager in the started frame: the devices ticked in its grid are read, Status (the state's image)
        /// and Timestamp follow the bus.</summary>
        [Fact]
        public void DeviceStateManagerReadsTheTickedDevices()
        {
            // Added as the frame adds them, under the FDT 2 gateway, the devices get the bus addresses 0 and 1.
            IQuaneVelProject p = m_Kernel.Project;
            IQuaneVelProjectNode channel = Add(null, "HART Gateway 2").Children.Single();
            // new int[2] only gives two turns. Both devices are "HART Device 2" under the same
            // channel.
            IQuaneVelProjectNode[] devs = new int[2].Select(n => p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), channel.Id, m_Kernel.Catalogue.Collection.First(c => c.Name == "HART Device 2").Id, null, null)))).ToArray();
            // Device 0 reports 0x00 and device 1 reports 0x80 for the first read.
            SetStatus(devs[0], "HartBus", (byte)0x00);
            SetStatus(devs[1], "HartBus", (byte)0x80);
            // Runs f on the GUI thread, waits for it and returns its value.
            Func<Func<object>, object> gui = f => m_F.Main.Invoke(f);
            // Clicks View, then Device State Manager, in the frame's main menu.
            gui(() => { ((ToolStripMenuItem)m_F.Main.MainMenuStrip.Items.Cast<ToolStripItem>().First(i => i.Text == "&View")).DropDownItems.Cast<ToolStripItem>().First(i => i.Text == "Device State Manager").PerformClick(); return null; });
            Control form = null;
            // Polls up to 300 times, 100 ms apart, for the window with this UiTypInfo. Its first
            // child control is the manager's form.
            for (int i = 0; i < 300 && form == null; i++, Thread.Sleep(100))
                form = (Control)gui(() => m_F.Main.WindowCollection.Where(w => w.UiTypInfo == "###PWDIAGNOSTICSCANPLUGINLOADVIAVIEMENU###").Select(w => ((Control)w).Controls[0]).FirstOrDefault());
            Assert.NotNull(form);
            var grid = (C1FlexGrid)form.Controls.Find("gridTree", true).Single();
            var button = (Button)form.Controls.Find("bReadDeviceState", true).Single();
            // The button's text before any read. A read has ended when the button shows this text
            // again.
            string idle = (string)gui(() => button.Text);
            // The grid row of each device, found through the PWNode in the row's UserData.
            int[] rows = devs.Select(dev => (int)gui(() => grid.Rows.Cast<Row>().Single(r => (r.UserData as PWNode)?.ProjectNode == dev).Index)).ToArray();
            // Read once, until both rows show the states and the read has ended; the colour in the middle of each Status image. Begun, not waited for:
            // with no device selected the window shows a message box.
            Func<QuaneVelEnumProjectNodeDiagnosisState[], System.Drawing.Color[]> read = states =>
            {
                m_F.Main.BeginInvoke((MethodInvoker)(() => { foreach (int row in rows) grid.SetCellCheck(row, grid.Cols["SELECTED"].Index, CheckEnum.Checked); button.PerformClick(); }));
                // The states as ints, the values expected in STATUS_SORT. sorts starts empty, so
                // the loop polls at least once.
                object[] want = states.Select(st => (object)(int)st).ToArray(), sorts = new object[0];
                for (int i = 0; i < 300 && !sorts.SequenceEqual(want); i++, Thread.Sleep(100))
                    sorts = rows.Select(row => gui(() => grid[row, "STATUS_SORT"])).ToArray();
                Assert.Equal(want, sorts);
                // Waits up to 30 seconds for the button to show its idle text again.
                for (int i = 0; i < 300 && !Equals(gui(() => button.Text), idle); i++) Thread.Sleep(100);
                Assert.IsType<DateTime>(gui(() => grid[rows[0], "TIMESTAMP"]));
                return rows.Select(row => (System.Drawing.Color)gui(() => ((System.Drawing.Bitmap)grid.GetCellImage(row, grid.Cols["STATUS"].Index)).GetPixel(8, 8))).ToArray();
            };
            System.Drawing.Color[] first = read(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.Failure });
            // OK and Failure must give images of different colours.
            Assert.NotEqual(first[0], first[1]);
            // Device 0 now reports 0x01, which gives OutOfService on the second read.
            SetStatus(devs[0], "HartBus", (byte)0x01);
            System.Drawing.Color[] next = read(new[] { QuaneVelEnumProjectNodeDiagnosisState.OutOfService, QuaneVelEnumProjectNodeDiagnosisState.Failure });
            // Device 0's colour changes with its state and still differs from device 1's Failure
            // colour.
            Assert.NotEqual(first[0], next[0]);
            Assert.NotEqual(next[0], next[1]);
        }
    }
}
