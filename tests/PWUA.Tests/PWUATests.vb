Imports Microsoft.Win32
Imports Moq
Imports PWID.Classes
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' PWUA as the kernel joins it: BeginInitialise(kernel), BeginLogin, UserRole. The kernel and the
''' frame are stand-ins (Moq) that show the part's pages the way the frame does.
''' </summary>
Public Class PWUATests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own key name. It is used under both LocalMachine and
    ''' CurrentUser, and as the mock's LocalMachineRegistryPath, so tests never share user data;
    ''' Dispose deletes both trees.
    ''' </summary>
    Private ReadOnly m_Path As String = "SOFTWARE\QuaneVelTest\PWUA" & Guid.NewGuid().ToString("N")
    ''' <summary>
    ''' m_Messages collects the text of every message box the code asks for, and m_Pages the control
    ''' name of every page ShowPage creates.
    ''' </summary>
    Private ReadOnly m_Messages As New List(Of String)
    Private ReadOnly m_Pages As New List(Of String)
    ''' <summary>What the person does on a shown page.</summary>
    Private m_OnPage As Action(Of Control)

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree(m_Path, False)
        Registry.CurrentUser.DeleteSubKeyTree(m_Path, False)
    End Sub

    ''' <summary>
    ''' avail is written as UserAvail, and each password i that is not Nothing is stored encrypted
    ''' as "Password" &amp; i. For example, SetUsers("0100", Nothing, "bedienen", Nothing, Nothing,
    ''' "admin") writes only Password1 and Password4. The tests then log in as role 1 with
    ''' "bedienen".
    ''' </summary>
    Private Sub SetUsers(avail As String, ParamArray passwords As String())
        Using k = Registry.LocalMachine.CreateSubKey(m_Path & "\Users")
            k.SetValue("UserAvail", avail)
            For i = 0 To passwords.Length - 1
                If passwords(i) IsNot Nothing Then k.SetValue("Password" & i, Encrypt(passwords(i)))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Returns an IAsyncResult that is already complete and carries value, for the mocked Begin
    ''' methods. The matching End methods are set up separately.
    ''' </summary>
    Private Shared Function Done(Of T)(value As T) As IAsyncResult
        Dim ar As New AsyncResult(Of T)(Nothing, Nothing)
        ar.SetAsCompleted(value, True)
        Return ar
    End Function

    Private Function NewKernel() As IQuaneVelKernel
        ' With DefaultValue.Mock, members that are not set up return mocks instead of Nothing, so
        ' the code under test can walk the interfaces.
        Dim sys As New Mock(Of IQuaneVelSystemInformation) With {.DefaultValue = DefaultValue.Mock}
        sys.Setup(Function(s) s.LocalMachineRegistryPath).Returns(m_Path)
        sys.Setup(Function(s) s.Path).Returns(AppDomain.CurrentDomain.BaseDirectory)
        sys.Setup(Function(s) s.CommonAppSettingsPath).Returns(AppDomain.CurrentDomain.BaseDirectory)
        Dim ui As New Mock(Of IQuaneVelUIKernel) With {.DefaultValue = DefaultValue.Mock}
        ' As adds IQuaneVelGUIThreadInvoker to the same mock object, so casting UserInterface to
        ' that interface succeeds.
        ui.As(Of IQuaneVelGUIThreadInvoker)()
        ui.Setup(Function(u) u.SystemInformation).Returns(sys.Object)
        ui.Setup(Function(u) u.Language).Returns(1031)
        ' Every message box records its text and is answered Ok at once.
        ui.Setup(Function(u) u.BeginShowMessageBox(It.IsAny(Of String), It.IsAny(Of IQuaneVelDescriptor), It.IsAny(Of String), It.IsAny(Of String), It.IsAny(Of QuaneVelEnumMessageTypes), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Callback(Sub(g As String, s As IQuaneVelDescriptor, text As String, c As String, b As QuaneVelEnumMessageTypes, cb As AsyncCallback, st As Object) m_Messages.Add(text)) _
            .Returns(Function() Done(QuaneVelEnumMessageReturn.Ok))
        ui.Setup(Function(u) u.EndShowMessageBox(It.IsAny(Of IAsyncResult))).Returns(QuaneVelEnumMessageReturn.Ok)
        ' Modal windows are handled by calling ShowPage inside the callback. BeginShowModalWindow
        ' therefore returns only after m_OnPage has acted on the page. The window event handler
        ' that is passed in is never called.
        ui.Setup(Function(u) u.BeginShowModalWindow(It.IsAny(Of String), It.IsAny(Of IQuaneVelDescriptor), It.IsAny(Of QuaneVelEnumUserinterfaceType), It.IsAny(Of String), It.IsAny(Of EventHandler(Of PWID.EventArgs.QuaneVelEventWindowArgs)), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Callback(Sub(g As String, s As IQuaneVelDescriptor, typ As QuaneVelEnumUserinterfaceType, info As String, l As EventHandler(Of PWID.EventArgs.QuaneVelEventWindowArgs), cb As AsyncCallback, st As Object) ShowPage(s, typ, info)) _
            .Returns(Function() Done(""))
        ui.Setup(Function(u) u.EndShowModalWindow(It.IsAny(Of IAsyncResult))).Returns("")
        Dim kernel As New Mock(Of IQuaneVelKernel)
        kernel.Setup(Function(k) k.UserInterface).Returns(ui.Object)
        Return kernel.Object
    End Function

    ''' <summary>
    ''' Like the frame: asks the source which control the page has, creates it from the source's
    ''' assembly, initialises it with a window and shows it; m_OnPage then acts on it.
    ''' </summary>
    Private Sub ShowPage(src As IQuaneVelDescriptor, typ As QuaneVelEnumUserinterfaceType, info As String)
        Dim ci = DirectCast(src, IQuaneVelControlInformation)
        Dim uii = ci.EndGetUserInterfaceInfo(ci.BeginGetUserInterfaceInfo(typ, info, Nothing, Nothing))
        m_Pages.Add(uii.Control)
        Using frm As New Form
            ' The control's type is "PWUA." plus the UI information's Control name, looked up in
            ' the source's assembly. If the name does not match, GetType gives Nothing and
            ' CreateInstance throws.
            Dim ctl = DirectCast(Activator.CreateInstance(src.GetType().Assembly.GetType("PWUA." & uii.Control)), Control)
            Dim wnd As New Mock(Of IQuaneVelWindow)
            ' Unloading the window hides the form and completes with True.
            wnd.Setup(Function(w) w.BeginUnload(It.IsAny(Of String), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))).Callback(Sub() frm.Hide()).Returns(Function() Done(True))
            Dim ic = DirectCast(ctl, IQuaneVelControl)
            Assert.True(ic.EndInitialise(ic.BeginInitialise(wnd.Object, src, typ, info, Nothing, Nothing)))
            frm.Controls.Add(ctl)
            frm.Show()
            ' m_OnPage runs synchronously, and the form is disposed when it returns. Tests that
            ' lead to a page must set m_OnPage first.
            m_OnPage(ctl)
        End Using
    End Sub

    Private Shared Function Find(Of T As Control)(ctl As Control, name As String) As T
        ' Controls.Find searches all descendants. Index 0 throws if no control has that name.
        Return DirectCast(ctl.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Picks the role on the login page, types the password and presses OK.</summary>
    Private Shared Sub Login(ctl As Control, role As Integer, password As String)
        Dim cmb = Find(Of ComboBox)(ctl, "cmbUser")
        For i = 0 To cmb.Items.Count - 1
            ' Roles are matched by clsComboItem.Id rather than by position. If no item has that
            ' Id, the selection stays as it was.
            If CType(cmb.Items(i), clsComboItem).Id = role Then cmb.SelectedIndex = i
        Next
        Find(Of TextBox)(ctl, "txtPassword").Text = password
        Find(Of Button)(ctl, "btOk").PerformClick()
    End Sub

    Private Function Start(Optional ByRef ua As IQuaneVelUserAuthenticationInt = Nothing) As Boolean
        ' Every call creates a new clsPWUA with a new mocked kernel, so it reads the registry
        ' afresh; ChangedPasswordIsAcceptedAtNextLogin relies on this for its second start. The
        ' instance is handed back through ua.
        ua = DirectCast(New PWUA.clsPWUA(), IQuaneVelUserAuthenticationInt)
        Return ua.EndInitialise(ua.BeginInitialise(NewKernel(), Nothing, Nothing))
    End Function

    <Fact>
    Public Sub NoRoleAvailableRefusesStart()
        ' UserAvail is set to "0000" and no password is written.
        SetUsers("0000")
        ' Through the kernel: it loads PWDB and PWUA as the registry names them and initialises them.
        For Each p In {"PWDB", "PWUA"}
            Using k = Registry.LocalMachine.CreateSubKey(m_Path & "\" & p)
                ' For each part, PATH points to the DLL in the test output folder and OBJECT names
                ' its class, under the test's own registry path.
                k.SetValue("PATH", IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p & ".dll"))
                k.SetValue("OBJECT", "cls" & p)
            End Using
        Next
        Dim bo As New PWBO.clsPWBO()
        ' The result of initialisation is not asserted; the test only expects that exactly one
        ' message was shown.
        bo.EndInitialise(bo.BeginInitialise(NewKernel().UserInterface, Nothing, Nothing))
        Assert.Single(m_Messages)
        Assert.Contains("Benutzerinformationen", m_Messages(0))
    End Sub

    <Fact>
    Public Sub EmptyAdministratorPasswordSignsInSilently()
        Dim ua As IQuaneVelUserAuthenticationInt = Nothing
        ' Only Password4 is written, and it is empty; UserAvail is "0000".
        SetUsers("0000", Nothing, Nothing, Nothing, Nothing, "")
        Assert.True(Start(ua))
        Assert.True(ua.EndLogin(ua.BeginLogin(Nothing, Nothing)))
        ' No page was shown, so m_OnPage, which is never set in this test, was not needed.
        Assert.Empty(m_Pages)
        Assert.Equal(QuaneVelEnumUserRole.Administrator, ua.UserRole)
        Assert.Equal("Administrator", ua.UserName)
    End Sub

    <Fact>
    Public Sub LoginWithRightPassword()
        Dim ua As IQuaneVelUserAuthenticationInt = Nothing
        SetUsers("0100", Nothing, "bedienen", Nothing, Nothing, "admin")
        Assert.True(Start(ua))
        m_OnPage = Sub(c) Login(c, 1, "bedienen")
        Assert.True(ua.EndLogin(ua.BeginLogin(Nothing, Nothing)))
        Assert.Equal({"ctrlUserLogin"}, m_Pages)
        Assert.Empty(m_Messages)
        Assert.Equal(QuaneVelEnumUserRole.Operator, ua.UserRole)
        ' The logged-in role is stored per user as "1" under the Settings subkey.
        Assert.Equal("1", CStr(Registry.CurrentUser.OpenSubKey(m_Path & "\Settings").GetValue("UserRole")))
    End Sub

    <Fact>
    Public Sub LoginWithWrongPasswordIsRefused()
        Dim ua As IQuaneVelUserAuthenticationInt = Nothing
        SetUsers("0100", Nothing, "bedienen", Nothing, Nothing, "admin")
        Assert.True(Start(ua))
        m_OnPage = Sub(c) Login(c, 1, "falsch")
        ' The login result is not asserted. The test expects one message and no role.
        ua.EndLogin(ua.BeginLogin(Nothing, Nothing))
        Assert.Single(m_Messages)
        Assert.Contains("Ungültiges Passwort", m_Messages(0))
        Assert.Equal(QuaneVelEnumUserRole.None, ua.UserRole)
    End Sub

    <Fact>
    Public Sub ChangedPasswordIsAcceptedAtNextLogin()
        Dim ua As IQuaneVelUserAuthenticationInt = Nothing
        SetUsers("0000", Nothing, Nothing, Nothing, Nothing, "admin")
        Assert.True(Start(ua))
        ' The options page: enable role 2 (maintenance), give it a password in the change dialog, OK.
        m_OnPage = Sub(c)
                       ' The timer's tick runs in the message loop of frmUserChangePassword, which
                       ' btPassword2 opens. It fills in both password boxes with the new password
                       ' and confirms.
                       Find(Of CheckBox)(c, "chkUser2").Checked = True
                       Dim t As New Timer With {.Interval = 50}
                       AddHandler t.Tick, Sub()
                                              For Each f As Form In Application.OpenForms
                                                  If f.GetType().Name = "frmUserChangePassword" Then
                                                      t.Stop()
                                                      Find(Of TextBox)(f, "txtPassword0").Text = "wartung"
                                                      Find(Of TextBox)(f, "txtPassword1").Text = "wartung"
                                                      Find(Of Button)(f, "btOk").PerformClick()
                                                      Exit For
                                                  End If
                                              Next
                                          End Sub
                       t.Start()
                       Find(Of Button)(c, "btPassword2").PerformClick()
                       ' The options page's OK is pressed after the change dialog has closed, and
                       ' UserAvail is then expected to be "0010".
                       Find(Of Button)(c, "btOK").PerformClick()
                   End Sub
        ' The options page is opened directly, with ua as source and no type info.
        ShowPage(DirectCast(ua, IQuaneVelDescriptor), QuaneVelEnumUserinterfaceType.Options, "")
        Assert.Equal("0010", CStr(Registry.LocalMachine.OpenSubKey(m_Path & "\Users").GetValue("UserAvail")))

        ' Next start: role 2 is offered and its new password accepted.
        m_Pages.Clear()
        Assert.True(Start(ua))
        m_OnPage = Sub(c) Login(c, 2, "wartung")
        ua.EndLogin(ua.BeginLogin(Nothing, Nothing))
        Assert.Empty(m_Messages)
        Assert.Equal(QuaneVelEnumUserRole.Maintenance, ua.UserRole)
    End Sub
End Class
