/*
 * Runs the up/download add-in's dialog end to end in a started frame. The test builds a gateway
 * with two devices, writes a different damping value onto the bus for each address, opens the
 * dialog through the add-in's menu entry, checks both device rows and uploads. It then confirms
 * that each device's print output shows its own value and that the checked rows come back after
 * the project is saved and opened again. The dialog is found in Application.OpenForms and driven
 * through main.Invoke; waits poll for up to about 30 s. The assembly attribute turns off parallel
 * runs for every test in this assembly.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUpDownload.BusinessObjects;
using PWUpDownload.GUI;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

// The add-in's GlobalVariables are static: the frame's add-in and ManagerTests must not set them at the same time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace PWUpDownload.Tests
{
    /// <summary>
    /// The dialog in the started frame (DeviceObjectFixture) (real kernel, FDT device object, stand-in HART gateway with two
    /// devices at bus addresses 0 and 1), opened from the add-in's menu entry through its start.
    /// </summary>
    public class BulkUploadTests
    {
        /// <summary>
        /// Polls every 100 ms up to 300 times, about 30 s, then checks once more.
        /// </summary>
        private static bool Wait(Func<bool> cond)
        {
            for (int i = 0; i < 300 && !cond(); i++) Thread.Sleep(100);
            return cond();
        }

        /// <summary>
        /// Reaches the FDT device object's private frame project, opens the DTM of this node by its
        /// project id, and unwraps the proxy's FDTDTM property. This gives the DTM object whose
        /// properties the test sets directly.
        /// </summary>
        private static object Dtm(IQuaneVelProjectNode node)
        {
            var fp = (OEMFDTContainer.Runtime.IFrameProject)typeof(PWDO_FDT.Classes.clsPWDO)
                .GetField("m_CCFrameProject", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(node.CatalogueObject.DeviceObject);
            object proxy = fp.DTMs[node.Id].OpenDTM();
            return proxy.GetType().GetProperty("FDTDTM").GetValue(proxy);
        }

        [Fact]
        public void DialogUploadsBothBusDevicesIntoTheProjectAndItsSelectionSurvivesSaveAndOpen()
        {
            // A fixture of its own, not shared with other classes, and disposed in finally even
            // when an assertion fails.
            DeviceObjectFixture f = new DeviceObjectFixture();
            frmMain main = f.Main;
            IQuaneVelKernel k = f.Kernel;
            IQuaneVelProject p = k.Project;
            try
            {
                Assert.True(f.Scanned);
                // Adds a catalogue entry by name under parent, or at the top level for a null
                // parent (empty id). It returns the new project node.
                Func<IQuaneVelProjectNode, string, IQuaneVelProjectNode> add = (parent, name) => p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(
                    clsGuid.GetGuid(), parent == null ? "" : parent.Id, k.Catalogue.Collection.First(c => c.Name == name).Id, false, false, null, null)));
                IQuaneVelProjectNode gw = add(null, "HART Gateway 2");
                // Both devices go under the gateway's single channel.
                IQuaneVelProjectNode[] devs = { add(gw.Children.Single(), "HART Device 2"), add(gw.Children.Single(), "HART Device 2") };
                object dtm1 = Dtm(devs[1]);
                // Puts the second device's DTM at bus address 1, so the two devices talk to
                // different bus addresses.
                dtm1.GetType().GetProperty("Address").SetValue(dtm1, "1");
                // The static HartBus.Execute is looked up in the DTM's own assembly by reflection.
                MethodInfo bus = dtm1.GetType().Assembly.GetType("StandInDtms.HartBus").GetMethod("Execute");
                // A different damping per address, so the print check can tell which device
                // uploaded which value.
                bus.Invoke(null, new object[] { "0", "WRITE Damping=3.5" });
                bus.Invoke(null, new object[] { "1", "WRITE Damping=6.5" });

                // The frame's menu entry and start (frmMain.StartMenuItem: no UI of its own, so BeginStartApplication).
                IQuaneVelAddinKernel addin = main.AddinCollection.First(a => ((IQuaneVelDescriptor)a).Id == "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}");
                // Single: the add-in offers exactly one entry in this menu, and it must be
                // enabled.
                QuaneVelMenuItem item = addin.EndGetMenu(addin.BeginGetMenu(QuaneVelEnumMenuTyp.ProjectNavigationTreeProject, null, null, null)).Single();
                Assert.True(item.Enabled);
                IAsyncResult dialog = null;
                MainForm form = null;
                // BeginStartApplication returns at once, and its result completes only when the
                // dialog closes. The form is found by polling OpenForms on the GUI thread. open is
                // reused after the project is reopened.
                Action open = () =>
                {
                    dialog = addin.BeginStartApplication(item.UiTyp, item.UiTypInfo, null, null);
                    Assert.True(Wait(() => (form = (MainForm)main.Invoke(new Func<MainForm>(() => Application.OpenForms.OfType<MainForm>().FirstOrDefault()))) != null));
                };
                open();
                Func<string, Control> ctl = name => form.Controls.Find(name, true).Single();
                // Device rows are tree nodes at any depth whose UpDownNode has a Channel parent;
                // rows without an UpDownNode tag are skipped by the null checks.
                Func<TreeNode[]> devnodes = () => ((TreeView)ctl("tvNodes")).Nodes.Cast<TreeNode>().SelectMany(All).Where(n => (n.Tag as UpDownNode)?.Parent?.Type == QuaneVelEnumProjectNodeTyp.Channel).ToArray();
                main.Invoke((MethodInvoker)delegate
                {
                    foreach (TreeNode n in devnodes()) n.Checked = true;
                    ((Button)ctl("bUpload")).PerformClick();
                });
                // Close is enabled again once the upload has finished; only then are the row
                // states read.
                Assert.True(Wait(() => (bool)main.Invoke(new Func<bool>(() => ctl("bClose").Enabled))));
                Assert.Equal(new[] { NodeState.SUCCESS, NodeState.SUCCESS }, (NodeState[])main.Invoke(new Func<NodeState[]>(() => devnodes().Select(n => ((UpDownNode)n.Tag).NodeState).ToArray())));
                // After the upload the gateway is offline again.
                Assert.Equal(QuaneVelEnumNodeOnlineState.Offline, gw.OnlineState);
                for (int i = 0; i < 2; i++)
                {
                    var print = devs[i].EndGetMenu(devs[i].BeginGetMenu(QuaneVelEnumMenuTyp.Print, null, null)).Single();
                    // Each device's print stream must show the damping written at its own address:
                    // 3.5 for address 0 and 6.5 for address 1.
                    Assert.Contains("<td>Damping</td><td>" + (i == 0 ? "3.5" : "6.5") + "</td>", devs[i].EndGetPrintStream(devs[i].BeginGetPrintStream(clsGuid.GetGuid(), print.UiTyp, print.UiTypInfo, null, null)));
                }
                main.Invoke((MethodInvoker)delegate { ((Button)ctl("bClose")).PerformClick(); });
                Assert.True(Wait(() => dialog.IsCompleted));
                // Closing the dialog completes the start, which ends with an empty string.
                Assert.Equal("", addin.EndStartApplication(dialog));

                // The selection, kept in the gateway's persistent data, survives a save and open of the project.
                string file = Path.Combine(Path.GetTempPath(), "pwupdownload_test.PW5");
                // Removes a file left from an earlier run before saving.
                File.Delete(file);
                Assert.True(k.Action.EndSaveProject(k.Action.BeginSaveProject(clsGuid.GetGuid(), file, false, null, null)));
                Assert.True(k.Action.EndOpenProject(k.Action.BeginOpenProject(clsGuid.GetGuid(), file, QuaneVelEnumSaveMode.noSave, null, null)));
                open();
                // After the project is reopened, both device rows come back checked from the saved
                // project.
                Assert.Equal(new[] { true, true }, (bool[])main.Invoke(new Func<bool[]>(() => devnodes().Select(n => n.Checked).ToArray())));
                main.Invoke((MethodInvoker)delegate { ((Button)ctl("bClose")).PerformClick(); });
                Assert.True(Wait(() => dialog.IsCompleted));
            }
            finally
            {
                f.Dispose();
            }
        }

        /// <summary>
        /// Pre-order: the node itself, then all its descendants.
        /// </summary>
        private static System.Collections.Generic.IEnumerable<TreeNode> All(TreeNode n)
        {
            return new[] { n }.Concat(n.Nodes.Cast<TreeNode>().SelectMany(All));
        }
    }
}
