Imports PWID
Imports PWID.Enumerations
Imports PWID.Interfaces

Imports PWUtil5
Imports PWID.Classes
Imports PWID.EventArgs

''' <summary>
''' Host-facing add-in of the device catalogue. The main menu opens the catalogue window and the
''' catalogue administration, a device's menu opens the add-device dialog; every window is a
''' ctrlDeviceCatalogue, its mode given by the typinfo.
''' </summary>
Public Class clsAddin
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelAddinKernel
    Implements PWID.Interfaces.IQuaneVelControlInformation

    Public Event MenuChangedEvent As System.EventHandler(Of PWID.EventArgs.QuaneVelEventMenuChangedArgs) Implements PWID.Interfaces.IQuaneVelAddinKernel.MenuChangedEvent

#Region "Declarations"

    ''' <summary>
    ''' Menu captions, refilled by SetLanguage on initialise and on each language change; the &amp;
    ''' marks the menu access key.
    ''' </summary>
    Private m_MenuCatalogueStr As String
    Private m_MenuCatalogueAdminStr As String
    Private m_MenuAddDeviceStr As String

    ''' <summary>
    ''' Set by ActionInitialise from the UI kernel passed to BeginInitialise and cleared again by
    ''' ActionUnload, so every method that reads them depends on initialise having run first.
    ''' </summary>
    Private m_QuaneVel As PWID.Interfaces.IQuaneVelSystemInformation
    Private m_PWPOUiKernel As PWID.Interfaces.IQuaneVelUIKernel
    ''' <summary>
    ''' Created once in ActionInitialise and not cleared on unload. ctrlDeviceCatalogue uses this
    ''' same instance and switches its LCID in OnLanguage, which changes the add-in's language as
    ''' well.
    ''' </summary>
    Private m_MainLanguage As PWUtil5.clsLanguage
    ''' <summary>
    ''' Display name of the add-in, returned by IQuaneVelInfomation_Name and copied by the catalogue
    ''' control into its own name.
    ''' </summary>
    Private m_NameStr As String

#End Region 'Declarations

