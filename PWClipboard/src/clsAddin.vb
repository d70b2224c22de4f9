' Implements a host add-in that offers one clipboard menu entry and opens or closes a clipboard
' window when the host asks. Every host call arrives as a Begin/End pair. The Begin method packs
' its arguments and a new AsyncResult into an action parameter and hands it to
' AsyncResultFactory.StartAction together with a matching Action method. That method completes the
' AsyncResult with either a value or the caught exception, and the End method collects it.
' BeginInitialise has to finish first, because it stores the UI kernel and builds the language
' object that the menu, language and unload paths read. The stored window id decides which marker
' the menu item carries and what unload closes, and a registry flag written on unload decides
' whether the window reopens after the next initialise.
Imports PWID
Imports PWID.Enumerations
Imports PWID.Interfaces

Imports PWUtil5
Imports System.ComponentModel
Imports PWID.Classes
Imports PWID.EventArgs

Public Class clsAddin
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelAddinKernel
    Implements PWID.Interfaces.IQuaneVelControlInformation

    ''' <summary>
    ''' Raised only by the ClipboardWndId setter, always with menu type Main, so the menu item is
    ''' built again from the new window id.
    ''' </summary>
    Public Event MenuChangedEvent As System.EventHandler(Of PWID.EventArgs.QuaneVelEventMenuChangedArgs) Implements PWID.Interfaces.IQuaneVelAddinKernel.MenuChangedEvent

