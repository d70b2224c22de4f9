Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Reflection
Imports C1.Win.C1FlexGrid
Imports Microsoft.Win32
Imports Moq
Imports PWID.Classes
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' The kernel's log as the monitor receives it: stores each entry and raises LogEvent (and
''' ClearEvent on clear), as PWBO's clsPWBO does.
''' </summary>
Public Class LogDouble
    Implements IQuaneVelLog

    ''' <summary>
    ''' Holds the entries in BeginAdd order. Collection exposes them read-only, and BeginClear
    ''' empties the list, which LogEntryReachesMonitorGrid checks through Assert.Empty.
    ''' </summary>
    Private ReadOnly m_Col As New List(Of QuaneVelLogDescriptor)
    Public Event AddEvent As EventHandler(Of QuaneVelEventActionLogDescriptorArgs) Implements IQuaneVelLog.AddEvent
    Public Event ClearEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelLog.ClearEvent
    Public Event LogEvent As EventHandler(Of QuaneVelEventLogDescriptorArgs) Implements IQuaneVelLog.LogEvent
    Public Event LogActiveEvent As EventHandler(Of QuaneVelEventBaseArgs) Implements IQuaneVelLog.LogActiveEvent

    ''' <summary>
    ''' Completes synchronously. It stores the entry, raises AddEvent and then LogEvent on the
    ''' caller's thread, and returns a result that is already complete. Any subscriber, such as the
    ''' monitor, has therefore handled the entry before BeginAdd returns.
    ''' </summary>
    Public Function BeginAdd(invokeid As String, src As IQuaneVelDescriptor, dest As IQuaneVelDescriptor, typ As QuaneVelEnumLogTyp, desc As String, callback As AsyncCallback, state As Object) As IAsyncResult Implements IQuaneVelLog.BeginAdd
        Dim log As New QuaneVelLogDescriptor(src, dest, typ, desc)
        m_Col.Add(log)
        RaiseEvent AddEvent(Me, New QuaneVelEventActionLogDescriptorArgs(invokeid, True, Nothing, log))
        RaiseEvent LogEvent(Me, New QuaneVelEventLogDescriptorArgs(log))
        Dim ar As New AsyncResult(Of QuaneVelLogDescriptor)(callback, state)
        ' The completed result carries the entry, and EndAdd hands it back through
        ' AsyncResultFactory.EndAction.
        ar.SetAsCompleted(log, True)
        Return ar
    End Function

    Public Function EndAdd(asyncResult As IAsyncResult) As QuaneVelLogDescriptor Implements IQuaneVelLog.EndAdd
        Return AsyncResultFactory.EndAction(Of QuaneVelLogDescriptor)(asyncResult)
    End Function

    Public Function BeginClear(invokeid As String, callback As AsyncCallback, state As Object) As IAsyncResult Implements IQuaneVelLog.BeginClear
        ' The list is emptied before ClearEvent is raised, so a handler that reads Collection
        ' already sees it empty.
        m_Col.Clear()
        RaiseEvent ClearEvent(Me, New QuaneVelEventActionBaseArgs(invokeid, True, Nothing))
        Dim ar As New AsyncResult(Of Boolean)(callback, state)
        ar.SetAsCompleted(True, True)
        Return ar
    End Function

    Public Function EndClear(asyncResult As IAsyncResult) As Boolean Implements IQuaneVelLog.EndClear
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public ReadOnly Property Collection As ReadOnlyCollection(Of QuaneVelLogDescriptor) Implements IQuaneVelLog.Collection
        Get
            Return m_Col.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property LogActive As Boolean Implements IQuaneVelLog.LogActive
        Get
            ' The log is always reported as active, and this class never raises LogActiveEvent.
            Return True
        End Get
    End Property
End Class

''' <summary>
''' The monitor add-in and its window as the frame drives them: clsAddin initialised with a UI
''' kernel (Moq) whose kernel log is a LogDouble, ctrlMonitor initialised in a shown form.
''' </summary>
Public Class MonitorTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance for each test, so this per-user settings key is removed before
    ''' and after every test. A display filter saved by RegExFilterHidesNonMatchingEntry therefore
    ''' cannot reach the other tests. The False argument means a missing key is not an error.
    ''' </summary>
    Private Const CSETTINGS As String = "Software\QuaneVel\QuaneVel 4.0\Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"
    Private ReadOnly m_Log As New LogDouble
    Private ReadOnly m_Form As New Form
    Private m_Addin As PWMonitor.clsAddin
    Private m_Monitor As PWMonitor.ctrlMonitor
    ''' <summary>
    ''' Paths of files the tests write. Each path is added before its file is written, so Dispose
    ''' deletes the file even when an assert fails.
    ''' </summary>
    Private ReadOnly m_Files As New List(Of String)

    Public Sub New()
        Registry.CurrentUser.DeleteSubKeyTree(CSETTINGS, False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Form.Dispose()
        Registry.CurrentUser.DeleteSubKeyTree(CSETTINGS, False)
        For Each f In m_Files
            File.Delete(f)
        Next
    End Sub

    Private Sub Start()
        Dim sys As New Mock(Of IQuaneVelSystemInformation)
        ' The UI kernel's system information points Path at the test output folder, and its kernel
        ' returns m_Log as the log. Every entry the tests add through m_Log therefore reaches the
        ' monitor. Settings a test needs must be written before Start is called.
        sys.Setup(Function(s) s.Path).Returns(AppDomain.CurrentDomain.BaseDirectory)
        Dim kernel As New Mock(Of IQuaneVelKernel)
        kernel.Setup(Function(k) k.Log).Returns(m_Log)
        Dim ui As New Mock(Of IQuaneVelUIKernel)
        ui.Setup(Function(u) u.SystemInformation).Returns(sys.Object)
        ui.Setup(Function(u) u.QuaneVelKernel).Returns(kernel.Object)
        m_Addin = New PWMonitor.clsAddin
        Dim addin As IQuaneVelAddinKernel = m_Addin
        ' The add-in must be initialised before its menu or UI information is asked for.
        Assert.True(addin.EndInitialise(addin.BeginInitialise(ui.Object, Nothing, Nothing)))

        ' The main menu opens the window with the load token; its UI info names ctrlMonitor.
        Dim item = addin.EndGetMenu(addin.BeginGetMenu(QuaneVelEnumMenuTyp.Main, Nothing, Nothing, Nothing)).Single()
        Dim info As IQuaneVelControlInformation = m_Addin
        ' Single() fails if the main menu offers more or fewer than one entry. The entry's UiTyp
        ' and UiTypInfo are then passed on unchanged to the control's initialisation.
        Assert.Equal("ctrlMonitor", info.EndGetUserInterfaceInfo(info.BeginGetUserInterfaceInfo(item.UiTyp, item.UiTypInfo, Nothing, Nothing)).Control)

        Dim wnd As New Mock(Of IQuaneVelWindow)
        wnd.Setup(Function(w) w.Id).Returns("wnd1")
        ' Fill docking inside the 900×400 form gives the grid a real size once the form is shown.
        m_Monitor = New PWMonitor.ctrlMonitor With {.Dock = DockStyle.Fill}
        Dim ctrl As IQuaneVelControl = m_Monitor
        Assert.True(ctrl.EndInitialise(ctrl.BeginInitialise(wnd.Object, m_Addin, item.UiTyp, item.UiTypInfo, Nothing, Nothing)))
        m_Form.Size = New Drawing.Size(900, 400)
        m_Form.Controls.Add(m_Monitor)
        m_Form.Show()
        ' There is no Application.Run loop on the test thread, so DoEvents lets the pending show
        ' and layout messages run before any entries are added.
        Application.DoEvents()

        ' The open window turns the entry into the unload entry.
        item = addin.EndGetMenu(addin.BeginGetMenu(QuaneVelEnumMenuTyp.Main, Nothing, Nothing, Nothing)).Single()
        ' The menu entry is read again after the control is initialised, and its Checked state is
        ' expected to reflect the open window.
        Assert.True(item.Checked)
    End Sub

    Private Function Member(Of T)(name As String) As T
        ' Designer controls in Visual Basic are WithEvents members compiled as properties, so
        ' GetProperty is used here rather than GetField. A wrong name gives Nothing, and GetValue
        ' then throws.
        Return CType(GetType(PWMonitor.ctrlMonitor).GetProperty(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(m_Monitor), T)
    End Function

    Private ReadOnly Property Grid As C1FlexGrid
        Get
            Return Member(Of C1FlexGrid)("flxComm")
        End Get
    End Property

    Private Sub Add(typ As QuaneVelEnumLogTyp, text As String)
        ' Each entry uses m_Addin as source and has no destination. LogDouble raises LogEvent
        ' synchronously, so the grid can be asserted as soon as Add returns.
        m_Log.EndAdd(m_Log.BeginAdd(clsGuid.GetGuid(False), m_Addin, Nothing, typ, text, Nothing, Nothing))
    End Sub

    Private Function Rows() As List(Of String)
        Dim ret As New List(Of String)
        ' Row 0 is the header, as the counts in the tests show (two entries give 3 rows, and a
        ' cleared grid has 1). An empty grid therefore yields an empty list.
        For r = 1 To Grid.Rows.Count - 1
            If Grid.Rows(r).Visible Then
                ' Each visible row becomes a string of EntryNr, Source, Destination, MsgClass and
                ' MsgText, then the time as HH:mm:ss.fff, then the MsgClass user data, all joined
                ' by pipes. Keeping the milliseconds lets the CSV round trip compare timestamps to
                ' the millisecond.
                ret.Add(String.Join("|", From c In {"EntryNr", "Source", "Destination", "MsgClass", "MsgText"} Select CStr(Grid.GetData(r, c))) &
                        "|" & CDate(Grid.GetData(r, "TimeStamp")).ToString("HH:mm:ss.fff") & "|" & CStr(Grid.GetUserData(r, "MsgClass")))
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' Runs the file dialog the button opens: types the file name and presses its OK button.
    ''' </summary>
    Private Sub ClickWithFile(button As String, dialog As String, path As String)
        Dim dlg As FileDialog = Member(Of FileDialog)(dialog)
        ' A Windows Forms Timer ticks on this thread's message loop, so its handler can run while
        ' the dialog opened by the button click is shown.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim f = GetType(FileDialog).GetField("fileNameComboBox", BindingFlags.Instance Or BindingFlags.NonPublic)
                                   Dim combo As ComboBox = f.GetValue(dlg)
                                   ' The dialog's private fields are looked up by name. Until the
                                   ' combo exists and is visible, the tick just returns and waits
                                   ' for the next one, 200 ms later.
                                   If combo Is Nothing OrElse Not combo.Visible Then Exit Sub
                                   ' The timer is stopped before typing, so a later tick cannot
                                   ' act on the dialog a second time.
                                   timer.Stop()
                                   combo.Text = path
                                   CType(GetType(FileDialog).GetField("openSaveButton", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dlg), Button).PerformClick()
                               End Sub
        timer.Start()
        Member(Of Button)(button).PerformClick()
        timer.Dispose()
        ' DoEvents then processes the messages left over from the click before the caller asserts.
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub LogEntryReachesMonitorGrid()
        Start()
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Device scan started")
        Add(QuaneVelEnumLogTyp.USER_ERROR_LOG, "Device not found")

        ' The grid holds the header row plus the two entries.
        Assert.Equal(3, Grid.Rows.Count)
        Assert.Equal("1", CStr(Grid.GetData(1, "EntryNr")))
        ' The grid shows m_Addin as "Trace-Monitor". Message classes appear as German texts, and
        ' the USER_ERROR_LOG row gets the MsgError style.
        Assert.Equal("Trace-Monitor", Grid.GetData(1, "Source"))
        Assert.Equal("Trace", Grid.GetData(1, "MsgClass"))
        Assert.Equal("Device scan started", Grid.GetData(1, "MsgText"))
        Assert.Equal("Fehler", Grid.GetData(2, "MsgClass"))
        Assert.Same(Grid.Styles("MsgError"), Grid.Rows(2).Style)
        ' Debug messages are not recorded by default.
        Add(QuaneVelEnumLogTyp.CONSOLE_LOG, "debug output")
        Assert.Equal(3, Grid.Rows.Count)

        ' Clear in record mode clears the kernel's log, and the grid follows its ClearEvent.
        Member(Of Button)("btClear").PerformClick()
        ' Clicking clear in record mode goes through the kernel's log. Both the log collection and
        ' the grid (which keeps only its header) must end up empty.
        Assert.Empty(m_Log.Collection)
        Assert.Equal(1, Grid.Rows.Count)
    End Sub

    <Fact>
    Public Sub RegExFilterHidesNonMatchingEntry()
        ' The display filter as the settings dialog keeps it.
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", "^Device <scan>")
        Start()
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Device scan started")
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Project saved")
        ' In record mode the filter does not apply, so both rows are visible.
        Assert.Equal(2, Rows().Count)

        ' Setting Checked directly raises the radio button's CheckedChanged. In display mode,
        ' non-matching rows are hidden rather than removed, so Rows(), which skips hidden rows,
        ' returns one row while the grid still holds two.
        Member(Of RadioButton)("rdModeShow").Checked = True
        Dim shown = Rows()
        Assert.Single(shown)
        Assert.Contains("Device scan started", shown(0))
        Assert.False(Grid.Rows(2).Visible)

        ' Back in record mode every row shows again.
        Member(Of RadioButton)("rdModeSave").Checked = True
        Assert.Equal(2, Rows().Count)
    End Sub

    <Fact>
    Public Sub PropertiesFollowTheRegExSearch()
        Start()
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Device scan started")
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Project saved")
        ' Row 1 ("Device scan started") is selected first. The search must then move to row 2, and
        ' the grid's selection is expected to follow, as asserted after the dialog closes.
        Grid.Select(1, 0)
        ' In the dialog a double-click opens: expand, search on with a pattern; the fields show the found row.
        Dim shown As String = Nothing
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The dialog is found among the open forms by its type name.
                                   ' The tick runs inside the modal loop of the form that the
                                   ' double-click opens.
                                   Dim frm = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "frmMsgProperties")
                                   If frm Is Nothing Then Exit Sub
                                   timer.Stop()
                                   CType(frm.Controls.Find("btExpand", True)(0), Button).PerformClick()
                                   ' "saved$" matches only "Project saved", so btNext has exactly
                                   ' one row to go to.
                                   frm.Controls.Find("CtrlRegExEditor1", True)(0).Text = "saved$"
                                   CType(frm.Controls.Find("btNext", True)(0), Button).PerformClick()
                                   shown = frm.Controls.Find("txtMsgText", True)(0).Text
                                   frm.Close()
                               End Sub
        timer.Start()
        ' OnDoubleClick is protected, so reflection raises it the way a real double-click would.
        ' When this call returns the dialog has been closed, and shown has been set.
        GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Grid, {EventArgs.Empty})
        timer.Dispose()
        Assert.True(Grid.Rows(2).Selected)
        Assert.Equal("Project saved", shown)
    End Sub

    <Fact>
    Public Sub SavedCsvOpensAgainWithSameRows()
        Start()
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Device scan started")
        Add(QuaneVelEnumLogTyp.USER_ERROR_LOG, "Device not found, retry")
        Add(QuaneVelEnumLogTyp.COMMUNICATION_LOG, "")
        Add(QuaneVelEnumLogTyp.TRACE_LOG, "Device scan finished")
        Dim before = Rows()
        ' Communication messages are not recorded by default; the comma is saved as ".".
        Assert.Equal(3, before.Count)
        before(1) = before(1).Replace(",", ".")

        ' A GUID in the file name keeps each run's file unique.
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "monitor" & Guid.NewGuid().ToString("N") & ".LOG")
        m_Files.Add(path)
        ClickWithFile("btSave", "comdlgSave", path)
        Assert.True(File.Exists(path))
        ' The file starts with a comma-separated header, in this column order.
        Assert.StartsWith("EntryNr,Source,Destination,TimeStamp,MsgClass,MsgText", File.ReadAllText(path))

        ' Opening is possible in display mode; it replaces the grid with the file's rows.
        Member(Of RadioButton)("rdModeShow").Checked = True
        ' Clearing in display mode must leave only the header row, so the rows read back
        ' afterwards can only come from the opened file.
        Member(Of Button)("btClear").PerformClick()
        Assert.Equal(1, Grid.Rows.Count)
        ClickWithFile("btOpen", "comdlgOpen", path)
        ' The comparison covers every field of each row, including the millisecond timestamp and
        ' the MsgClass user data, so the file has to preserve all of them.
        Assert.Equal(before, Rows())
    End Sub
End Class