#Region "Friend Methods..."

    ''' <summary>
    ''' Looks every string up in the section named after this class, with the German text as the
    ''' fallback when the language file has no entry. It needs m_MainLanguage, so it may only run
    ''' after ActionInitialise has created it.
    ''' </summary>
    Private Sub SetLanguage()
        Dim cName As String

        cName = TypeName(Me)

        m_MenuCatalogueStr = m_MainLanguage.GetString(cName, "MenuCatalogue", "&Gerätekatalog")
        m_MenuCatalogueAdminStr = m_MainLanguage.GetString(cName, "MenuCatalogueAdmin", "Gerätekatalog &Verwaltung...")
        m_MenuAddDeviceStr = m_MainLanguage.GetString(cName, "MenuAddDevice", "Gerät &hinzufügen...")
        ' The key equals the section name, so the add-in's display name is found under its own
        ' class name.
        m_NameStr = m_MainLanguage.GetString(cName, cName, "Gerätekatalog")
    End Sub

#End Region 'Friend Methods...

#Region "Properties..."

    ''' <summary>
    ''' The catalogue control reaches the kernel, the registry path and the system information
    ''' through this. It is Nothing before initialise and after unload.
    ''' </summary>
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
    ''' The catalogue control builds its vendor icon paths from this object's Path.
    ''' </summary>
    Friend ReadOnly Property QuaneVel() As PWID.Interfaces.IQuaneVelSystemInformation
        Get
            Return m_QuaneVel
        End Get
    End Property

#End Region 'Properties...

#Region "IQuaneVelControlInformation"

    ''' <summary>
    ''' Does the work of BeginGetUserInterfaceInfo. State is the parameter object built there, with
    ''' typ in Result1 and typinfo in Result2.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation) = CType(actionParam.AsyncResult, AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation))

            Dim ret As PWID.Classes.QuaneVelUserInterfaceInformation = Nothing
            ' The catalogue (no typinfo) and its three dialogs are the one control; it reads its
            ' mode from the typinfo. There is no about or information window.
            Select Case actionParam.Result2
                ' The empty typinfo is the catalogue window itself. CUIADDDEVICETOPOLOGYSCAN is
                ' answered here even though no menu item of this add-in requests it.
                Case "", CUIADDDEVICE, CUIADDDEVICETOPOLOGYSCAN, CUICATALOGUEADMIN
                    If actionParam.Result1 <> QuaneVelEnumUserinterfaceType.About AndAlso actionParam.Result1 <> QuaneVelEnumUserinterfaceType.Information Then
                        ret = New QuaneVelUserInterfaceInformation("ctrlDeviceCatalogue")
                    End If
            End Select
            ' A typinfo outside the four handled values, or an About or Information request,
            ' completes with Nothing, which tells the caller there is no window for it.
            AsyncResult.SetAsCompleted(ret, False)

            PWDebug.TraceOut(Nothing)
        Catch e As Exception
            PWDebug.ShowException(e)
        End Try
    End Sub

    ''' <summary>
    ''' Packs typ and typinfo with a typed AsyncResult that carries the caller's callback and state,
    ''' and hands both to AsyncResultFactory.StartAction, which runs ActionGetUserInterfaceInfo.
    ''' </summary>
    Private Function BeginGetUserInterfaceInfo(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelControlInformation.BeginGetUserInterfaceInfo
        Dim actionParam As New ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation)(callback, state), "", typ, typinfo)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionGetUserInterfaceInfo)
    End Function

    ''' <summary>
    ''' Collects the value that ActionGetUserInterfaceInfo stored through SetAsCompleted.
    ''' </summary>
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

    ''' <summary>
    ''' Reads the LCID straight from m_MainLanguage, so it raises a null reference if asked before
    ''' ActionInitialise has created that object.
    ''' </summary>
    Public ReadOnly Property Language() As Integer Implements IQuaneVelAddinKernel.Language
        Get
            Return m_MainLanguage.SelectedLCID
        End Get
    End Property

    ''' <summary>
    ''' Main menu: the catalogue window (shown by the frame) and the administration dialog. Device
    ''' menu: the add-device dialog, for an Engineer or above.
    ''' </summary>
    Private Sub ActionGetMenu(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode) = state
            Dim AsyncResult As AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)) = CType(actionParam.AsyncResult, AsyncResult(Of System.Collections.ObjectModel.ReadOnlyCollection(Of QuaneVelMenuItem)))

            Dim ret As New List(Of QuaneVelMenuItem)
            Try
                ' Menu types other than Main and Device fall through and complete with an empty
                ' list.
                Select Case actionParam.Result1
                    Case QuaneVelEnumMenuTyp.Main
                        ' The catalogue item has an empty typinfo. ActionStartApplication does
                        ' nothing for it, and ctrlDeviceCatalogue maps an empty typinfo to its
                        ' catalogue mode.
                        ret.Add(New QuaneVelMenuItem(True, m_MenuCatalogueStr, False, True, Nothing, Nothing, QuaneVelEnumUserinterfaceType.normal, ""))
                        ret.Add(New QuaneVelMenuItem(False, m_MenuCatalogueAdminStr, False, True, Nothing, Nothing, QuaneVelEnumUserinterfaceType.normal, CUICATALOGUEADMIN))
                    Case QuaneVelEnumMenuTyp.Device
                        ' The role is read when the menu is built, so the add-device item reflects
                        ' the role at that moment. ActionStartApplication checks it again before
                        ' adding.
                        ret.Add(New QuaneVelMenuItem(False, m_MenuAddDeviceStr, False, m_PWPOUiKernel.QuaneVelKernel.UserRole >= EnumUserPrivilege.EnumPrivilege_Engineer, Nothing, Nothing, QuaneVelEnumUserinterfaceType.normal, CUIADDDEVICE))
                End Select
                AsyncResult.SetAsCompleted(ret.AsReadOnly(), False)
            Catch e As Exception
                ' An exception while building the list completes the AsyncResult with that
                ' exception instead of a list.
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
    ''' The order matters. SystemInformation comes from the kernel, the language object needs
    ''' SystemInformation, and SetLanguage needs the language object. The handler is attached last,
    ''' so the catalogue window is only requested once everything it reads is set.
    ''' </summary>
    Private Sub ActionInitialise(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult1(Of PWID.Interfaces.IQuaneVelUIKernel) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Try
                m_PWPOUiKernel = actionParam.Result1
                m_QuaneVel = m_PWPOUiKernel.SystemInformation
                ' German is the built-in default, with the Windows LCID &H407 for German
                ' (Germany).
                m_MainLanguage = New PWUtil5.clsLanguage(m_QuaneVel, "NORMERALNG", "NORMERAGER.CHM", "GER", "Deutsch", &H407)
                ' PWBOError is inherited from clsPWBase. It takes the kernel's error handler here
                ' and is cleared again in ActionUnload.
                PWBOError = m_PWPOUiKernel.QuaneVelKernel.ErrorHandler

                SetLanguage()
                ' InitialiseFinishedEvent runs UIKernel_InitialiseFinished, which opens the
                ' catalogue window once the host has finished starting.
                AddHandler m_PWPOUiKernel.InitialiseFinishedEvent, AddressOf UIKernel_InitialiseFinished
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
        Dim actionParam As New ActionParameterResult1(Of PWID.Interfaces.IQuaneVelUIKernel)(New AsyncResult(Of Boolean)(callback, state), "", kernel)
        Return AsyncResultFactory.StartAction(actionParam, AddressOf ActionInitialise)
    End Function

    Public Function EndInitialise(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndInitialise
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Switches only when the LCID differs, so a request for the current language reads nothing
    ''' again. SetLanguageLcid must come before SetLanguage, which reads the strings for the new
    ''' LCID.
    ''' </summary>
    Private Sub ActionSetLanguage(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult1(Of Integer) = state
            Dim AsyncResult As AsyncResult(Of Boolean) = CType(actionParam.AsyncResult, AsyncResult(Of Boolean))

            Try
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
    ''' The administration and add-device dialogs open modal; after the add-device dialog the chosen
    ''' catalogue node is added below the selected project node. The result is the window id.
    ''' </summary>
    Private Sub ActionStartApplication(ByVal state As Object)
        ' Only the admin and add-device typinfos open a window here. Any other typinfo, including
        ' the empty catalogue one and the topology-scan one, completes at once with an empty
        ' refid.
        Try
            PWDebug.TraceIn()
            Dim actionParam As ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim AsyncResult As AsyncResult(Of String) = CType(actionParam.AsyncResult, AsyncResult(Of String))

            Try
                Dim typinfo As String = actionParam.Result2
                Dim refid As String = ""
                Select Case typinfo
                    Case CUICATALOGUEADMIN, CUIADDDEVICE
                        ' ShowModalWindow returns only after the dialog closes. The dialog's OK
                        ' requests its list selection as the kernel's selected catalogue node and
                        ' Cancel requests Nothing, so the test below reads the outcome of the
                        ' dialog.
                        refid = AsyncActionHelper.ShowModalWindow(m_PWPOUiKernel, Me, actionParam.Result1, typinfo)
                        Dim kernel As IQuaneVelKernel = m_PWPOUiKernel.QuaneVelKernel
                        ' The role is tested again here, and the admin dialog is excluded, so only
                        ' an add-device choice by an Engineer or above reaches
                        ' ProjectAddCatalogueNode. A Nothing SelectedProjectNode is passed through
                        ' as it is.
                        If typinfo = CUIADDDEVICE AndAlso kernel.SelectedCatalogueNode IsNot Nothing AndAlso kernel.UserRole >= EnumUserPrivilege.EnumPrivilege_Engineer Then
                            m_PWPOUiKernel.Action.ProjectAddCatalogueNode(clsGuid.GetGuid(False), kernel.SelectedProjectNode, kernel.SelectedCatalogueNode)
                        End If
                End Select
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
        ' Result1 is the window type and Result2 the typinfo, the same layout that
        ' ActionStartApplication reads.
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
                ' An unload without a prior initialise finds no kernel and skips the handler
                ' removal.
                If m_PWPOUiKernel IsNot Nothing Then
                    RemoveHandler m_PWPOUiKernel.InitialiseFinishedEvent, AddressOf UIKernel_InitialiseFinished
                End If
                ' m_MainLanguage and m_NameStr are kept, so Language and the display name still
                ' answer after unload.
                m_PWPOUiKernel = Nothing
                PWBOError = Nothing
                m_QuaneVel = Nothing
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
        ' Unload takes no input, so the plain ActionParameter carries only the AsyncResult.
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionUnload)
    End Function

    Public Function EndUnload(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAddinKernel.EndUnload
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

#End Region 'IQuaneVelAddinKernel

#Region "Events..."

    ''' <summary>
    ''' The catalogue window opens with the frame.
    ''' </summary>
    Private Sub UIKernel_InitialiseFinished(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs)
        Try
            PWDebug.TraceIn()
            ' The empty typinfo opens ctrlDeviceCatalogue in catalogue mode, the instance that
            ' registers itself so the admin dialog can refresh it. The returned IAsyncResult is
            ' not awaited, so this handler returns before the window exists.
            m_PWPOUiKernel.BeginShowWindow(clsGuid.GetGuid(False), Me, QuaneVelEnumUserinterfaceType.normal, "", Nothing, Nothing)
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region 'Events...

End Class
