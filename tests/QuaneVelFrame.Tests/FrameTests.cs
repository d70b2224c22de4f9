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
    public readonly frmMain Main;
    public readonly List<string> Messages = new List<string>();
    public readonly List<string> ModalWindows = new List<string>();
    public readonly ManualResetEvent Started = new ManualResetEvent(false);
    public const string BadAddin = "{00000000-0000-0000-0000-00000000BAD0}";

    public FrameFixture()
    {
        string path = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../QuaneVelFrame/bin/Debug/"));
        clsRegistryData.Apply(Path.Combine(path, "QuaneVelFrame.reg"), path);
        Directory.CreateDirectory(new clsSystemInformation().CommonAppSettingsPath);
        // An add-in registered with a bad path, for the time of the start.
        using (Microsoft.Win32.RegistryKey k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(clsSystemInformation.CREGPATH + "PWADDIN\\" + BadAddin))
        {
            k.SetValue("PATH", "/nonexistent/Bad.dll");
            k.SetValue("OBJECT", "clsAddin");
        }
        frmMain main = null;
        ManualResetEvent created = new ManualResetEvent(false);
        Thread t = new Thread(() =>
        {
            main = new frmMain(new string[0]);
            main.ShowMessageBoxValidEvent += (s, e) => { lock (Messages) Messages.Add(e.Message); e.MsgReturn = QuaneVelEnumMessageReturn.Ok; e.Cancel = true; };
            main.ShowModalWindowValidEvent += (s, e) => { lock (ModalWindows) ModalWindows.Add(e.TypInfo); };
            main.InitialiseFinishedEvent += (s, e) => Started.Set();
            created.Set();
            Application.Run(main);
        });
        t.SetApartmentState(ApartmentState.STA);
        t.IsBackground = true;
        t.Start();
        created.WaitOne();
        Main = main;
        Started.WaitOne(60000);
        Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(clsSystemInformation.CREGPATH + "PWADDIN\\" + BadAddin, false);
    }

    public void Dispose() { }
}

public class FrameTests : IClassFixture<FrameFixture>
{
    private readonly FrameFixture m_Frame;

    public FrameTests(FrameFixture frame) { m_Frame = frame; }

    [Fact]
    public void StartsToMainWindowSignedInWithoutLoginPage()
    {
        Assert.True(m_Frame.Started.WaitOne(0), string.Join("; ", m_Frame.Messages));
        Assert.True((bool)m_Frame.Main.Invoke(new Func<bool>(() => m_Frame.Main.Visible)));
        Assert.Equal(QuaneVelEnumUserRole.Administrator, m_Frame.Main.QuaneVelKernel.UserRole);
        Assert.DoesNotContain("USERLOGIN", m_Frame.ModalWindows);
    }

    [Fact]
    public void AddinWithBadPathIsReportedInErrorHandler()
    {
        Assert.Contains(m_Frame.Main.QuaneVelKernel.ErrorHandler.Collection, e => e.Description.StartsWith("PWADDIN\\" + FrameFixture.BadAddin, StringComparison.OrdinalIgnoreCase));
    }

    [Fact]
    public void ProgramParameterHidesMenuBar()
    {
        IQuaneVelProgramParameter p = m_Frame.Main.ProgramParameter;
        string xml = "<?xml version=\"1.0\"?><QuaneVel><Parameters><ShowMenuBar showMenuBar=\"0\"/></Parameters></QuaneVel>";
        Assert.True(p.EndSetParameter(p.BeginSetParameter("", xml, null, null)));
        Assert.False((bool)m_Frame.Main.Invoke(new Func<bool>(() => m_Frame.Main.MainMenuStrip.Visible)));
        Assert.Equal(xml, p.Parameter);
        p.EndSetParameter(p.BeginSetParameter("", xml.Replace("\"0\"", "\"1\""), null, null));
    }

    [Fact]
    public void ShowWindowHostsTheNamedControlAndUnloadRemovesIt()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        string id = ui.EndShowWindow(ui.BeginShowWindow("", new TestSource(), QuaneVelEnumUserinterfaceType.Others, "x", null, null));
        IQuaneVelWindow wnd = ui.GetWindow(id);
        Assert.NotNull(wnd);
        Assert.Contains(wnd, ui.WindowCollection);
        Assert.Equal("x", ((TestControl)((Control)wnd).Controls[0]).TypInfo);
        Assert.True(wnd.EndSetCaption(wnd.BeginSetCaption("", "Caption", null, null)));
        Assert.Equal("Caption", wnd.Caption);
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
        Assert.Null(ui.GetWindow(id));
    }

    [Fact]
    public void GetWindowControlGivesAnUnhostedUserControl()
    {
        IQuaneVelUIKernel ui = m_Frame.Main;
        IQuaneVelWindow wnd = ui.EndGetWindowControl(ui.BeginGetWindowControl(new TestSource(), QuaneVelEnumUserinterfaceType.Others, "y", null, null));
        Assert.IsAssignableFrom<UserControl>(wnd);
        Assert.Null(((Control)wnd).Parent);
        Assert.True(wnd.EndUnload(wnd.BeginUnload("", null, null)));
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
        ar.SetAsCompleted(new QuaneVelUserInterfaceInformation("TestControl"), true);
        return ar;
    }
    public QuaneVelUserInterfaceInformation EndGetUserInterfaceInfo(IAsyncResult asyncResult) => AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
}

public class TestControl : UserControl, IQuaneVelControl
{
    public string TypInfo;
    public int Language => 1031;
    public Size StandardSize => new Size(200, 100);
    public event EventHandler<QuaneVelEventBaseArgs> StandardSizeChanged;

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
