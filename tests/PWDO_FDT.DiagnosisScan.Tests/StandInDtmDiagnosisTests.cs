using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using Moq;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

namespace PWDO_FDT.DiagnosisScan.Tests
{
    /// <summary>The started frame with the FDT device object; the stand-in DTMs come in through HKLM\SOFTWARE\FDT\DTMFolders.</summary>
    public class FrameFixture
    {
        public readonly IQuaneVelKernel Kernel;

        public FrameFixture()
        {
            string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
            var frame = typeof(frmMain).Assembly;
            var flags = System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;
            frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply", flags).Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
            Directory.CreateDirectory(((IQuaneVelSystemInformation)Activator.CreateInstance(frame.GetType("QuaneVelFrame.clsSystemInformation"), true)).CommonAppSettingsPath);
            using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FDT\DTMFolders"))
                k.SetValue("StandIn", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")));
            frmMain main = null;
            var created = new ManualResetEvent(false);
            var started = new ManualResetEvent(false);
            var t = new Thread(() =>
            {
                main = new frmMain(new string[0]);
                main.ShowMessageBoxValidEvent += (s, e) => { e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
                main.InitialiseFinishedEvent += (s, e) => started.Set();
                created.Set();
                Application.Run(main);
            });
            t.SetApartmentState(ApartmentState.STA);
            t.IsBackground = true;
            t.Start();
            created.WaitOne();
            started.WaitOne(60000);
            Kernel = main.QuaneVelKernel;
            Kernel.Action.EndScanDeviceCatalogue(Kernel.Action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null));
        }
    }

    /// <summary>
    /// The real scan components against the stand-in DTMs, loaded by the runtime as the device object loads them:
    /// the device's own status byte on the simulated bus gives the state.
    /// </summary>
    public class StandInDtmDiagnosisTests : IClassFixture<FrameFixture>
    {
        readonly IQuaneVelKernel m_Kernel;
        public StandInDtmDiagnosisTests(FrameFixture f) { m_Kernel = f.Kernel; }

        IQuaneVelProjectNode Add(IQuaneVelProjectNode parent, string name)
        {
            IQuaneVelProject p = m_Kernel.Project;
            IQuaneVelCatalogueNode cat = m_Kernel.Catalogue.Collection.FirstOrDefault(c => c.Name == name); Assert.True(cat != null, string.Join("|", m_Kernel.Catalogue.Collection.Select(c => c.Name)));
            return p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent == null ? "" : parent.Id, cat.Id, false, false, null, null)));
        }

        /// <summary>Sets the status byte of the device on the bus, in the DTM assembly the runtime loaded.</summary>
        static void SetStatus(IQuaneVelProjectNode device, byte status)
        {
            object dtm = device.EndGetObjectPointer(device.BeginGetObjectPointer(clsGuid.GetGuid(), null, null));
            object address = dtm.GetType().GetProperty("Address").GetValue(dtm);
            dtm.GetType().Assembly.GetType("StandInDtms.HartBus").GetMethod("SetStatus").Invoke(null, new[] { address, status });
            device.BeginReleaseObjectPointer(clsGuid.GetGuid(), null, null);
        }

        /// <summary>The real node as the component sees it; typed Gateway for a channel node (021 says Channel, 010 looks for Gateway).</summary>
        static IQuaneVelProjectNode Wrap(IQuaneVelProjectNode real, params IQuaneVelProjectNode[] parents)
        {
            var n = new Mock<IQuaneVelProjectNode>();
            n.Setup(x => x.NodeTyp).Returns(real.NodeTyp == QuaneVelEnumProjectNodeTyp.Channel ? QuaneVelEnumProjectNodeTyp.Gateway : real.NodeTyp);
            n.Setup(x => x.Caption).Returns(real.Caption);
            n.Setup(x => x.Parents).Returns(parents.Length > 0 ? new ReadOnlyCollection<IQuaneVelProjectNode>(parents) : real.Parents);
            n.Setup(x => x.BeginGetObjectPointer(It.IsAny<string>(), null, null)).Returns((string i, AsyncCallback c, object s) => real.BeginGetObjectPointer(i, c, s));
            n.Setup(x => x.EndGetObjectPointer(It.IsAny<IAsyncResult>())).Returns((IAsyncResult a) => real.EndGetObjectPointer(a));
            n.Setup(x => x.BeginAddObjectCallbackObserver(It.IsAny<string>(), It.IsAny<object>(), null, null)).Returns((string i, object o, AsyncCallback c, object s) => real.BeginAddObjectCallbackObserver(i, o, c, s));
            n.Setup(x => x.EndAddObjectCallbackObserver(It.IsAny<IAsyncResult>())).Returns((IAsyncResult a) => real.EndAddObjectCallbackObserver(a));
            return n.Object;
        }

        /// <summary>One diagnosis update per status byte; the states the component reports.</summary>
        static QuaneVelEnumProjectNodeDiagnosisState[] Run(Action<AsyncResult<QuaneVelDiagnosisDataItem>> start, IQuaneVelProjectNode device, params byte[] statuses)
        {
            return statuses.Select(b =>
            {
                SetStatus(device, b);
                var result = new AsyncResult<QuaneVelDiagnosisDataItem>(null, null);
                start(result);
                return AsyncResultFactory.EndAction<QuaneVelDiagnosisDataItem>(result).State;
            }).ToArray();
        }

        [Fact]
        public void HartCommand0OverTheGatewayChannelGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode channel = Add(null, "HART Gateway").Children.Single();
            IQuaneVelProjectNode dev = Add(channel, "HART Device");
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired },
                Run(new DiagnosisScanComponentHart(Wrap(dev, Wrap(channel))).StartDiagnosisUpdate, dev, 0x00, 0x10));
        }

        [Fact]
        public void Fdt121DeviceStateItemGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway").Children.Single(), "HART Device 1.2.1");
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.Failure },
                Run(new DiagnosisScanComponentFdt(Wrap(dev)).StartDiagnosisUpdate, dev, 0x00, 0x80));
        }

        [Fact]
        public void Fdt2ReadDeviceStatusGivesTheDeviceStatus()
        {
            IQuaneVelProjectNode dev = Add(Add(null, "HART Gateway 2").Children.Single(), "HART Device 2");
            Assert.Equal(new[] { QuaneVelEnumProjectNodeDiagnosisState.OK, QuaneVelEnumProjectNodeDiagnosisState.OutOfService },
                Run(new DiagnosisScanComponentFdt2(Wrap(dev)).StartDiagnosisUpdate, dev, 0x00, 0x01));
        }
    }
}