#Region "Declarations"

    ''' <summary>
    ''' Marker passed as typinfo to ask for the clipboard window to be loaded. The menu item carries
    ''' it while no window id is stored, and the initialise handler sends it when it reopens the
    ''' window.
    ''' </summary>
    Private Const CUICLIPBOARDLOAD As String = "####CLIPBOARDLOAD####"
    ''' <summary>
    ''' Marker passed as typinfo to ask for the open clipboard window to be unloaded. The menu item
    ''' carries it while a window id is stored.
    ''' </summary>
    Private Const CUICLIPBOARDUNLOAD As String = "####CLIPBOARDUNLOAD####"

    Private m_MenuClipboardStr As String
    ''' <summary>
    ''' Id of the clipboard window as set from outside. An empty string means no window is known,
    ''' and that flips the menu item to the load marker and makes unload skip the window lookup.
    ''' </summary>
    Private m_ClipboardWndId As String

    Private m_QuaneVel As PWID.Interfaces.IQuaneVelSystemInformation
    Private m_PWPOUiKernel As PWID.Interfaces.IQuaneVelUIKernel
    Private m_MainLanguage As PWUtil5.clsLanguage
    Private m_NameStr As String

#End Region 'Declarations

#Region "Friend Methods..."

    ''' <summary>
    ''' Reloads the menu caption and the add-in name, keyed by the runtime type name, with English
    ''' defaults. This needs m_MainLanguage, so it only works after ActionInitialise has created it.
    ''' </summary>
    Private Sub SetLanguage()
        Dim cName As String

        cName = TypeName(Me)

        m_MenuClipboardStr = m_MainLanguage.GetString(cName, "MenuClipboard", "&Clipboard")
        m_NameStr = m_MainLanguage.GetString(cName, cName, "Clipboard")
    End Sub

#End Region 'Friend Methods...

#Region "Properties..."

    Friend ReadOnly Property PWPOUiKernel() As PWID.Interfaces.IQuaneVelUIKernel
        Get
            Return m_PWPOUiKernel
        End Get
    End Property

    Friend ReadOnly Property MainLanguage() As PWUtil5.clsLanguage
        Get
            Return m_MainLanguage
        End Get
    End Property

    ''' <summary>
    ''' Stores the window id and at once signals a Main menu change. The next menu request then
    ''' reads the new id. For example, setting "" produces an item carrying CUICLIPBOARDLOAD.
    ''' </summary>
    Public WriteOnly Property ClipboardWndId() As String
        Set(ByVal value As String)
            m_ClipboardWndId = value
            RaiseEvent MenuChangedEvent(Me, New QuaneVelEventMenuChangedArgs(QuaneVelEnumMenuTyp.Main, Nothing))
        End Set
    End Property

#End Region 'Properties...

#Region "IQuaneVelControlInformation"

    ''' <summary>
    ''' Maps a request for interface information to a control name. Normal plus CUICLIPBOARDLOAD
    ''' gives "ctrlClipboard", and Information or About give "ctrlAbout". Any other combination
    ''' completes with Nothing as the result.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation) = CType(actionParam.AsyncResult, AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation))

            Dim ex As Exception = Nothing
            Dim ret As PWID.Classes.QuaneVelUserInterfaceInformation = Nothing
            Dim typinfo As String = ""
            ' A Nothing Result2 fails the TypeOf test, so typinfo stays "" and matches no marker.
            If TypeOf actionParam.Result2 Is String Then
                typinfo = actionParam.Result2
            End If

            Try
                Select Case actionParam.Result1
                Case QuaneVelEnumUserinterfaceType.normal
                    Select Case typinfo
                    Case CUICLIPBOARDLOAD
                        ret = New QuaneVelUserInterfaceInformation("ctrlClipboard")
                    End Select
                Case QuaneVelEnumUserinterfaceType.Information, QuaneVelEnumUserinterfaceType.About
                    ret = New QuaneVelUserInterfaceInformation("ctrlAbout")
                End Select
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

    ''' <summary>
    ''' The empty string and the two arguments go into the parameter object.
    ''' ActionGetUserInterfaceInfo reads them back as Result1 and Result2.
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

    ''' <summary>
    ''' Fixed identifier string, the same for every instance, returned through the base class
    ''' descriptor.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
        Get
            Return "{C8BADB3D-FC06-4c8b-9219-7715DD652B6D}"
        End Get
    End Property


    Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As PWID.Enumerations.QuaneVelEnumObjectTyp
        Get
            Return QuaneVelEnumObjectTyp.ClipboardAddIn
        End Get
    End Property

#End Region 'IQuaneVelDescriptor

#Region "IQuaneVelInfomation"

    ''' <summary>
    ''' Localised name set by SetLanguage. It holds no value until initialise has run.
    ''' </summary>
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


    ''' <summary>
    ''' Builds the menu. Only the Main type produces a list, holding one item. For any other type,
    ''' ret stays Nothing and the last branch is taken.
    ''' </summary>
    Private Sub ActionGetMenu(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode) = state
            Dim AsyncResult As AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)) = CType(actionParam.AsyncResult, AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)))

            Dim ex As Exception = Nothing
            Dim ret As List(Of QuaneVelMenuItem) = Nothing
            Try
                Select Case actionParam.Result1
                Case PWID.Enumerations.QuaneVelEnumMenuTyp.Main
                    ret = New List(Of QuaneVelMenuItem)
                    ' The first and third flags are opposites, both derived from whether a window
                    ' id is stored. With m_ClipboardWndId = "" the item gets True, False and
                    ' CUICLIPBOARDLOAD. With any non-empty id it gets False, True and
                    ' CUICLIPBOARDUNLOAD.
                    Dim MenuItem As New QuaneVelMenuItem(m_ClipboardWndId = "", m_MenuClipboardStr, m_ClipboardWndId <> "", True, Nothing, Nothing, QuaneVelEnumUserinterfaceType.normal,
                                       CStr(IIf(m_ClipboardWndId <> "", CUICLIPBOARDUNLOAD, CUICLIPBOARDLOAD)))
                    ret.Add(MenuItem)
                End Select
            Catch e As Exception
                ex = e
            End Try

            If ex IsNot Nothing Then
                AsyncResult.SetAsCompleted(ex, False)
            ElseIf ret IsNot Nothing Then
                ' The list is wrapped read-only to match the ReadOnlyCollection type that
                ' EndGetMenu expects.
                AsyncResult.SetAsCompleted(ret.AsReadOnly(), False)
            Else
                AsyncResult.SetAsCompleted(CType(Nothing, Exception), False)
            End If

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
    ''' Wires the add-in to the host kernel. Each step depends on the one before it: the system
    ''' information comes from the kernel, the language object needs that system information, and
    ''' SetLanguage needs the language object. If any step throws, the fields set before it keep
    ''' their new values and the caller receives the exception.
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
                m_QuaneVel = m_PWPOUiKernel.SystemInformation
                m_MainLanguage = New PWUtil5.clsLanguage(m_QuaneVel, "PWCLPLNG", "PWCLPGER.CHM", "GER", "Deutsch", &H407)
                ' The base class error target is the kernel object that the UI kernel exposes.
                ' ActionUnload clears it again.
                PWBOError = m_PWPOUiKernel.QuaneVelKernel

                SetLanguage()
                ' The handler is attached last, through the property that reads the field set
                ' above. When the host finishes initialising, the saved window state is checked.
                AddHandler PWPOUiKernel.InitialiseFinishedEvent, AddressOf UIKernel_InitialiseFinished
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

    ''' <summary>
    ''' Reads the current LCID from the language object, so it fails if used before initialise.
    ''' </summary>
    Public ReadOnly Property Language() As Integer Implements IQuaneVelAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
    End Property

    ''' <summary>
    ''' Switches language only when the requested LCID differs from the current one, then refreshes
    ''' the captions. A matching LCID still completes with True.
    ''' </summary>
    Private Sub ActionSetLanguage(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ret As Boolean = False

            Dim actionParam As ActionParameterResult1(Of Integer) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Dim ex As Exception = Nothing
            Try
                If (actionParam.Result1 <> MainLanguage.SelectedLCID) Then
                    m_MainLanguage.SetLanguageLcid(actionParam.Result1, False)
                    SetLanguage()
                End If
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

    Public Function BeginSetLanguage(ByVal languageid As Integer, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginSetLanguage
        Dim actionParam As New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionSetLanguage)
    End Function

    Public Function EndSetLanguage(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndSetLanguage
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function


    ''' <summary>
    ''' Handles start requests. Only normal plus CUICLIPBOARDUNLOAD does anything: it searches the
    ''' kernel's window collection for the stored id and starts that window's unload. Loading is not
    ''' done here. For CUICLIPBOARDLOAD this returns "", and BeginGetUserInterfaceInfo maps that
    ''' marker to "ctrlClipboard".
    ''' </summary>
    Private Sub ActionStartApplication(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of String) = CType(actionParam.AsyncResult, AsyncResult(Of String))

            Dim ex As Exception = Nothing
            Dim refid As String = ""
            Try
                Dim typinfo As String = ""
                If TypeOf actionParam.Result2 Is String Then
                    typinfo = actionParam.Result2
                End If
                Select Case actionParam.Result1
                Case QuaneVelEnumUserinterfaceType.normal
                    Select Case typinfo
                    Case CUICLIPBOARDUNLOAD
                        If m_ClipboardWndId <> "" Then
                            For Each o As IQuaneVelWindow In PWPOUiKernel.WindowCollection
                                If o.Id = m_ClipboardWndId Then
                                    ' A fresh GUID becomes the reference id of the unload and is
                                    ' returned to the caller. If no window matched, the caller
                                    ' gets "".
                                    refid = clsGuid.GetGuid(False)
                                    o.BeginUnload(refid, Nothing, Nothing)
                                    Exit For
                                End If
                            Next
                        End If
                    End Select
                End Select
            Catch e As Exception
                ex = e
            End Try

            If ex IsNot Nothing Then
                AsyncResult.SetAsCompleted(ex, False)
            Else
                AsyncResult.SetAsCompleted(refid, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub


    Private Function BeginStartApplication(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginStartApplication
        Dim actionParam As New ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of String)(callback, state), "", typ, typinfo)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionStartApplication)
    End Function

    Private Function EndStartApplication(ByVal asyncResult As System.IAsyncResult) As String Implements IQuaneVelAddinKernel.EndStartApplication
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Private Function BeginTerminateApplication(ByVal refid As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginTerminateApplication
        Return Nothing
    End Function

    Private Function EndTerminateApplication(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndTerminateApplication
        Return False
    End Function


    ''' <summary>
    ''' Closes the clipboard window if one is open and records its visibility. A window that is
    ''' found and not minimised stores "1". A missing id, a window that is not found or a minimised
    ''' Form stores "0". A found window that is not a Form also stores "1".
    ''' </summary>
    Private Sub ActionUnload(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ret As Boolean = False

            Dim actionParam As ActionParameter = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Dim ex As Exception = Nothing
            Try
                Dim value As String = "0"
                If (m_ClipboardWndId <> "") Then
                    Dim Win As PWID.Interfaces.IQuaneVelWindow = PWPOUiKernel.GetWindow(m_ClipboardWndId)
                    If Win IsNot Nothing Then
                        value = "1"
                        ' TryCast leaves Nothing for windows that are not Forms, so their window
                        ' state is not checked and value stays "1".
                        Dim frmClipboard = TryCast(Win, System.Windows.Forms.Form)
                        If frmClipboard IsNot Nothing AndAlso frmClipboard.WindowState = System.Windows.Forms.FormWindowState.Minimized Then
                            value = "0"
                        End If
                    End If
                    If (Win IsNot Nothing) Then
                        Win.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
                    End If
                End If

                ' UIKernel_InitialiseFinished reads this flag back. "1" reopens the window on the
                ' next start, and "0" does not.
                PWUtil5.clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings", "frmClipboard", value)
                If PWPOUiKernel IsNot Nothing Then
                    ' The handler has to be removed before the field is cleared below, because
                    ' PWPOUiKernel reads that field and would return Nothing afterwards.
                    RemoveHandler PWPOUiKernel.InitialiseFinishedEvent, AddressOf UIKernel_InitialiseFinished
                End If
                m_PWPOUiKernel = Nothing
                PWBOError = Nothing
                m_QuaneVel = Nothing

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

    Public Function BeginUnload(ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAddinKernel.BeginUnload
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionUnload)
    End Function

    Public Function EndUnload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndUnload
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

#End Region 'IQuaneVelAddinKernel

#Region "Events..."

    ''' <summary>
    ''' Runs when the host kernel finishes initialising. Val turns the stored flag into a number, so
    ''' the default "0" and an unload of a hidden window both keep the window closed, while "1"
    ''' requests it. The request is a normal window with the CUICLIPBOARDLOAD marker and a new GUID.
    ''' </summary>
    Private Sub UIKernel_InitialiseFinished(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs)
        Try
            PWDebug.TraceIn()

            If (Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings", "frmClipboard", "0")) <> 0) Then
                PWPOUiKernel.BeginShowWindow(PWUtil5.clsGuid.GetGuid(False), Me, PWID.Enumerations.QuaneVelEnumUserinterfaceType.normal, CUICLIPBOARDLOAD, Nothing, Nothing)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region 'Events...

End Class
