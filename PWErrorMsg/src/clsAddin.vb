Imports PWID
Imports PWID.Enumerations
Imports PWID.Interfaces

Imports PWUtil5
Imports PWID.Classes
Imports PWID.EventArgs

''' <summary>
''' Host-facing add-in of the error message: for every error the kernel's error handler receives it
''' opens ctrlErrorMsg as a dialog with typinfo CUIERRORMESSAGE|error id, unless the error's source
''' is ignored. It gives no menu entries.
''' </summary>
Public Class clsAddin
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelAddinKernel
    Implements PWID.Interfaces.IQuaneVelControlInformation

    ''' <summary>
    ''' Required by IQuaneVelAddinKernel; nothing in this class raises it, since the menu it gives
    ''' never changes.
    ''' </summary>
    Public Event MenuChangedEvent As System.EventHandler(Of PWID.EventArgs.QuaneVelEventMenuChangedArgs) Implements PWID.Interfaces.IQuaneVelAddinKernel.MenuChangedEvent

#Region "Declarations"

    ''' <summary>
    ''' Set in ActionInitialise and cleared in ActionUnload; ErrorHandler_Add opens its dialogs
    ''' through it.
    ''' </summary>
    Private m_PWPOUiKernel As PWID.Interfaces.IQuaneVelUIKernel
    ''' <summary>
    ''' Created in ActionInitialise; before that, Language fails on the missing object and
    ''' MainLanguage returns Nothing.
    ''' </summary>
    Private m_MainLanguage As PWUtil5.clsLanguage
    ''' <summary>
    ''' Display name returned by IQuaneVelInfomation_Name, filled by SetLanguage at initialisation
    ''' and again on each change of language.
    ''' </summary>
    Private m_NameStr As String
    ' Ids of the sources whose errors open no window ("" for errors without source).
    Private m_IgnoreSources As New List(Of String)

#End Region 'Declarations

#Region "Friend Methods..."

    Private Sub SetLanguage()
        Dim cName As String

        ' TypeName(Me) gives "clsAddin", used as both section and key, so the name is read from
        ' that entry, with "Fehlermeldungen" when it is missing.
        cName = TypeName(Me)
        m_NameStr = m_MainLanguage.GetString(cName, cName, "Fehlermeldungen")
    End Sub

    ''' <summary>
    ''' Further errors of this source open no window until the add-in is unloaded.
    ''' </summary>
    Friend Sub AddIgnoreSource(ByVal id As String)
        ' List.Contains compares strings exactly and case-sensitively, so each id is stored once
        ' and a repeated call changes nothing.
        If Not m_IgnoreSources.Contains(id) Then m_IgnoreSources.Add(id)
    End Sub

#End Region 'Friend Methods...

#Region "Properties..."

    ''' <summary>
    ''' Lets other classes of the add-in share the language object; it is Nothing until
    ''' ActionInitialise has run.
    ''' </summary>
    Friend ReadOnly Property MainLanguage() As PWUtil5.clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property

#End Region 'Properties...

