/*
 * Integration tests that start the full frame under Mono with its kernel and add-ins. FrameFixture
 * prepares registry and settings data and runs frmMain on an STA thread of its own. It records
 * message boxes and modal windows, then waits for the start and a catalogue scan before any test
 * runs. Tests reach the GUI through Invoke (OnGui, Menu, AnswerFileDialog), the kernel through its
 * Begin/End pairs, and the screen through xdotool. Tests needing a fresh start use FrameInDomain,
 * which runs the frame program in another application domain. TestSource and TestControl play an
 * add-in's object and its window control.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;
using QuaneVelFrame;
using Xunit;

/// <summary>
/// The frame as the README starts it: registry data of QuaneVelFrame.reg with the frame's folder, the real
/// kernel (PWDB, PWUA) started from the main window. Message boxes are answered OK and recorded.
/// </summary>
public class FrameFixture : IDisposable
{
    /// <summary>
    /// Created on the fixture's GUI thread; every access to its controls goes through Invoke.
    /// </summary>
    public readonly frmMain Main;
    /// <summary>
    /// Texts of the message boxes the frame asked for; locked because the handler and the tests
    /// that read the list run on different threads.
    /// </summary>
    public readonly List<string> Messages = new List<string>();
    /// <summary>
    /// TypInfo of each modal window the frame opened, used to show that no login page came up.
    /// </summary>
    public readonly List<string> ModalWindows = new List<string>();
    /// <summary>
    /// Set by InitialiseFinishedEvent; tests check it with WaitOne(0) and so never block on it.
    /// </summary>
    public readonly ManualResetEvent Started = new ManualResetEvent(false);
    /// <summary>
    /// Registry key name of the add-in with a bad path; the key exists only until the start has
    /// finished.
    /// </summary>
    public const string BadAddin = "{00000000-0000-0000-0000-00000000BAD0}";

    public FrameFixture()
    {
        // The frame's build folder, four levels up from the test's output folder.
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        // The update manager switch as on a fresh install.
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(clsSystemInformation.CREGPATH + "PWBO"))
            k.DeleteValue("UpdateManager", false);
        clsRegistryData.Apply(Path.Combine(path, "QuaneVelFrame.reg"), path);
        Directory.CreateDirectory(new clsSystemInformation().CommonAppSettingsPath);
        // Two update package descriptions for the kernel's update manager, which reads them at start.
        string updates = Path.Combine(new clsSystemInformation().CommonAppSettingsPath, "UpdateManager");
        // Deleted and recreated so only A and B are present; UpdateManagerListsThePackages expects
        // exactly "A,B". No pkg.zip is written, as only the listing is tested.
        if (Directory.Exists(updates)) Directory.Delete(updates, true);
        Directory.CreateDirectory(updates);
        foreach (string n in new[] { "A", "B" })
            File.WriteAllText(Path.Combine(updates, n + ".pwupd"), "<PWUPDATEMANAGER_DESCRIPTION><COMPONENT Id=\"" + n + "\" Type=\"Download\" Caption=\"Package " + n + "\" />" +
                "<LOCALINSTALL LocalFile=\"pkg.zip\" /><INSTALL Stub=\"setup.exe\" RequiresAdminRights=\"No\" /></PWUPDATEMANAGER_DESCRIPTION>");
        // An add-in registered with a bad path, for the time of the start.
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(clsSystemInformation.CREGPATH + "PWADDIN\\" + BadAddin))
        {
            // The file does not exist, so loading the add-in fails;
            // AddinWithBadPathIsReportedInErrorHandler looks for the error entry this produces.
            k.SetValue("PATH", "/nonexistent/Bad.dll");
            k.SetValue("OBJECT", "clsAddin");
        }
        // The stand-in DTMs (stubs/Dtms) as the device object's catalogue scan finds them.
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@"SOFTWARE\FDT\DTMFolders"))
            k.SetValue("StandIn", Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/Dtms/bin/Debug")));
        // Assigned on the new thread and read here only after created is set, so Main never sees
        // the field before the form exists.
        frmMain main = null;
        ManualResetEvent created = new ManualResetEvent(false);
        // The form is created and run on the same STA thread, since Windows Forms controls belong
        // to the thread that creates them. The handlers are hooked before Application.Run, so no
        // early message or modal window is missed.
        Thread t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            // The answer goes back through the event args, and the message is recorded, so no test
            // waits on a box.
            main.ShowMessageBoxValidEvent += (s, e) => { lock (Messages) Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
            main.ShowModalWindowValidEvent += (s, e) => { lock (ModalWindows) ModalWindows.Add(e.TypInfo); };
            main.InitialiseFinishedEvent += (s, e) => Started.Set();
            created.Set();
            Application.Run(main);
        });
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        // created only means the form object exists; the start of the kernel is waited for
        // separately through Started.
        Assert.True(created.WaitOne(60000));
        Main = main;
        // The wait's result is not checked here; if the start does not finish in 60 s, Started
        // stays unset and StartsToMainWindowSignedInWithoutLoginPage fails with the recorded
        // messages.
        Started.WaitOne(60000);
        // Removed once the start is over, so later starts in FrameInDomain do not load the bad
        // add-in; false means no error if the key is gone.
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(clsSystemInformation.CREGPATH + "PWADDIN\\" + BadAddin, false);
        IQuaneVelAction a = Main.QuaneVelKernel.Action;
        // Runs a catalogue scan to its end, so tests that look up catalogue entries by name, such
        // as "HART Gateway", find them.
        a.EndScanDeviceCatalogue(a.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null));
    }

    /// <summary>The first result of f that is not null, asked every 100 ms for up to the given seconds.</summary>
    public T WaitFor<T>(Func<T> f, int seconds = 30) where T : class
    {
        // Tries seconds*10 times at 100 ms: the default 30 s means 300 tries. It gives null on
        // timeout, so callers assert NotNull or supply a fallback with ??.
        for (int i = 0; i < seconds * 10; i++) { T r = f(); if (r != null) return r; Thread.Sleep(100); }
        return null;
    }

    /// <summary>
    /// Invoke runs f on the GUI thread and blocks until it returns; the result comes back as object
    /// and is cast back to T.
    /// </summary>
    public T OnGui<T>(Func<T> f) => (T)Main.Invoke(f);

    /// <summary>Chooses the frame menu entry (top menu, then entry text) on the GUI thread.</summary>
    public void Menu(string top, string entry)
    {
        // First throws if the top menu or the entry is not found; texts include their & mnemonic,
        // as in "&File".
        OnGui(() => { Main.MainMenuStrip.Items.Cast<ToolStripMenuItem>().First(m => m.Text == top).DropDownItems.Cast<ToolStripItem>().First(m => m.Text == entry).PerformClick(); return true; });
    }

    /// <summary>Types the file into the open file dialog (Mono's) and confirms it.</summary>
    public void AnswerFileDialog(string file)
    {
        // Mono's file dialog is found among the open forms by its type name, DialogForm, polling
        // until it is visible.
        Form dlg = WaitFor(() => OnGui(() => Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.Visible && f.GetType().Name == "DialogForm")));
        Assert.NotNull(dlg);
        OnGui(() =>
        {
            // The file name box is the one control whose type is exactly ComboBox, not a subclass,
            // with DropDown style.
            ComboBox name = All(dlg).OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown);
            name.Text = file;
            // AcceptButton confirms the dialog as Enter would.
            dlg.AcceptButton.PerformClick();
            return true;
        });
    }

    /// <summary>
    /// Depth-first walk giving each control and then all of its descendants.
    /// </summary>
    private static IEnumerable<Control> All(Control c) => c.Controls.Cast<Control>().SelectMany(x => new[] { x }.Concat(All(x)));

    /// <summary>
    /// Adds a catalogue entry under parent, or at the root when parent is null (Id ""), and returns
    /// the new node looked up by the Id that End gives back.
    /// </summary>
    public IQuaneVelProjectNode Add(IQuaneVelProjectNode parent, string catalogue)
    {
        IQuaneVelProject p = Main.QuaneVelKernel.Project;
        IQuaneVelCatalogueNode cat = Main.QuaneVelKernel.Catalogue.Collection.First(c => c.Name == catalogue);
        return p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), parent == null ? "" : parent.Id, cat.Id, false, false, null, null)));
    }

    /// <summary>The stand-in DTM's parameter values of a node (held by the device object's frame project).</summary>
    public static Dictionary<string, string> Values(IQuaneVelProjectNode node)
    {
        // Reflection chain into the test DTM: the device object's private field m_CCFrameProject,
        // then its DTMs indexed by node Id, then OpenDTM's proxy and its FDTDTM. The DTM's public
        // Values dictionary is live, so writing into it changes what a save stores.
        object dobj = node.CatalogueObject.DeviceObject;
        object fp = dobj.GetType().GetField("m_CCFrameProject", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(dobj);
        object dtms = fp.GetType().GetProperty("DTMs").GetValue(fp);
        object item = dtms.GetType().GetProperty("Item", new[] { typeof(string) }).GetValue(dtms, new object[] { node.Id });
        object proxy = item.GetType().GetMethod("OpenDTM").Invoke(item, null);
        object dtm = proxy.GetType().GetProperty("FDTDTM").GetValue(proxy);
        return (Dictionary<string, string>)dtm.GetType().GetField("Values").GetValue(dtm);
    }

    /// <summary>The update package descriptions written for the tests go when they are done.</summary>
    public void Dispose() => Directory.Delete(Path.Combine(new clsSystemInformation().CommonAppSettingsPath, "UpdateManager"), true);
}

/// <summary>
/// All tests share one FrameFixture and so one running frame; each test closes the windows it opens
/// and removes its handlers, because the next test sees the same frame.
/// </summary>
public class FrameTests : IClassFixture<FrameFixture>
{
    private readonly FrameFixture m_Frame;

    public FrameTests(FrameFixture frame) { m_Frame = frame; }

    [Fact]
    public void StartsToMainWindowSignedInWithoutLoginPage()
    {
        // The recorded messages become the failure text, so a failed start shows why it failed.
        Assert.True(m_Frame.Started.WaitOne(0), string.Join("; ", m_Frame.Messages));
        Assert.True((bool)m_Frame.Main.Invoke(new Func<bool>(() => m_Frame.Main.Visible)));
        Assert.Equal(QuaneVelEnumUserRole.Administrator, m_Frame.Main.QuaneVelKernel.UserRole);
        // No USERLOGIN modal window was opened, so the start signed in without a login page.
        Assert.DoesNotContain("USERLOGIN", m_Frame.ModalWindows);
    }

    [Fact]
    public void AddinWithBadPathIsReportedInErrorHandler()
    {
        // The error entry's description starts with the add-in's registry key, compared without
        // case.
        Assert.Contains(m_Frame.Main.QuaneVelKernel.ErrorHandler.Collection, e => e.Description.StartsWith("PWADDIN\\" + FrameFixture.BadAddin, StringComparison.OrdinalIgnoreCase));
    }

    [Fact]
    public void NorlaZoSeesTheStartedFrameAsVersion5()
    {
        Assert.True(NorlaZo.Classes.clsQuaneVelInfo.PW5Installed);
    }

    [Fact]
    public void UpdateManagerListsThePackages()
    {
        IQuaneVelUpdateManager um = m_Frame.Main.QuaneVelKernel.UpdateManager;
        // TypeId is the Id from each description; sorted, since the collection's order is not
        // asserted.
        Assert.Equal("A,B", string.Join(",", um.Collection.Select(p => p.TypeId).OrderBy(p => p)));
    }

    [Fact]
    public void ProgramParameterHidesMenuBar()
    {
        IQuaneVelProgramParameter p = m_Frame.Main.ProgramParameter;
        string xml = "<?xml version=\"1.0\"?><QuaneVel><Parameters><ShowMenuBar showMenuBar=\"0\"/></Parameters></QuaneVel>";
        // showMenuBar="0" hides the menu strip, and Parameter must give back exactly the text that
        // was set.
        Assert.True(p.EndSetParameter(p.BeginSetParameter("", xml, null, null)));
        Assert.False((bool)m_Frame.Main.Invoke(new Func<bool>(() => m_Frame.Main.MainMenuStrip.Visible)));
        Assert.Equal(xml, p.Parameter);
        // Sets "1" again so the shared frame goes on with its menu bar shown.
        p.EndSetParameter(p.BeginSetParameter("", xml.Replace("\"0\"", "\"1\""), null, null));
    }

    [Fact]
    public void ShowWindowHostsTheNamedControlAndUnloadRemovesIt()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        // ShowWindow asks TestSource for its user interface info, which names TestControl; the
        // control gets typinfo "x" through BeginInitialise.
        string id = ui.EndShowWindow(ui.BeginShowWindow("", new TestSource(), QuaneVelEnumUserinterfaceType.Others, "x", null, null));
        IQuaneVelWindow wnd = ui.GetWindow(id);
        Assert.NotNull(wnd);
        Assert.Contains(wnd, ui.WindowCollection);
        // The hosted control is the window's first child, and it holds the typinfo it was
        // initialised with.
        Assert.Equal("x", ((TestControl)((Control)wnd).Controls[0]).TypInfo);
        Assert.True(wnd.EndSetCaption(wnd.BeginSetCaption("", "Caption", null, null)));
        Assert.Equal("Caption", wnd.Caption);
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
        Assert.Null(ui.GetWindow(id));
    }

    [Fact]
    public void ModalWindowsOpenedOnTheGuiThreadOneAfterTheOther()
    {
        // As a control does from a click: each call waits on the GUI thread until its window is closed.
        IQuaneVelUIKernel ui = m_Frame.Main;
        for (int i = 0; i < 2; i++)
        {
            TestSource source = new TestSource();
            ManualResetEvent done = new ManualResetEvent(false);
            // ShowModalWindow returns only once its window is closed, so it is started with
            // BeginInvoke on the GUI thread and done is set after it returns. The second pass
            // shows a modal window still opens after the first has ended.
            m_Frame.Main.BeginInvoke((MethodInvoker)(() => { AsyncActionHelper.ShowModalWindow(ui, source, QuaneVelEnumUserinterfaceType.Others, "modal"); done.Set(); }));
            // The window is identified by its Source, the TestSource made for this pass.
            IQuaneVelWindow wnd = m_Frame.WaitFor(() => ui.WindowCollection.FirstOrDefault(w => w.Source == source));
            Assert.NotNull(wnd);
            Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
            // done is set only after ShowModalWindow has returned, so this checks the call ended
            // after the unload.
            Assert.True(done.WaitOne(30000), "window " + (i + 1) + " did not end");
        }
    }

    [Fact]
    public void ModalProgressWindowClosedUnderASecondEndsWhenTheSecondHasEnded()
    {
        // As the scan's safe copy and a device's connect: the second opens over the first, the first is closed first.
        IQuaneVelUIKernel ui = m_Frame.Main;
        IQuaneVelWindow[] wnd = new IQuaneVelWindow[2];
        IAsyncResult[] shown = new IAsyncResult[2];
        for (int i = 0; i < 2; i++)
        {
            // n copies i so each callback writes its own slot rather than the loop's last value.
            int n = i;
            ManualResetEvent loaded = new ManualResetEvent(false);
            // The callback gets the window once it is loaded; loaded is waited on before the
            // second window is opened over the first.
            shown[i] = ui.BeginShowProgressWindow("", new TestSource(), "progress " + i, (s, e) => { wnd[n] = e.Window; loaded.Set(); }, null, null);
            Assert.True(loaded.WaitOne(30000));
        }
        // Both are unloaded in opening order, so the first is closed while the second is still
        // over it.
        foreach (IQuaneVelWindow w in wnd) Assert.True(w.EndUnload(w.BeginUnload("", null, null)));
        // The ends are checked in reverse, second then first; EndShowProgressWindow must give each
        // window's Id.
        for (int i = 1; i >= 0; i--)
        {
            Assert.True(shown[i].AsyncWaitHandle.WaitOne(30000), "window " + i + " did not end");
            Assert.Equal(wnd[i].Id, ui.EndShowProgressWindow(shown[i]));
        }
    }

    [Fact]
    public void GetWindowControlGivesAnUnhostedUserControl()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        // GetWindowControl returns a control that is not placed in any window; it is unloaded
        // directly.
        IQuaneVelWindow wnd = ui.EndGetWindowControl(ui.BeginGetWindowControl(new TestSource(), QuaneVelEnumUserinterfaceType.Others, "y", null, null));
        Assert.IsAssignableFrom<UserControl>(wnd);
        Assert.Null(((Control)wnd).Parent);
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
    }

    [Fact]
    public void FileNewSaveAsOpenGivesBackTheProject()
    {
        IQuaneVelKernel k = m_Frame.Main.QuaneVelKernel;
        string file = Path.Combine(Path.GetTempPath(), "frame_saveas_" + Guid.NewGuid().ToString("N") + ".PW5");
        // AutoResetEvent lets each Set release one WaitOne, so every menu action below waits for
        // its own new, open or save event.
        AutoResetEvent done = new AutoResetEvent(false);
        EventHandler<QuaneVelEventActionProjectArgs> h = (s, e) => done.Set();
        EventHandler<QuaneVelEventActionProjectSaveArgs> hs = (s, e) => done.Set();
        k.Action.NewProjectEvent += h; k.Action.OpenProjectEvent += h; k.Action.SaveProjectEvent += hs;
        try
        {
            m_Frame.Menu("&File", "&New");
            Assert.True(done.WaitOne(30000));
            // Adding a HART Gateway also gives it one child channel, which Single takes as the
            // device's parent.
            IQuaneVelProjectNode gw = m_Frame.Add(null, "HART Gateway");
            gw.EndSetTagname(gw.BeginSetTagname("", "GW_FRAME", null, null));
            IQuaneVelProjectNode dev = m_Frame.Add(gw.Children.Single(), "HART Device");
            dev.EndSetTagname(dev.BeginSetTagname("", "DEV_FRAME", null, null));
            // Damping is written straight into the test DTM's values; reading it after the reopen
            // shows DTM data goes into the project file.
            FrameFixture.Values(dev)["Damping"] = "3.25";
            m_Frame.Menu("&File", "Save &as ...");
            m_Frame.AnswerFileDialog(file);
            Assert.True(done.WaitOne(30000));
            Assert.True(File.Exists(file));
            m_Frame.Menu("&File", "&New");
            Assert.True(done.WaitOne(30000));
            // File New leaves an empty project, so the later nodes can only come from the file.
            Assert.Empty(k.Project.Collection);
            m_Frame.Menu("&File", "&Open ...");
            m_Frame.AnswerFileDialog(file);
            Assert.True(done.WaitOne(30000));
        }
        finally { k.Action.NewProjectEvent -= h; k.Action.OpenProjectEvent -= h; k.Action.SaveProjectEvent -= hs; }
        IQuaneVelProjectNode opened = k.Project.GetProjectNodeByTag("DEV_FRAME").Single();
        Assert.Equal(file, k.Project.Name);
        // The device's parent is the channel and the channel's parent the gateway, so the tree
        // survives save and open.
        Assert.Equal("GW_FRAME", opened.Parents[0].Parents[0].Tagname);
        Assert.Equal("HART Device", opened.CatalogueObject.Name);
        Assert.Equal("3.25", FrameFixture.Values(opened)["Damping"]);
        // The main window title is polled until it shows a .PW5 name, which must be the saved
        // file's.
        Assert.Contains("frame_saveas_", m_Frame.WaitFor(() => m_Frame.OnGui(() => m_Frame.Main.Text.Contains(".PW5") ? m_Frame.Main.Text : null)));
    }

    [Fact]
    public void AddinMenuEntryOpensItsWindow()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        // The Trace-Monitor add-in, found by its Name through IQuaneVelInfomation.
        IQuaneVelAddinKernel monitor = ui.AddinCollection.First(a => ((IQuaneVelInfomation)a).Name == "Trace-Monitor");
        m_Frame.Menu("&Tools", "&Monitor");
        IQuaneVelWindow wnd = m_Frame.WaitFor(() => ui.WindowCollection.FirstOrDefault(w => w.Source == monitor));
        Assert.NotNull(wnd);
        // Page may still be null right after the window appears, so its tab text is polled until
        // it reads the add-in's name.
        Assert.Equal("Trace-Monitor", m_Frame.WaitFor(() => m_Frame.OnGui(() => ((frmWindow)wnd).Page?.Text == "Trace-Monitor" ? "Trace-Monitor" : null)));
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
    }

    [Fact]
    public void MonitorShowsTheKernelsTraceLive()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        IQuaneVelAddinKernel monitor = ui.AddinCollection.First(a => ((IQuaneVelInfomation)a).Name == "Trace-Monitor");
        m_Frame.Menu("&Tools", "&Monitor");
        IQuaneVelWindow wnd = m_Frame.WaitFor(() => ui.WindowCollection.FirstOrDefault(w => w.Source == monitor));
        // Opening the monitor turns the kernel's log on; the empty string is a non-null result
        // that ends the wait once LogActive is true.
        Assert.NotNull(m_Frame.WaitFor(() => m_Frame.Main.QuaneVelKernel.Log.LogActive ? "" : null));
        // Adding a node writes the trace entry looked for in the grid below.
        m_Frame.Add(null, "HART Gateway");
        // The monitor's grid (row texts and classes), as the user reads it.
        Control ctrl = m_Frame.OnGui(() => ((Control)wnd).Controls[0]);
        // The grid is the control's non-public flxComm property, used through dynamic so its type
        // need not be referenced.
        dynamic grid = ctrl.GetType().GetProperty("flxComm", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).GetValue(ctrl);
        // Row 0 is skipped as the header; the lookup gives the class of the row whose text is the
        // project's add entry, or null while it is absent.
        Func<string> row = () => m_Frame.OnGui(() => { for (int r = 1; r < grid.Rows.Count; r++) if (grid.GetData(r, "MsgText") == "+PWBO.clsProject.ActionAddProjectNodeFromCatalogue") return (string)grid.GetData(r, "MsgClass"); return null; });
        Assert.Equal("Trace", m_Frame.WaitFor(row));
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
        // Closing the monitor turns the log off again.
        Assert.False(m_Frame.Main.QuaneVelKernel.Log.LogActive);
    }

    [Fact]
    public void ProjectFileOnTheCommandLineIsOpenedAtStart()
    {
        IQuaneVelKernel k = m_Frame.Main.QuaneVelKernel;
        string file = Path.Combine(Path.GetTempPath(), "frame_cmdline_" + Guid.NewGuid().ToString("N") + ".PW5");
        IQuaneVelAction a = k.Action;
        // noSave replaces the current project without saving it, so the file holds only this
        // gateway and its channel.
        Assert.True(a.EndNewProject(a.BeginNewProject("", "", QuaneVelEnumSaveMode.noSave, null, null)));
        IQuaneVelProjectNode gw = m_Frame.Add(null, "HART Gateway");
        gw.EndSetTagname(gw.BeginSetTagname("", "GW_CMDLINE", null, null));
        Assert.True(a.EndSaveProject(a.BeginSaveProject("", file, false, null, null)));
        FrameInDomain frame = FrameInDomain.Create(file);
        // A second frame opens the file from its command line. Project gives "name:tags", tags
        // sorted with empty ones dropped, so the channel's tag HART Channel 1 follows the
        // gateway's. The wait is 120 s for a whole start.
        Assert.Equal(file + ":GW_CMDLINE,HART Channel 1", m_Frame.WaitFor(() => { string p = frame.Project(); return p.StartsWith(file) ? p : null; }, 120));
    }

    [Fact]
    public void MissingProjectFileWithAnAbsolutePathIsReported()
    {
        string file = Path.Combine(Path.GetTempPath(), "frame_missing_" + Guid.NewGuid().ToString("N") + ".PW5");
        FrameInDomain frame = FrameInDomain.Create(file);
        // The message must quote the full path in angle brackets; "no message" makes a timeout
        // fail Contains with a readable text.
        Assert.Contains("<" + file + ">", m_Frame.WaitFor(() => frame.Messages().FirstOrDefault(), 120) ?? "no message");
    }

    [Fact]
    public void SaveOnAFreshStartAsksForTheFile()
    {
        FrameInDomain frame = FrameInDomain.Create();
        // Menu gives false until the File menu is enabled, so this waits for the kernel and then
        // clicks Save. A fresh frame has no file, so the file dialog must appear with no message.
        Assert.NotNull(m_Frame.WaitFor(() => frame.Menu("&File", "&Save") ? "" : null, 120));
        Assert.NotNull(m_Frame.WaitFor(() => frame.FileDialogShown() ? "" : null));
        Assert.Empty(frame.Messages());
    }

    [Fact]
    public void ToolsMenuOpensTheUserOptionsPage()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        object ua = ((PWID.Intern.Interfaces.IQuaneVelKernelInt)ui.QuaneVelKernel).UserAuthentication;
        m_Frame.Menu("&Tools", "&User administration ...");
        IQuaneVelWindow wnd = m_Frame.WaitFor(() => ui.WindowCollection.FirstOrDefault(w => w.Source == ua));
        Assert.NotNull(wnd);
        Assert.Equal("ctrlOptions", m_Frame.OnGui(() => ((Control)wnd).Controls[0].GetType().Name));
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
    }

    [Fact]
    public void ToolsMenuOffersNoUserAdministrationToTheOperator()
    {
        // Bediener on, with a password, and the administrator's password set (PWUA's Encrypt("bediener"), Encrypt("admin")): the start asks for the login.
        string users = clsSystemInformation.CREGPATH + "Users";
        object avail, admin;
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(users))
        {
            avail = k.GetValue("UserAvail");
            admin = k.GetValue("Password4");
            k.SetValue("UserAvail", "01000");
            k.SetValue("Password1", "QPFHPJJFNSOPIRIFLEMKJOGRGEOJKLKEFRLPFHJLKOGNHKNJKT");
            k.SetValue("Password4", "KLBIOMJVNKKRNOEEMSKRLENGJPOSKTOWELPKINLMPHIOEOKPEN");
        }
        try
        {
            // With passwords set the new frame shows its login page; SignInAsFirstRole signs in
            // and returns the Tools menu's entries.
            string[] tools = FrameInDomain.Create().SignInAsFirstRole("bediener");
            Assert.Contains("&Monitor", tools);
            Assert.DoesNotContain("&User administration ...", tools);
        }
        finally
        {
            using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(users))
            {
                k.SetValue("UserAvail", avail);
                k.SetValue("Password4", admin);
                k.DeleteValue("Password1");
            }
        }
    }

    [Fact]
    public void AddWithNoSelectedNodeAddsAtTheProjectRoot()
    {
        // As the catalogue's Hinzufuegen and double-click and the project view's add do while HOST PC is selected.
        IQuaneVelProject p = m_Frame.Main.QuaneVelKernel.Project;
        IQuaneVelCatalogueNode cat = m_Frame.Main.QuaneVelKernel.Catalogue.Collection.First(c => c.Name == "HART Gateway 2");
        // Counts the nodes without parents first, so the add shows up as one more root node.
        int count = p.Collection.Count(n => n.Parents.Count == 0);
        // A null node adds at the root and gives back a non-empty id; the node itself appears
        // later, so it is polled for.
        Assert.NotEqual("", m_Frame.Main.Action.ProjectAddCatalogueNode(clsGuid.GetGuid(), null, cat));
        Assert.NotNull(m_Frame.WaitFor(() => p.Collection.Count(n => n.Parents.Count == 0) > count ? p : null));
    }

    [Fact]
    public void DraggingOverATabBringsItToTheFront()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        IQuaneVelWindow wnd = ui.GetWindow(ui.EndShowWindow(ui.BeginShowWindow("", new TestSource(), QuaneVelEnumUserinterfaceType.Others, "x", null, null)));
        // Single asserts the main window holds exactly one TabControl.
        TabControl tabs = m_Frame.OnGui(() => m_Frame.Main.Controls.OfType<TabControl>().Single());
        Assert.Equal(0, m_Frame.OnGui(() =>
        {
            // A point 3 px inside the first tab, turned into screen coordinates since
            // DragEventArgs carries screen positions.
            Point p = tabs.PointToScreen(tabs.GetTabRect(0).Location + new Size(3, 3));
            // OnDragOver is protected, so it is called through reflection to act as a drag over
            // the tab; the first tab must then be selected.
            typeof(Control).GetMethod("OnDragOver", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)
                .Invoke(tabs, new object[] { new DragEventArgs(new DataObject(DataFormats.Text, "id"), 1, p.X, p.Y, DragDropEffects.Move, DragDropEffects.None) });
            return tabs.SelectedIndex;
        }));
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
    }

    [Fact]
    public void HelpMenuListsOnlyTheAddinsWithAnAboutPage()
    {
        // Items[3] is the Help menu by position; its entries list one About line per add-in that
        // has an about page.
        string[] items = m_Frame.OnGui(() => ((ToolStripMenuItem)m_Frame.Main.MainMenuStrip.Items[3]).DropDownItems.Cast<ToolStripItem>().Select(i => i.Text).ToArray());
        Assert.Contains("About Project view", items);
        Assert.Empty(items.Intersect(new[] { "About Trace-Monitor", "About Gerätekatalog", "About Fehlermeldungen" }));
    }

    [Fact]
    public void DeviceMenuKeepsTheNodesStructureAndItsReportOpensThePrintWindow()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        IQuaneVelProjectNode gw = m_Frame.Add(null, "HART Gateway");
        Assert.True(AsyncResultFactory.EndActionBool(ui.BeginShowDeviceMenu("", gw, null, null)));
        // The open context menu is taken from ToolStripManager's non-public static list
        // toolstrips, as the last visible ContextMenuStrip.
        ContextMenuStrip cm = m_Frame.OnGui(() => ((List<WeakReference>)typeof(ToolStripManager).GetField("toolstrips", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null))
            .Select(w => w.Target).OfType<ContextMenuStrip>().Last(c => c.Visible));
        ToolStripItem[] items = m_Frame.OnGui(() => cm.Items.Cast<ToolStripItem>().ToArray());
        // No item is a plain "-" text entry, yet separators exist, so they are real
        // ToolStripSeparators; at least one entry other than Print keeps a submenu.
        Assert.DoesNotContain(items, i => i.Text == "-");
        Assert.Contains(items, i => i is ToolStripSeparator);
        Assert.Contains(items, i => i.Text != "&Print" && (i as ToolStripMenuItem)?.HasDropDownItems == true);
        // The first Print entry opens the print window; the menu is closed in the same GUI call.
        m_Frame.OnGui(() => { ((ToolStripMenuItem)items.Single(i => i.Text == "&Print")).DropDownItems[0].PerformClick(); cm.Close(); return true; });
        IQuaneVelWindow wnd = m_Frame.WaitFor(() => ui.WindowCollection.FirstOrDefault(w => w.Source == gw && w.UiTyp == QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING));
        Assert.NotNull(wnd);
        // The print window shows the gateway's tag in its first non-empty text box.
        Assert.Contains(gw.Tagname, m_Frame.WaitFor(() => m_Frame.OnGui(() => ((Control)wnd).Controls[0].Controls.OfType<TextBox>().FirstOrDefault(t => t.Text != "")?.Text)));
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
    }

    [Fact]
    public void ClipboardWindowOpenAtExitIsSavedToComeBack()
    {
        // The setting is set to "0" first, so a "1" afterwards can only come from the exit.
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(@"Software\QuaneVel\QuaneVel 4.0\Settings"))
            k.SetValue("frmClipboard", "0");
        // A fresh frame opens the clipboard, exits and reports the saved setting, or a message if
        // the frame did not close.
        Assert.Equal("1", FrameInDomain.Create().ExitWithClipboardOpen());
    }

    [Fact]
    public void WindowThatCannotBeCreatedIsReportedAndTheStartGoesOn()
    {
        // The device configuration wizard's WPF window does not load under Mono; the wizard reads the process's command line.
        IQuaneVelAction a = m_Frame.Main.QuaneVelKernel.Action;
        // A new, saved project file; the frame process below opens it from its command line.
        string file = Path.Combine(Path.GetTempPath(), "frame_exclusive_" + Guid.NewGuid().ToString("N") + ".PW5");
        Assert.True(a.EndNewProject(a.BeginNewProject("", "", QuaneVelEnumSaveMode.noSave, null, null)));
        Assert.True(a.EndSaveProject(a.BeginSaveProject("", file, false, null, null)));
        // A separate process, not an application domain, since the wizard reads the process's
        // command line.
        string exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/QuaneVelFrame.exe"));
        // Windows with the product title before the start; Split of "" gives one empty entry, so
        // Except still works.
        string[] named = (XWindows("^QuaneVel 5\\.0$") ?? "").Split('\n');
        using (System.Diagnostics.Process p = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("mono", "\"" + exe + "\" /EXCLUSIVEADDIN /ADDIN={5F25B385-9066-4CEA-869C-7ED38A22EF80} /SANDBOX \"" + file + "\"") { UseShellExecute = false }))
        {
            try
            {
                // On the screen: the main window named after the opened project, then a new window under the product name: the error's message box.
                Assert.NotNull(m_Frame.WaitFor(() => XWindows(Path.GetFileName(file)), 120));
                // A window id with that title that was not there before the start counts as the
                // error's message box.
                Assert.NotNull(m_Frame.WaitFor(() => (XWindows("^QuaneVel 5\\.0$") ?? "").Split('\n').Except(named).FirstOrDefault()));
            }
            finally { p.Kill(); }
        }
    }

    [Fact]
    public void UploadOfASubtreeWithNothingToUploadEnds()
    {
        IQuaneVelProject p = m_Frame.Main.QuaneVelKernel.Project;
        // The gateway's single channel; nothing under it is uploadable, and the upload covers the
        // whole subtree.
        IQuaneVelProjectNode channel = m_Frame.Add(null, "HART Gateway").Children.Single();
        IAsyncResult r = p.BeginUploadNode(clsGuid.GetGuid(), channel.Id, true, false, null, null);
        // The upload must end within 10 s and report success.
        Assert.True(r.AsyncWaitHandle.WaitOne(10000));
        Assert.True(p.EndUploadNode(r));
    }

    [Fact]
    public void DownloadOfANodeTheUserDoesNotConnectReportsTheNode()
    {
        IQuaneVelProject p = m_Frame.Main.QuaneVelKernel.Project;
        IQuaneVelProjectNode dev = m_Frame.Add(m_Frame.Add(null, "HART Gateway").Children.Single(), "HART Device");
        List<QuaneVelEventActionProjectNodeArgs> reported = new List<QuaneVelEventActionProjectNodeArgs>();
        // Collects every download event under a lock, as events may arrive on another thread.
        EventHandler<QuaneVelEventActionProjectNodeArgs> h = (s, e) => { lock (reported) reported.Add(e); };
        p.DownloadNodeEvent += h;
        // The frame answers the question whether to connect the offline node with OK, not Yes.
        try { Assert.False(p.EndDownloadNode(p.BeginDownloadNode(clsGuid.GetGuid(), dev.Id, false, false, null, null))); }
        finally { p.DownloadNodeEvent -= h; }
        // The device must be reported with Success false.
        Assert.Contains(reported, e => e.ProjectNode == dev && !e.Success);
    }

    [Fact]
    public void VetoedCatalogueScanKeepsTheCatalogue()
    {
        IQuaneVelKernel k = m_Frame.Main.QuaneVelKernel;
        int count = k.Catalogue.Collection.Count;
        // Cancelling the valid event vetoes the scan, so EndScanDeviceCatalogue throws.
        EventHandler<QuaneVelEventCancelBaseArgs> veto = (s, e) => e.Cancel = true;
        k.Action.ScanDeviceCatalogueValidEvent += veto;
        try { Assert.ThrowsAny<Exception>(() => k.Action.EndScanDeviceCatalogue(k.Action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), null, null))); }
        finally { k.Action.ScanDeviceCatalogueValidEvent -= veto; }
        // The fixture's scan filled the catalogue, so an unchanged count shows the veto left the
        // entries in place.
        Assert.NotEqual(0, count);
        Assert.Equal(count, k.Catalogue.Collection.Count);
    }

    [Fact]
    public void PlantNodeEditedAfterOpenIsSavedWithTheProject()
    {
        IQuaneVelAction a = m_Frame.Main.QuaneVelKernel.Action;
        IQuaneVelPlant plant = m_Frame.Main.QuaneVelKernel.Plant;
        string file = Path.Combine(Path.GetTempPath(), "frame_plant_" + Guid.NewGuid().ToString("N") + ".PW5");
        Assert.True(a.EndNewProject(a.BeginNewProject("", "", QuaneVelEnumSaveMode.noSave, null, null)));
        // The plant node is saved as "Before", reopened, renamed "After" and saved again; the
        // second open must show the new caption.
        plant.EndAddPlantNode(plant.BeginAddPlantNode(clsGuid.GetGuid(), null, null, "Before", null, null, null, null));
        Assert.True(a.EndSaveProject(a.BeginSaveProject("", file, false, null, null)));
        Assert.True(a.EndOpenProject(a.BeginOpenProject("", file, QuaneVelEnumSaveMode.noSave, null, null)));
        // Single holds because the new project has only the one plant node.
        IQuaneVelPlantNode node = plant.Collection.Single();
        Assert.True(node.EndSetCaption(node.BeginSetCaption("", "After", null, null)));
        Assert.True(a.EndSaveProject(a.BeginSaveProject("", file, false, null, null)));
        Assert.True(a.EndOpenProject(a.BeginOpenProject("", file, QuaneVelEnumSaveMode.noSave, null, null)));
        Assert.Equal("After", plant.Collection.Single().Caption);
    }

    /// <summary>
    /// Window ids matching an xdotool name pattern, one per line, or null when none match.
    /// </summary>
    private static string XWindows(string name)
    {
        using (System.Diagnostics.Process x = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("xdotool", "search --name \"" + name + "\"") { UseShellExecute = false, RedirectStandardOutput = true }))
        {
            // Output is read to the end before WaitForExit, so a full output pipe cannot block the
            // tool.
            string ids = x.StandardOutput.ReadToEnd().Trim();
            x.WaitForExit();
            return ids == "" ? null : ids;
        }
    }
}

/// <summary>
/// The frame program started in its own application domain (its kernel and add-ins keep their own
/// globals there), as a second start of QuaneVelFrame.exe with a command line.
/// </summary>
public class FrameInDomain : MarshalByRefObject
{
    /// <summary>
    /// Messages recorded inside the frame's domain; Messages() hands out a copy across the domain
    /// boundary.
    /// </summary>
    private readonly List<string> m_Messages = new List<string>();

    /// <summary>
    /// Runs the frame program in a new domain whose base is the frame's folder, so its assemblies
    /// and their static state load there. The returned object is a proxy to the instance in that
    /// domain.
    /// </summary>
    public static FrameInDomain Create(params string[] args)
    {
        string exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/QuaneVelFrame.exe"));
        AppDomain domain = AppDomain.CreateDomain("frame" + Guid.NewGuid().ToString("N"), null, new AppDomainSetup { ApplicationBase = Path.GetDirectoryName(exe) + Path.DirectorySeparatorChar });
        // Loads this test assembly into the new domain and creates FrameInDomain there; calls
        // through it run in that domain.
        FrameInDomain frame = (FrameInDomain)domain.CreateInstanceFromAndUnwrap(typeof(FrameInDomain).Assembly.Location, typeof(FrameInDomain).FullName);
        frame.Start(exe, args);
        return frame;
    }

    /// <summary>Starts the program; its message boxes are answered OK and recorded (the kernel starts after the window is shown).</summary>
    public void Start(string exe, string[] args)
    {
        // ExecuteAssembly runs the program's Main on an STA background thread and returns only
        // when the program ends.
        Thread t = new Thread(() => AppDomain.CurrentDomain.ExecuteAssembly(exe, args)) { IsBackground = true };
        t.SetApartmentState(ApartmentState.STA);
        t.Start();
        IQuaneVelUIKernel ui = null;
        // Polls up to 1200 × 50 ms, 60 s, for the first open form that implements the UI kernel.
        for (int i = 0; i < 1200 && (ui = Main()) == null; i++) Thread.Sleep(50);
        // The handler is attached only once the form exists, so messages shown before that are not
        // recorded.
        ui.ShowMessageBoxValidEvent += (s, e) => { lock (m_Messages) m_Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
    }

    /// <summary>
    /// Application.OpenForms is per domain, so this finds the frame of this domain.
    /// </summary>
    private static IQuaneVelUIKernel Main() => Application.OpenForms.OfType<IQuaneVelUIKernel>().FirstOrDefault();

    /// <summary>
    /// A copy taken under the lock, so the caller gets a stable array.
    /// </summary>
    public string[] Messages() { lock (m_Messages) return m_Messages.ToArray(); }

    /// <summary>Chooses the frame menu entry once its top menu is enabled (the kernel is up); false before.</summary>
    public bool Menu(string top, string entry)
    {
        Form f = (Form)Main();
        return (bool)f.Invoke(new Func<bool>(() =>
        {
            ToolStripMenuItem m = f.MainMenuStrip.Items.Cast<ToolStripMenuItem>().First(i => i.Text == top);
            // Clicks only while the top menu is enabled and returns that state, so a WaitFor
            // caller retries until the kernel is up.
            if (m.Enabled) m.DropDownItems.Cast<ToolStripItem>().First(i => i.Text == entry).PerformClick();
            return m.Enabled;
        }));
    }

    public bool FileDialogShown()
    {
        Form f = (Form)Main();
        return (bool)f.Invoke(new Func<bool>(() => Application.OpenForms.Cast<Form>().Any(d => d.Visible && d.GetType().Name == "DialogForm")));
    }

    /// <summary>Opens the clipboard (Tools menu) and exits as a user does; then the clipboard's saved window setting once the frame has closed.</summary>
    public string ExitWithClipboardOpen()
    {
        frmMain main = null;
        ToolStripItem clip = null;
        // Polls up to 1200 × 100 ms for a frmMain with a handle and a Clipboard entry in Items[2],
        // the Tools menu, ignoring &.
        for (int i = 0; i < 1200 && clip == null; i++, Thread.Sleep(100))
            if ((main = Application.OpenForms.OfType<frmMain>().FirstOrDefault()) != null && main.IsHandleCreated)
                clip = (ToolStripItem)main.Invoke(new Func<ToolStripItem>(() => ((ToolStripMenuItem)main.MainMenuStrip.Items[2]).DropDownItems.Cast<ToolStripItem>().FirstOrDefault(t => t.Text.Replace("&", "") == "Clipboard")));
        main.Invoke((MethodInvoker)clip.PerformClick);
        // Waits up to 30 s for a window captioned Clipboard before closing the frame.
        for (int i = 0; i < 300 && !main.WindowCollection.Any(w => w.Caption == "Clipboard"); i++) Thread.Sleep(100);
        main.Invoke((MethodInvoker)main.Close);
        // Waits up to 60 s for the frame to be disposed; the setting is read only then, with "0"
        // as default.
        for (int i = 0; i < 600 && !main.IsDisposed; i++) Thread.Sleep(100);
        return main.IsDisposed ? PWUtil5.clsRegistry.GetSettingExt(@"Software\QuaneVel\QuaneVel 4.0\", "Settings", "frmClipboard", "0") : "the frame did not close";
    }

    /// <summary>Signs in on the login page with its first role and the password; the Tools menu's entries once the kernel is up.</summary>
    public string[] SignInAsFirstRole(string password)
    {
        Form f = (Form)Main();
        Control[] role = new Control[0];
        // Polls up to 120 s for a cmbUser control on any open form, which is the login page.
        for (int i = 0; i < 1200 && role.Length == 0; i++, Thread.Sleep(100))
            role = (Control[])f.Invoke(new Func<Control[]>(() => Application.OpenForms.Cast<Form>().SelectMany(o => o.Controls.Find("cmbUser", true)).ToArray()));
        f.Invoke((MethodInvoker)(() =>
        {
            ((ComboBox)role[0]).SelectedIndex = 0;
            // The password box and OK button are siblings of cmbUser; the first role is chosen,
            // the password typed and OK clicked.
            role[0].Parent.Controls["txtPassword"].Text = password;
            ((Button)role[0].Parent.Controls["btOk"]).PerformClick();
        }));
        // The first top menu turns enabled once the kernel is up after the sign-in.
        for (int i = 0; i < 1200 && !(bool)f.Invoke(new Func<bool>(() => f.MainMenuStrip.Items[0].Enabled)); i++) Thread.Sleep(100);
        // Items[2] is the Tools menu by position; its entry texts are returned.
        return (string[])f.Invoke(new Func<string[]>(() => ((ToolStripMenuItem)f.MainMenuStrip.Items[2]).DropDownItems.Cast<ToolStripItem>().Select(t => t.Text).ToArray()));
    }

    /// <summary>The opened project's name and its nodes' tags, "" while the frame has no project.</summary>
    public string Project()
    {
        IQuaneVelUIKernel ui = Application.OpenForms.OfType<IQuaneVelUIKernel>().FirstOrDefault();
        IQuaneVelProject p = ui?.QuaneVelKernel?.Project;
        // "" while there is no project or it has no name yet, which WaitFor callers treat as not
        // started.
        if (p == null || p.Name == null) return "";
        return p.Name + ":" + string.Join(",", p.Collection.Select(n => n.Tagname).Where(t => t != "").OrderBy(t => t));
    }
}

/// <summary>An add-in's object that names its window's control, as the add-ins do.</summary>
public class TestSource : IQuaneVelDescriptor, IQuaneVelControlInformation
{
    public string Id => "TEST";
    public QuaneVelEnumObjectTyp ObjectTyp => QuaneVelEnumObjectTyp.ADDIN;
    public string Version => "1";

    public IAsyncResult BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
    {
        AsyncResult<QuaneVelUserInterfaceInformation> ar = new AsyncResult<QuaneVelUserInterfaceInformation>(callback, state);
        // Completes at once, synchronously, with info naming TestControl, the control the frame
        // hosts in the window.
        ar.SetAsCompleted(new QuaneVelUserInterfaceInformation("TestControl"), true);
        return ar;
    }
    public QuaneVelUserInterfaceInformation EndGetUserInterfaceInfo(IAsyncResult asyncResult) => AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
}

public class TestControl : UserControl, IQuaneVelControl
{
    /// <summary>
    /// Set from typinfo by BeginInitialise so tests can check what the frame passed in.
    /// </summary>
    public string TypInfo;
    public int Language => 1031;
    public Size StandardSize => new Size(200, 100);
    public event EventHandler<QuaneVelEventBaseArgs> StandardSizeChanged;

    /// <summary>
    /// An already completed result carrying value, for members that finish at once.
    /// </summary>
    private static IAsyncResult Done(bool value)
    {
        AsyncResult<bool> ar = new AsyncResult<bool>(null, null);
        ar.SetAsCompleted(value, true);
        return ar;
    }
    public IAsyncResult BeginInitialise(IQuaneVelWindow wnd, IQuaneVelDescriptor srcobj, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state) { TypInfo = typinfo; return Done(true); }
    public bool EndInitialise(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);
    public IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state) => Done(true);
    public bool EndSetLanguage(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);
    public IAsyncResult BeginUnload(AsyncCallback callback, object state) => Done(true);
    public bool EndUnload(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);
}
