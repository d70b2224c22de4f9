Imports PWID
Imports PWID.Enumerations
Imports PWID.Interfaces

Imports PWUtil5
Imports PWID.Classes
Imports PWID.EventArgs

''' <summary>
''' Host-facing add-in of the trace monitor: one main-menu entry opens or closes the monitor window
''' (ctrlMonitor), which shows the kernel's log (PWBOLog).
''' </summary>
Public Class clsAddin
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelAddinKernel
    Implements PWID.Interfaces.IQuaneVelControlInformation

    ''' <summary>
    ''' Raised by the MonitorWndId setter with menu type Main, so the host can ask for the main menu
    ''' again and find the entry switched.
    ''' </summary>
    Public Event MenuChangedEvent As System.EventHandler(Of PWID.EventArgs.QuaneVelEventMenuChangedArgs) Implements PWID.Interfaces.IQuaneVelAddinKernel.MenuChangedEvent

#Region "Declarations"

    ''' <summary>
    ''' The two tokens are the typinfo of the single menu entry: ActionGetUserInterfaceInfo answers
    ''' CUIMONITORLOAD with ctrlMonitor, and ActionStartApplication answers CUIMONITORUNLOAD by
    ''' closing the open window.
    ''' </summary>
    Private Const CUIMONITORLOAD As String = "####MONITORLOAD####"
    Private Const CUIMONITORUNLOAD As String = "####MONITORUNLOAD####"

    ''' <summary>
    ''' Menu text, refreshed by SetLanguage; ActionGetMenu reads it each time the main menu is
    ''' built.
    ''' </summary>
    Private m_MenuMonitorStr As String
    ''' <summary>
    ''' Starts as "", so the first main menu built offers to open the monitor.
    ''' </summary>
    Private m_MonitorWndId As String = ""

    ''' <summary>
    ''' Set in ActionInitialise and cleared in ActionUnload; every GetWindow call goes through it.
    ''' </summary>
    Private m_PWPOUiKernel As PWID.Interfaces.IQuaneVelUIKernel
    ''' <summary>
    ''' Created in ActionInitialise; Language needs it, and MainLanguage hands back Nothing before
    ''' that.
    ''' </summary>
    Private m_MainLanguage As PWUtil5.clsLanguage
    Private m_NameStr As String

#End Region 'Declarations

#Region "Friend Methods..."

    Private Sub SetLanguage()
        Dim cName As String

        cName = TypeName(Me)
        ' Both texts are read from section "clsAddin", the result of TypeName(Me); the "&" in the
        ' default marks the menu access key.
        m_MenuMonitorStr = m_MainLanguage.GetString(cName, "MenuMonitor", "&Monitor")
        m_NameStr = m_MainLanguage.GetString(cName, cName, "Trace-Monitor")
    End Sub

#End Region 'Friend Methods...

#Region "Properties..."

    ''' <summary>
    ''' Shared with other classes of the add-in; Nothing before ActionInitialise has run.
    ''' </summary>
    Friend ReadOnly Property MainLanguage() As PWUtil5.clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property

    ''' <summary>
    ''' Id of the open monitor window, "" when none is open; ctrlMonitor sets it. The main menu is
    ''' asked for again, so its entry toggles between load and unload.
    ''' </summary>
    Friend Property MonitorWndId() As String
        Get
            Return m_MonitorWndId
        End Get
        Set(ByVal value As String)
            ' The value is stored before the event is raised, so a menu request set off by the
            ' event already sees it. Every assignment raises the event, even one that leaves the
            ' value unchanged.
            m_MonitorWndId = value
            RaiseEvent MenuChangedEvent(Me, New QuaneVelEventMenuChangedArgs(QuaneVelEnumMenuTyp.Main, Nothing))
        End Set
    End Property

#End Region 'Properties...