#Region "IQuaneVelControlInformation"

    ''' <summary>
    ''' Runs through AsyncResultFactory.StartAction with the parameters packed in
    ''' BeginGetUserInterfaceInfo: Result1 is the interface type, Result2 the typinfo. Failures of
    ''' the lookup are put into the async result; the outer Try only catches errors in completing or
    ''' tracing.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation) = CType(actionParam.AsyncResult, AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation))

            Dim ex As Exception = Nothing
            Dim ret As PWID.Classes.QuaneVelUserInterfaceInformation = Nothing
            Try
                Dim typinfo As String = actionParam.Result2
                ' Only "####ERRORMESSAGE####|<id>" under normal gives the error control.
                If actionParam.Result1 = QuaneVelEnumUserinterfaceType.normal AndAlso clsStringUtil.NextString(typinfo, "|") = CUIERRORMESSAGE Then
                    ret = New QuaneVelUserInterfaceInformation("ctrlErrorMsg")
                End If
            Catch e As Exception
                ex = e
            End Try

            ' The second argument False marks the completion as not synchronous, since this runs
            ' as a started action and not inside the Begin call.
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

    ''' <summary>
    ''' typ and typinfo become Result1 and Result2 of the action parameter; the IAsyncResult
    ''' returned here is the one EndGetUserInterfaceInfo later takes back.
    ''' </summary>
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
    ''' No menu type gets an entry: the window opens on the kernel's errors only.
    ''' </summary>
    Public Function BeginGetMenu(ByVal typ As PWID.Enumerations.QuaneVelEnumMenuTyp, ByVal node As PWID.Interfaces.IQuaneVelProjectNode, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginGetMenu
        ' The result is created and completed within this call, with True for synchronous
        ' completion, because no action is started.
        Dim AsyncResult As New AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem))(callback, state)
        ' CType(Nothing, Exception) picks the exception overload of SetAsCompleted, which a bare
        ' Nothing would leave ambiguous. Neither an exception nor a collection is set, so
        ' EndGetMenu has no menu items to hand back for any menu type or node.
        AsyncResult.SetAsCompleted(CType(Nothing, Exception), True)
        Return AsyncResult
    End Function

    Public Function EndGetMenu(ByVal asyncResult As System.IAsyncResult) As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem) Implements IQuaneVelAddinKernel.EndGetMenu
        Return AsyncResultFactory.EndAction(Of System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Classes.QuaneVelMenuItem))(asyncResult)
    End Function

    ''' <summary>
    ''' The kernel is stored first because the language object and the error handler both come from
    ''' it; ret only becomes True once every step has run.
    ''' </summary>
    Private Sub ActionInitialise(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ret As Boolean = False

            Dim actionParam As ActionParameterResult1(Of PWID.Interfaces.IQuaneVelUIKernel) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Dim ex As Exception = Nothing
            Try
                m_PWPOUiKernel = actionParam.Result1
                ' &H407 is the LCID for German, matching the "GER" and "Deutsch" arguments.
                m_MainLanguage = New PWUtil5.clsLanguage(m_PWPOUiKernel.SystemInformation, "PWERRMSGLNG", "PWERRMSGGER.CHM", "GER", "Deutsch", &H407)
                ' PWBOError keeps the error handler so ActionUnload can detach from it later.
                PWBOError = m_PWPOUiKernel.QuaneVelKernel.ErrorHandler

                SetLanguage()
                ' The handler is attached last, once kernel and language are in place, so
                ' ErrorHandler_Add does not run before them; if an earlier step throws, nothing is
                ' attached and the exception completes the call.
                AddHandler PWBOError.AddEvent, AddressOf ErrorHandler_Add
                ret = True
            Catch e As Exception
                ex = e
            End Try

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

    Public Function BeginInitialise(ByVal kernel As PWID.Interfaces.IQuaneVelUIKernel, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginInitialise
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
                ' Asking for the LCID already selected skips the reload; the call still completes
                ' with True.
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

    ''' <summary>
    ''' languageid becomes Result1, which ActionSetLanguage compares with the LCID currently
    ''' selected.
    ''' </summary>
    Public Function BeginSetLanguage(ByVal languageid As Integer, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginSetLanguage
        Dim actionParam As New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionSetLanguage)
    End Function

    Public Function EndSetLanguage(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndSetLanguage
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' There is no application to start: the result is always "".
    ''' </summary>
    Public Function BeginStartApplication(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginStartApplication
        Dim AsyncResult As New AsyncResult(Of String)(callback, state)
        ' Completed within this call and marked synchronous (True), as no work is started.
        AsyncResult.SetAsCompleted("", True)
        Return AsyncResult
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
                ' The check covers an unload without a successful initialise. The handler is
                ' removed before PWBOError and the kernel are cleared, so ErrorHandler_Add is
                ' detached before m_PWPOUiKernel becomes Nothing.
                If PWBOError IsNot Nothing Then
                    RemoveHandler PWBOError.AddEvent, AddressOf ErrorHandler_Add
                End If
                PWBOError = Nothing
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
        ' The plain ActionParameter carries only the async result, since unloading takes no input.
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionUnload)
    End Function

    Public Function EndUnload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndUnload
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

#End Region 'IQuaneVelAddinKernel

#Region "Events..."

    ''' <summary>
    ''' Every error added to the kernel's error handler opens its own error dialog, unless its source
    ''' is ignored.
    ''' </summary>
    Private Sub ErrorHandler_Add(ByVal sender As Object, ByVal e As QuaneVelEventActionErrorDescriptorArgs)
        Try
            PWDebug.TraceIn()
            ' Only add events that succeeded and carry an error object open a dialog; all others
            ' are passed over.
            If e.Success AndAlso e.Error IsNot Nothing Then
                Dim srcId As String = ""
                ' An error without a Source keeps srcId as "", so it is held back only once
                ' AddIgnoreSource("") has been called.
                If e.Error.Source IsNot Nothing Then srcId = e.Error.Source.Id
                If Not m_IgnoreSources.Contains(srcId) Then
                    ' A new GUID per error gives each dialog its own window id, so several errors
                    ' open several windows. The typinfo is CUIERRORMESSAGE, "|" and the error id,
                    ' the form ActionGetUserInterfaceInfo maps to ctrlErrorMsg. With callback and
                    ' state Nothing the handler does not wait for the dialog.
                    m_PWPOUiKernel.BeginShowModalWindow(clsGuid.GetGuid(False), Me, QuaneVelEnumUserinterfaceType.normal, CUIERRORMESSAGE & "|" & e.Error.Id, Nothing, Nothing, True, Nothing, Nothing)
                End If
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            ' Exceptions are shown through PWDebug instead of passing into the code that raised
            ' AddEvent.
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region 'Events...

End Class
