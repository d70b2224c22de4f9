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

/// <summary>
/// The started frame with the real kernel and the FDT device object; the stand-in DTMs are installed
/// through HKLM\SOFTWARE\FDT\DTMFolders. The catalogue is scanned once.
/// </summary>
public class DeviceObjectFixture : IDisposable
{
    public readonly frmMain Main;
    public readonly ManualResetEvent Started = new ManualResetEvent(false);
    public readonly bool Scanned;

    public DeviceObjectFixture() : this(true) { }

    internal DeviceObjectFixture(bool scan)
    {
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        // The frame's registry data and folders, as its own start writes them (internal types of the frame).
        var frame = typeof(frmMain).Assembly;
        var flags = System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.NonPublic;
        frame.GetType("QuaneVelFrame.clsRegistryData").GetMethod("Apply", flags).Invoke(null, new object[] { Path.Combine(path, "QuaneVelFrame.reg"), path });
        Directory.CreateDirectory(((IQuaneVelSystemInformation)Activator.CreateInstance(frame.GetType("QuaneVelFrame.clsSystemInformation"), true)).CommonAppSettingsPath);
        using (RegistryKey k = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FDT\DTMFolders"))
            k.SetValue("StandIn", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")));
        frmMain main = null;
        var created = new ManualResetEvent(false);
        var t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            main.ShowMessageBoxValidEvent += (s, e) => { e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
            main.InitialiseFinishedEvent += (s, e) => Started.Set();
            created.Set();
            Application.Run(main);
        });
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        Assert.True(created.WaitOne(60000));
        Main = main;
        Started.WaitOne(60000);
        var action = Kernel.Action;
        if (scan) Scanned = action.EndScanDeviceCatalogue(action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null));
    }

    public IQuaneVelKernel Kernel { get { return Main.QuaneVelKernel; } }

    public IQuaneVelCatalogueNode Catalogue(string name)
    {
        return Kernel.Catalogue.Collection.First(c => c.Name.Contains(name));
    }

    /// <summary>Tears the frame down (a new project first, so no save prompt stops the close).</summary>
    public void Dispose()
    {
        Kernel.Action.EndNewProject(Kernel.Action.BeginNewProject(clsGuid.GetGuid(), "", QuaneVelEnumSaveMode.noSave, null, null));
        var closed = new ManualResetEvent(false);
        Main.Invoke((MethodInvoker)delegate { Main.FormClosed += (s, e) => closed.Set(); Main.Close(); });
        closed.WaitOne(30000);
    }
}