#Region "IQuaneVelControlInformation"

    ''' <summary>
    ''' Runs through StartAction with typ as Result1 and typinfo as Result2; failures of the lookup
    ''' are placed in the async result.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation) = CType(actionParam.AsyncResult, AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation))

            Dim ex As Exception = Nothing
            Dim ret As PWID.Classes.QuaneVelUserInterfaceInformation = Nothing
            Try
                ' The typinfo must equal CUIMONITORLOAD exactly; CUIMONITORUNLOAD and any other
                ' text leave ret as Nothing, since closing goes through ActionStartApplication
                ' instead.
                If actionParam.Result1 = QuaneVelEnumUserinterfaceType.normal AndAlso actionParam.Result2 = CUIMONITORLOAD Then
                    ret = New QuaneVelUserInterfaceInformation("ctrlMonitor")
                End If
            Catch e As Exception
                ex = e
            End Try

            ' False marks the completion as not synchronous, as this runs as a started action.
            If ex IsNot Nothing Then
                AsyncResult.SetAsCompleted(ex, False)
            Else
                AsyncResult.SetAsCompleted(ret, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Private Function BeginGetUserInterfaceInfo(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelControlInformation.BeginGetUserInterfaceInfo
        Dim actionParam As New ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation)(callback, state), "", typ, typinfo)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionGetUserInterfaceInfo)
    End Function

    Private Function EndGetUserInterfaceInfo(ByVal asyncResult As System.IAsyncResult) As PWID.Classes.QuaneVelUserInterfaceInformation Implements IQuaneVelControlInformation.EndGetUserInterfaceInfo
        Return AsyncResultFactory.EndAction(Of PWID.Classes.QuaneVelUserInterfaceInformation)(asyncResult)
    End Function

#End Region 'IQuaneVelControlInformation

#Region "IQuaneVelDescriptor"

    Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
        Get
            Return CCLASSID_ADDIN
        End Get
    End Property

    Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As PWID.Enumerations.QuaneVelEnumObjectTyp
        Get
            Return QuaneVelEnumObjectTyp.ADDIN
        End Get
    End Property

#End Region 'IQuaneVelDescriptor

#Region "IQuaneVelInfomation"

    Protected Overrides ReadOnly Property IQuaneVelInfomation_Name() As String
        Get
            Return m_NameStr
        End Get
    End Property

#End Region 'IQuaneVelInfomation

#Region "IQuaneVelAddinKernel"

    Public ReadOnly Property AddinTyp() As PWID.Enumerations.QuaneVelEnumAddinTyp Implements IQuaneVelAddinKernel.AddinTyp
        Get
            Return QuaneVelEnumAddinTyp.Eclipse3x
        End Get
    End Property

    Public ReadOnly Property Language() As Integer Implements IQuaneVelAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
    End Property

    ''' <summary>
    ''' Runs through StartAction with the menu type as Result1 and the project node as Result2; only
    ''' the menu type decides the answer.
    ''' </summary>
    Private Sub ActionGetMenu(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode) = state
            Dim AsyncResult As AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)) = CType(actionParam.AsyncResult, AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)))

            Try
                If actionParam.Result1 = QuaneVelEnumMenuTyp.Main Then
                    ' One entry that opens the window, or closes it when it is open (checked).
                    Dim ret As New List(Of QuaneVelMenuItem)
                    ' With no window open (m_MonitorWndId = "") the item gets True, False and
                    ' CUIMONITORLOAD; once ctrlMonitor has stored an id such as "w1", it gets
                    ' False, True and CUIMONITORUNLOAD, so the same entry opens or closes. IIf
                    ' evaluates both branches and returns Object, hence the CStr.
                    ret.Add(New QuaneVelMenuItem(m_MonitorWndId = "", m_MenuMonitorStr, m_MonitorWndId <> "", True, Nothing, Nothing, QuaneVelEnumUserinterfaceType.normal,
                                       CStr(IIf(m_MonitorWndId <> "", CUIMONITORUNLOAD, CUIMONITORLOAD))))
                    AsyncResult.SetAsCompleted(ret.AsReadOnly(), False)
                Else
                    ' Any other menu type completes with neither exception nor collection; CType
                    ' picks the exception overload, which a bare Nothing would leave ambiguous.
                    AsyncResult.SetAsCompleted(CType(Nothing, Exception), False)
                End If
            Catch e As Exception
                ' An error while building the entry completes the call with that exception instead
                ' of a menu.
                AsyncResult.SetAsCompleted(e, False)
            End Try

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Public Function BeginGetMenu(ByVal typ As PWID.Enumerations.QuaneVelEnumMenuTyp, ByVal node As PWID.Interfaces.IQuaneVelProjectNode, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginGetMenu
        Dim actionParam As New ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode)(New AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem))(callback, state), "", typ, node)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionGetMenu)
    End Function

    Public Function EndGetMenu(ByVal asyncResult As System.IAsyncResult) As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem) Implements IQuaneVelAddinKernel.EndGetMenu
        Return AsyncResultFactory.EndAction(Of System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem))(asyncResult)
    End Function

    ''' <summary>
    ''' The kernel is stored first, since the language object and the log both come from it;
    ''' SetLanguage needs the language object and so runs after it is created.
    ''' </summary>
    Private Sub ActionInitialise(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult1(Of PWID.Interfaces.IQuaneVelUIKernel) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Try
                m_PWPOUiKernel = actionParam.Result1
                ' &H407 is the LCID for German, matching the "GER" and "Deutsch" arguments.
                m_MainLanguage = New PWUtil5.clsLanguage(m_PWPOUiKernel.SystemInformation, "PWMONLNG", "PWMONGER.CHM", "GER", "Deutsch", &H407)
                PWBOLog = m_PWPOUiKernel.QuaneVelKernel.Log

                SetLanguage()
                ' Completes with True only when every step above has run; any exception goes into
                ' the result instead.
                AsyncResult.SetAsCompleted(True, False)
            Catch e As Exception
                AsyncResult.SetAsCompleted(e, False)
            End Try

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Public Function BeginInitialise(ByVal kernel As PWID.Interfaces.IQuaneVelUIKernel, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginInitialise
        ' kernel becomes Result1, which ActionInitialise stores before anything else.
        Dim actionParam As New ActionParameterResult1(Of PWID.Interfaces.IQuaneVelUIKernel)(New AsyncResult(Of Boolean)(callback, state), "", kernel)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionInitialise)
    End Function

    Public Function EndInitialise(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndInitialise
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Sub ActionSetLanguage(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult1(Of Integer) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Try
                ' Asking for the LCID already selected skips the reload. No MenuChangedEvent is
                ' raised here, so the new menu text shows only when the main menu is next built.
                If (actionParam.Result1 <> MainLanguage.SelectedLCID) Then
                    m_MainLanguage.SetLanguageLcid(actionParam.Result1, False)
                    SetLanguage()
                End If
                AsyncResult.SetAsCompleted(True, False)
            Catch e As Exception
                AsyncResult.SetAsCompleted(e, False)
            End Try

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Public Function BeginSetLanguage(ByVal languageid As Integer, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginSetLanguage
        Dim actionParam As New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionSetLanguage)
    End Function

    Public Function EndSetLanguage(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndSetLanguage
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' The unload token closes the open monitor window; the result is the reference id of that
    ''' unload, or "".
    ''' </summary>
    Private Sub ActionStartApplication(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of String) = CType(actionParam.AsyncResult, AsyncResult(Of String))

            Try
                Dim refid As String = ""
                ' All three must hold: normal type, the unload token and a stored window id;
                ' otherwise refid stays "" and the call still completes normally.
                If actionParam.Result1 = QuaneVelEnumUserinterfaceType.normal AndAlso actionParam.Result2 = CUIMONITORUNLOAD AndAlso m_MonitorWndId <> "" Then
                    Dim Win As IQuaneVelWindow = m_PWPOUiKernel.GetWindow(m_MonitorWndId)
                    ' When GetWindow gives Nothing for the stored id, refid stays "" and no window
                    ' is closed.
                    If Win IsNot Nothing Then
                        ' A new GUID becomes the reference id of this unload and is what
                        ' EndStartApplication returns. The unload is started with no callback and
                        ' not waited on, and m_MonitorWndId is left as it is by this method.
                        refid = clsGuid.GetGuid(False)
                        Win.BeginUnload(refid, Nothing, Nothing)
                    End If
                End If
                AsyncResult.SetAsCompleted(refid, False)
            Catch e As Exception
                AsyncResult.SetAsCompleted(e, False)
            End Try

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Public Function BeginStartApplication(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginStartApplication
        ' typ and typinfo become Result1 and Result2, which ActionStartApplication checks against
        ' the normal type and the unload token.
        Dim actionParam As New ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of String)(callback, state), "", typ, typinfo)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionStartApplication)
    End Function

    Public Function EndStartApplication(ByVal asyncResult As System.IAsyncResult) As String Implements IQuaneVelAddinKernel.EndStartApplication
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Private Function BeginTerminateApplication(ByVal refid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginTerminateApplication
        Return Nothing
    End Function

    Private Function EndTerminateApplication(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndTerminateApplication
        Return False
    End Function

    Private Sub ActionUnload(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameter = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Try
                ' An open window is closed before the kernel reference is dropped, as GetWindow
                ' needs the kernel; the GUID given as reference id is not returned to anyone.
                If m_MonitorWndId <> "" Then
                    Dim Win As IQuaneVelWindow = m_PWPOUiKernel.GetWindow(m_MonitorWndId)
                    If Win IsNot Nothing Then Win.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
                End If
                ' Cleared after the window has been asked to unload; later calls that need the
                ' kernel find Nothing until the add-in is initialised again.
                m_PWPOUiKernel = Nothing
                AsyncResult.SetAsCompleted(True, False)
            Catch e As Exception
                AsyncResult.SetAsCompleted(e, False)
            End Try

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    Public Function BeginUnload(ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginUnload
        ' The plain ActionParameter carries only the async result, since unloading needs no input.
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionUnload)
    End Function

    Public Function EndUnload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndUnload
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

#End Region 'IQuaneVelAddinKernel

End Class
