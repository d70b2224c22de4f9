/*
 * xUnit tests of the PWBaseAddin action classes run against a live frame. AddinFixture applies the
 * frame's registry data and registers the DTM folder. It then runs frmMain on its own STA thread,
 * scans the device catalogue and initialises one TestAddin, once for the whole test class. Each
 * test builds actions, starts them through Run or Success, and checks the end state, the Exception
 * and the kernel's project, clipboard and window collections. All tests share this one frame, so a
 * project or window left by one test is still there for the next.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using PWBaseAddin.ActionClasses;
using PWBaseAddin.BaseClasses;
using PWID.Enumerations;
using PWID.Exceptions;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

/// <summary>The add-in the actions belong to (about box as its user interface).</summary>
public class TestAddin : clsPWBaseAddin
{
    public TestAddin() : base("{00000000-0000-0000-0000-0000000016AD}", QuaneVelEnumAddinTyp.NoGUI) { }
}

/// <summary>
/// The started frame with the real kernel, the FDT device object and the stand-in DTMs (as in the
/// PWDO_FDT tests); the test add-in initialised on the frame.
/// </summary>
public class AddinFixture : IDisposable
{
    public frmMain Main;
    public readonly TestAddin Addin = new TestAddin();

    public AddinFixture()
    {
        // Goes four folders up from the test output directory to the frame's Debug output, so it
        // depends on the folder layout of the repository.
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        var frame = typeof(frmMain).Assembly;
        var flags = System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;
        // Apply is looked up by reflection with Static, Public and NonPublic flags. It is called
        // with the .reg file path and the frame folder.
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply", flags).Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
        // Passing true allows a non-public constructor; the common settings folder is created
        // before the frame starts.
        Directory.CreateDirectory(((IQuaneVelSystemInformation)Activator.CreateInstance(frame.GetType("QuaneVelFrame.clsSystemInformation"), true)).CommonAppSettingsPath);
        using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FDT\DTMFolders"))
            k.SetValue("StandIn", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")));
        var started = new ManualResetEvent(false);
        var created = new ManualResetEvent(false);
        // The form is created and run on this thread, so every later use of it from the test
        // thread crosses threads.
        var t = new Thread(() =>
        {
            Main = new frmMain(new string[0]);
            // Every message box the frame would show is answered Ok and cancelled, so no dialog
            // blocks the GUI thread.
            Main.ShowMessageBoxValidEvent += (s, e) => { e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
            Main.InitialiseFinishedEvent += (s, e) => started.Set();
            created.Set();
            Application.Run(Main);
        });
        t.SetApartmentState(ApartmentState.STA);
        // A background thread does not keep the test process alive after the tests end.
        t.IsBackground = true;
        t.Start();
        // Main is only read after created is set; the wait for initialisation is not asserted.
        Assert.True(created.WaitOne(60000));
        started.WaitOne(60000);
        IQuaneVelAction action = Main.QuaneVelKernel.Action;
        // End waits for the scan to finish, so the catalogue is filled before AddFromCatalogue
        // searches it.
        action.EndScanDeviceCatalogue(action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null));
        IQuaneVelAddinKernel a = Addin;
        Assert.True(a.EndInitialise(a.BeginInitialise(Main, null, null)));
    }

    /// <summary>
    /// The frame is not closed here; its thread is a background thread and ends with the process.
    /// </summary>
    public void Dispose() { }
}

public class ActionTests : IClassFixture<AddinFixture>
{
    private readonly AddinFixture m_F;

    public ActionTests(AddinFixture f) { m_F = f; }

    private IQuaneVelKernel Kernel => m_F.Main.QuaneVelKernel;

    /// <summary>Starts the action (it runs on the frame's GUI thread) and gives its end state.</summary>
    private static enumActionState Run(clsBaseAction action)
    {
        var done = new ManualResetEvent(false);
        // Any state at or above DONESUCCESS, including DONEERROR, counts as finished. The handler
        // is attached before StartAction so that an action ending quickly is not missed.
        action.StateChanged += (s, st) => { if (st >= enumActionState.DONESUCCESS) done.Set(); };
        Assert.True(action.StartAction());
        Assert.True(done.WaitOne(60000), action.GetType().Name + " did not end");
        return action.State;
    }

    private static void Success(clsBaseAction action)
    {
        enumActionState st = Run(action);
        // On failure the message gives the action type, its end state and its exception.
        Assert.True(st == enumActionState.DONESUCCESS, action.GetType().Name + ": " + st + " " + action.Exception);
        Assert.Null(action.Exception);
    }

    private IQuaneVelProjectNode AddFromCatalogue(IQuaneVelProjectNode parent, Func<IQuaneVelCatalogueNode, bool> which)
    {
        // First throws when no catalogue entry matches, which fails the test before the action
        // starts.
        var add = new clsActionAddDevice(m_F.Addin, parent, Kernel.Catalogue.Collection.First(which), false, false);
        Success(add);
        return add.NewDevice;
    }

    private static bool IsGateway(IQuaneVelCatalogueNode c) => c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) >= 0;

    [Fact]
    public void DeviceActionsOnANewProjectEndInSuccess()
    {
        Success(new clsActionNewProject(m_F.Addin, QuaneVelEnumSaveMode.noSave));
        // A gateway added at the root is expected to have exactly one child, the channel that
        // devices go under.
        IQuaneVelProjectNode gw = AddFromCatalogue(null, IsGateway);
        IQuaneVelProjectNode channel = gw.Children.Single();
        // Picks a non-gateway entry that shares the gateway's DeviceObject, so the device fits
        // under that channel.
        IQuaneVelProjectNode dev = AddFromCatalogue(channel, c => !IsGateway(c) && c.DeviceObject == gw.CatalogueObject.DeviceObject);
        Assert.Same(channel, dev.Parents[0]);

        foreach (clsBaseAction a in new clsBaseAction[] {
            new clsActionConnectNode(m_F.Addin, dev, false), new clsActionUploadNode(m_F.Addin, dev, false),
            new clsActionDownloadNode(m_F.Addin, dev, false), new clsActionDisconnectNode(m_F.Addin, dev, false),
            new clsActionUploadNodeWithConnect(m_F.Addin, dev), new clsActionDownloadNodeWithConnect(m_F.Addin, dev) })
        {
            Success(a);
            // The order is Connect, Upload, Download, Disconnect, then the two WithConnect
            // actions. The device must be online after the first three and offline after the last
            // three, so each WithConnect action must disconnect again.
            bool connected = a is clsActionConnectNode || a is clsActionUploadNode || a is clsActionDownloadNode;
            Assert.True(connected == (dev.OnlineState != QuaneVelEnumNodeOnlineState.Offline), a.GetType().Name + ": " + dev.OnlineState);
        }

        var copy = new clsActionCopyToClipboard(m_F.Addin, dev);
        Success(copy);
        Assert.Contains(copy.NewClipboardNode, Kernel.Clipboard.Collection);
        // Pasting is done by adding the clipboard node as a device, which gives the channel a
        // second child.
        var paste = new clsActionAddDevice(m_F.Addin, channel, copy.NewClipboardNode, false);
        Success(paste);
        Assert.Equal(2, channel.Children.Count);

        // Both devices are removed in one action, by id.
        Success(new clsActionRemoveDevices(m_F.Addin, paste.NewDevice.Id, dev.Id));
        Assert.Null(Kernel.Project.GetProjectNode(dev.Id));
        Assert.Empty(channel.Children);

        string file = Path.Combine(Path.GetTempPath(), "pwbaseaddin_test.PW5");
        // File.Delete does not throw when the file does not exist.
        File.Delete(file);
        IQuaneVelAction pa = Kernel.Action;
        Assert.True(pa.EndSaveProject(pa.BeginSaveProject(clsGuid.GetGuid(), file, false, null, null)));
        // After loading, the gateway must be found again under the same id it had before saving.
        Success(new clsActionLoadProject(m_F.Addin, file, QuaneVelEnumSaveMode.noSave));
        Assert.NotNull(Kernel.Project.GetProjectNode(gw.Id));
    }

    [Fact]
    public void AddinAndProjectNodeUIsOpenAndClose()
    {
        IQuaneVelUIKernel ui = m_F.Main;
        // The gateway for the second action is added from the catalogue here, before the loop
        // opens any window.
        foreach (clsBaseAction open in new clsBaseAction[] {
            new clsActionOpenAddinUI(m_F.Addin, (IQuaneVelAddinKernel)m_F.Addin, QuaneVelEnumUserinterfaceType.About, "", false),
            new clsActionOpenProjectNodeUI(m_F.Addin, AddFromCatalogue(null, IsGateway), QuaneVelEnumUserinterfaceType.FDTUserControlDeviceProperties, "", false) })
        {
            int before = ui.WindowCollection.Count;
            Success(open);
            // The newly opened window is expected to be the last one in the collection.
            IQuaneVelWindow wnd = ui.WindowCollection.Last();
            Assert.Equal(before + 1, ui.WindowCollection.Count);
            var close = new clsActionCloseUI(m_F.Addin, wnd, false);
            Success(close);
            Assert.Equal(before, ui.WindowCollection.Count);
        }
    }

    [Fact]
    public void AnActionStartedTwiceBeforeItRunsIsStartedOnce()
    {
        var gate = new ManualResetEvent(false);
        // This queues a call that blocks the GUI thread for up to 10 s, so the action cannot run
        // before gate is set. Both StartAction calls therefore happen while the first start is
        // still pending.
        m_F.Main.BeginInvoke(new Action(() => gate.WaitOne(10000)));
        var done = new ManualResetEvent(false);
        var create = new clsActionNewProject(m_F.Addin, QuaneVelEnumSaveMode.noSave);
        create.StateChanged += (s, st) => { if (st >= enumActionState.DONESUCCESS) done.Set(); };
        bool first = create.StartAction(), second = create.StartAction();
        gate.Set();
        Assert.True(first);
        Assert.False(second);
        Assert.True(done.WaitOne(60000));
    }

    [Fact]
    public void AnAddinUIByIdOfAnAddinWithoutUIKernelFailsOnStart()
    {
        // A new TestAddin that was never initialised asks to open the shared add-in's UI by id.
        // StartAction returns false at once, and the exception is expected to be set already.
        var open = new clsActionOpenAddinUI(new TestAddin(), ((IQuaneVelAddinKernel)m_F.Addin).Id, QuaneVelEnumUserinterfaceType.About, "", false);
        Assert.False(open.StartAction());
        Assert.IsType<QuaneVelExceptionInternalError>(open.Exception);
    }

    [Fact]
    public void RemovingAnUnknownNodeEndsInErrorWithTheKernelsException()
    {
        var remove = new clsActionRemoveDevices(m_F.Addin, "{00000000-0000-0000-0000-000000000000}");
        // Run asserts that StartAction returned true, so the error shows only in the end state and
        // not at start.
        Assert.Equal(enumActionState.DONEERROR, Run(remove));
        Assert.IsAssignableFrom<QuaneVelException>(remove.Exception);
        Assert.Equal("Invalid Parameter", remove.Exception.Message);
    }
}
