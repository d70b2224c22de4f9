' Implements a user-authentication plug-in that decides at start-up which user levels are
' available and at login whether to sign the administrator in automatically or show a login page.
' Every public operation is a Begin/End pair: Begin packs its arguments and a new AsyncResult into
' an action parameter, AsyncResultFactory.StartAction runs the matching private Action method, and
' that method completes the AsyncResult with a value or the caught exception. Initialise must
' complete before login, language and user-name calls, because it fills the shared PWBO, QuaneVel,
' MainLanguage, PWBOError and PWPOUiKernel members. Terminate sets those members back to Nothing.
Imports PWID
Imports PWID.Enumerations
Imports PWID.Classes
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5
Imports Microsoft.Win32
Public Class clsPWUA
    Inherits clsPWBase
    Implements IQuaneVelUserAuthenticationInt ' //liefert die spezialisierte Schnittstelle f³r QuaneVel 
    Implements IQuaneVelControlInformation    '//in dieser Schnittstelle muss die Information zur GUI definiert werden

    ''' <summary>
    ''' Language description file name handed to the clsLanguage constructor in ActionInitialize.
    ''' </summary>
    Private Const LANGDESFILE = "PWUALNG"
    '//interne Klassenvariablen
    Private m_UserAvailable(5) As Boolean
    ''' <summary>
    ''' Starts as None. Only an automatic administrator login or the SetUserRole setter changes it,
    ''' and UserName and UserRole read it.
    ''' </summary>
    Private m_UserRole As QuaneVelEnumUserRole = QuaneVelEnumUserRole.None
    ''' <summary>
    ''' Set only through SetExtendedSettings and returned unchanged by ExtendedSettings.
    ''' </summary>
    Private m_ExtendedSettings As String
    ''' <summary>
    ''' Default indexer, so callers can write obj(i). It covers only slots 0 to 4 of the backing
    ''' array.
    ''' </summary>
    Default Friend Property UserAvailable(ByVal index As Integer) As Boolean
        '//pr³fen des ³bergebenen Wertes
        Get
            ' The range test runs before AndAlso, so an index of 5, -1 or above never reaches the
            ' array and just returns False.
            Return (index >= 0 And index <= 4 AndAlso m_UserAvailable(index))
        End Get
        Set(ByVal Value As Boolean)
            '//pr³fen des ³bergebenen Wertes
            If index >= 0 And index <= 4 Then
                ' Writes outside 0 to 4 are silently dropped.
                m_UserAvailable(index) = Value
            End If
        End Set
    End Property


    '//f³r die Konfiguration notwendig

    Friend WriteOnly Property SetExtendedSettings() As String
        Set(ByVal Value As String)
            ' Write-only, so the value can only be read back through the ExtendedSettings
            ' interface property.
            m_ExtendedSettings = Value
        End Set
    End Property

    '//f³r die Konfiguration notwendig

    Public WriteOnly Property SetUserRole() As QuaneVelEnumUserRole
        Set(ByVal Value As QuaneVelEnumUserRole)
            ' This is the only way to set a role other than the automatic Administrator chosen in
            ' ActionLogin.
            m_UserRole = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the same five slots (0 to 4) that the indexer guards and sets the role to None, so
    ''' UserName returns an empty string until a role is set.
    ''' </summary>
    Public Sub New()
        For i As Integer = 0 To 4
            m_UserAvailable(i) = False
        Next
        m_UserRole = QuaneVelEnumUserRole.None
    End Sub


#Region "Schnittstelle PWBase"

    ''' <summary>
    ''' Fixed identifier string that the base class reports for this plug-in.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
        '//Member definiert in:IQuaneVelDescriptor
        Get
            Return "{F23058D1-6C6B-4442-A7D9-850A0CCB4523}"
        End Get
    End Property

    Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As QuaneVelEnumObjectTyp
        '//Member definiert in:IQuaneVelDescriptor
        Get
            Return QuaneVelEnumObjectTyp.UserAuthentication
        End Get
    End Property

#End Region

#Region "Schnittstelle PWUA-Int"

    ''' <summary>
    ''' PWBO must be set first, because the system information, the error handler and the UI
    ''' kernel are all read from it. The language object needs QuaneVel, so it is created after
    ''' that.
    ''' </summary>
    Private Sub ActionInitialize(ByVal state As Object)
        ' Errors outside the inner Try, such as a failed cast of state, are only shown through
        ' PWDebug and never reach the async result.
        Try
            PWDebug.TraceIn()
            '//diese Funktion initialisiert das PlugIn nach dem Laden

            '//Argument setzen
            Dim ok As Boolean = False
            ' The cast must match the ActionParameterResult1(Of IQuaneVelKernel) built in
            ' BeginInitialise; its Result1 is the kernel passed by the caller.
            Dim ar As ActionParameterResult1(Of IQuaneVelKernel) = CType(state, ActionParameterResult1(Of IQuaneVelKernel))
            Dim result As AsyncResult(Of Boolean) = ar.AsyncResult

            Dim ex As Exception = Nothing
            Try


                '//eins-zu-eins Verbindung zwischen globalen und internen BO-Zeiger herstellen          
                PWBO = ar.Result1

                '//globale Zeiger in Verbindung mit dem Basisobjekt setzen
                QuaneVel = PWBO.UserInterface.SystemInformation

                '//Initialisieren der Sprache - eigene Dateien geladen
                MainLanguage = New clsLanguage(QuaneVel, LANGDESFILE, "PWUAGER.HLP", "GER", "Deutsch", &H407)

                '//aktuelle Sprache einstellen
                MainLanguage.SetLanguageLcid(PWBO.UserInterface.Language, False)
                '//globale Zeiger in Verbindung mit dem Basisobjekt setzen
                PWBOError = PWBO.ErrorHandler
                '//Zeiger auf die Benutzerschnittstelle und das Error-Handling setzen
                PWPOUiKernel = PWBO.UserInterface


                '//i.A. aus den Registry-Einstellungen laden

                '//also Users-section
                Dim tempstr As String = CStr(clsRegistry.GetRegValue(Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "Users", "UserAvail", "") + "0000")
                ' Counts the user levels that were found available; a total of zero ends
                ' initialisation with False.
                Dim cntm As Integer = 0
                ' Example: a stored "10" becomes "100000", so slot 0 is True and slots 1 to 3 are
                ' False. The appended zeros make Mid return a character for each of the four
                ' positions even if the value is shorter or empty.
                For i As Integer = 0 To 3
                    m_UserAvailable(i) = Mid(tempstr, i + 1, 1) = "1"
                    If m_UserAvailable(i) Then
                        cntm = cntm + 1
                    End If
                Next
                '//Passworte abholen
                Dim pwd As String = CStr(clsRegistry.GetRegValue(Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "Users", "Password4", ""))
                ' Slot 4 does not come from UserAvail. It is True only when the stored Password4
                ' value decrypts without the failure flag set.
                Dim decryptFailed As Boolean
                ' Only the flag returned in decryptFailed matters here; the decrypted text is not
                ' kept.
                Decrypt(pwd, decryptFailed)
                If decryptFailed = False Then
                    cntm = cntm + 1
                    m_UserAvailable(4) = True
                Else
                    m_UserAvailable(4) = False
                End If

                ' No available level at all means nothing can be logged in, so the user is told
                ' and ok stays False.
                If cntm = 0 Then
                    '//Meldung ausgeben 
                    ShowMessage(MSG_NO_USERINFO, QuaneVelEnumMessageTypes.vbCritical, 0, "")
                    ' Leaves the inner Try early, so ok = True is skipped and the result is
                    ' completed with False, not with an exception.
                    Exit Try
                End If

                ok = True
            Catch ex2 As Exception
                ' The exception is kept and handed to the async result below rather than rethrown
                ' on this worker.
                ex = ex2
                '//etwas Unvorhergesehenes ist passiert!
            End Try
            '//geliehene Objekte zur³ckgeben
            If ex IsNot Nothing Then
                ' Exactly one SetAsCompleted call follows, with either the exception or the
                ' Boolean, so EndInitialise has a single outcome to collect.
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginInitialise(ByVal kernel As IQuaneVelKernel, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelUserAuthenticationInt.BeginInitialise
        ' Wraps the kernel and a new AsyncResult(Of Boolean) that carries callback and state, then
        ' starts ActionInitialize with them.
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelKernel)(New AsyncResult(Of Boolean)(callback, state), "", kernel), AddressOf ActionInitialize)
    End Function

    Public Function EndInitialise(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelUserAuthenticationInt.EndInitialise
        ' Returns the Boolean that ActionInitialize stored via SetAsCompleted.
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Unlike Initialise, ok is True from the start, so the result is False only when an exception
    ''' is caught.
    ''' </summary>
    Private Sub ActionLogin(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ok As Boolean = False
            Dim ar As ActionParameter = CType(state, ActionParameter)
            Dim result As AsyncResult(Of Boolean) = ar.AsyncResult
            ' Declared before the inner Try and initially False, so it keeps that value when no
            ' password is stored and Decrypt is skipped.
            Dim decryptFailed As Boolean
            Dim ex As Exception = Nothing
            Try

                '//gehe ich davon aus, dass Anmeldung erfolgreich
                Dim showLoginPage As Boolean = True
                ok = True
                '//wenn kein Passwort vergeben oder verschl³sselt, Automatischer Benutzer-Wechsel
                Dim pwd As String = CStr(clsRegistry.GetRegValue(Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "Users", "Password4", ""))
                ' Only a non-empty stored password is checked. An empty registry value leaves
                ' showLoginPage True, so the login page is shown.
                If pwd <> "" Then
                    pwd = Decrypt(pwd, decryptFailed)
                    ' Auto sign-in needs both an empty decrypted text and decryptFailed False.
                    ' Any other outcome falls through to the login page.
                    If pwd = "" And decryptFailed = False Then
                        '//der Administrator ist es, der automatisch angemeldet wird !
                        m_UserRole = QuaneVelEnumUserRole.Administrator
                        ' Setting the role here and skipping the page is the only automatic
                        ' sign-in path.
                        showLoginPage = False
                    End If
                End If
                '//Dialog aufrufen, wenn es sein sollte
                If showLoginPage Then
                    ' Opens the "USERLOGIN" page, which ActionGetUserInterfaceInfo maps to the
                    ' ctrlUserLogin control. This method does not change m_UserRole on that path.
                    AsyncActionHelper.ShowModalWindow(PWPOUiKernel, Me, QuaneVelEnumUserinterfaceType.page, "USERLOGIN", Nothing)
                End If
            Catch ex2 As Exception
                ex = ex2
                '//etwas Unvorhergesehenes ist passiert!
            End Try
            '//geliehene Objekte zur³ckgeben
            If ex IsNot Nothing Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginLogin(ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelUserAuthenticationInt.BeginLogin
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionLogin)
    End Function

    Public Function EndLogin(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelUserAuthenticationInt.EndLogin
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Passes the requested LCID straight to MainLanguage, so MainLanguage must already have been
    ''' created by Initialise.
    ''' </summary>
    Private Sub ActionSetLanguage(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ok As Boolean = False
            Dim ar As ActionParameterResult1(Of Integer) = CType(state, ActionParameterResult1(Of Integer))
            Dim result As AsyncResult(Of Boolean) = ar.AsyncResult

            Dim ex As Exception = Nothing
            Try

                '//Argument setzen
                MainLanguage.SetLanguageLcid(ar.Result1, False)
                ok = True
            Catch ex2 As Exception
                ex = ex2
                '//etwas Unvorhergesehenes ist passiert!
            End Try
            '//geliehene Objekte zur³ckgeben
            If ex IsNot Nothing Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginSetLanguage(ByVal languageid As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelUserAuthenticationInt.BeginSetLanguage
        ' The language id travels as Result1 of the action parameter and is read back in
        ' ActionSetLanguage.
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid), AddressOf ActionSetLanguage)
    End Function

    Public Function EndSetLanguage(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelUserAuthenticationInt.EndSetLanguage
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Sets the shared members back to Nothing. Afterwards Language, UserName and SetLanguage need
    ''' a new Initialise before they can use MainLanguage again.
    ''' </summary>
    Private Sub ActionTerminate(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ok As Boolean = False
            Dim ar As ActionParameter = CType(state, ActionParameter)
            Dim result As AsyncResult(Of Boolean) = ar.AsyncResult

            Dim ex As Exception = Nothing
            Try


                '//globale Variablen leeren
                PWBO = Nothing
                PWBOError = Nothing
                PWPOUiKernel = Nothing
                MainLanguage = Nothing
                QuaneVel = Nothing
                '//Best‰tigung geben
                ok = True
            Catch ex2 As Exception
                ex = ex2
                '//etwas Unvorhergesehenes ist passiert!
            End Try
            '//geliehene Objekte zur³ckgeben
            If ex IsNot Nothing Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Function BeginTerminate(ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelUserAuthenticationInt.BeginTerminate
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionTerminate)
    End Function

    Public Sub EndTerminate(ByVal asyncResult As IAsyncResult) Implements IQuaneVelUserAuthenticationInt.EndTerminate
        ' Waits for and collects the Boolean result but discards it, since this End method returns
        ' nothing.
        AsyncResultFactory.EndActionBool(asyncResult)
    End Sub

    Public ReadOnly Property ExtendedSettings() As String Implements IQuaneVelUserAuthentication.ExtendedSettings
        '//zus‰tzliche Beschreibung der Einstellungen (aus XML-Datei, einer Datenbank oder ‰hnlichem
        Get
            ' Returns Nothing until SetExtendedSettings has been called.
            Return m_ExtendedSettings
        End Get
    End Property

    Public ReadOnly Property Language() As Integer Implements IQuaneVelUserAuthentication.Language
        Get
            ' Reports the LCID currently selected in MainLanguage, either from Initialise or from
            ' the last SetLanguage.
            Return MainLanguage.SelectedLCID
        End Get
    End Property

    Public ReadOnly Property UserName() As String Implements IQuaneVelUserAuthentication.UserName

        Get
            Dim ret As String = ""
            ' The runtime type name is passed as the first argument of every GetString call below.
            Dim newstr As String = TypeName(Me)
            ' Roles without a case, such as None, leave ret empty, so the property returns an
            ' empty string.
            Select Case m_UserRole
                Case QuaneVelEnumUserRole.Administrator
                    '//sprachabhõngiger Name, wenn keine Aktion
                    ret = MainLanguage.GetString(newstr, "Administrator", "Administrator")
                Case QuaneVelEnumUserRole.Maintenance
                    ret = MainLanguage.GetString(newstr, "Maintenance", "Wartungs-Personal")
                Case QuaneVelEnumUserRole.Observer
                    ret = MainLanguage.GetString(newstr, "Observer", "Beobachter")
                Case QuaneVelEnumUserRole.Operator
                    ret = MainLanguage.GetString(newstr, "Operator", "Bediener")
                Case QuaneVelEnumUserRole.Engineer
                    ' The Engineer role is looked up under the key "Planning", not "Engineer".
                    ret = MainLanguage.GetString(newstr, "Planning", "Planungs Ingenieur")
            End Select
            Return ret
        End Get
    End Property

    Public ReadOnly Property UserRole() As QuaneVelEnumUserRole Implements IQuaneVelUserAuthentication.UserRole
        '//liefert die Berechtigungsstufe als Wert
        Get
            Return m_UserRole
        End Get
    End Property


#End Region
#Region "Member: Informationen zum Benutzer-Interface"
    ''' <summary>
    ''' Completes with Nothing for any request it does not recognise, so callers must allow for a
    ''' missing control description.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            '//gewisse GUI-Informationen f³r das Hauptprogramm bereitstellen
            Dim ar As ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String) = CType(state, ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String))
            Dim result As AsyncResult(Of QuaneVelUserInterfaceInformation) = ar.AsyncResult

            Dim ex As Exception = Nothing
            Dim info As QuaneVelUserInterfaceInformation = Nothing
            Try

                '//initialisieren des Interface-Zeigers
                '//grundsõtzliche Annahme
                Dim id As String = ""
                ' TypeOf is False for Nothing, so a missing typinfo is handled as an empty id.
                If TypeOf ar.Result2 Is String Then
                    id = ar.Result2
                End If
                Select Case ar.Result1
                    Case QuaneVelEnumUserinterfaceType.page
                        ' Only the "USERLOGIN" page id is recognised; any other page id leaves
                        ' info as Nothing.
                        Select Case id
                            Case "USERLOGIN"
                                '//Konfiguration des Hauptformulars angefordert
                                info = New QuaneVelUserInterfaceInformation("ctrlUserLogin")
                        End Select
                    ' For the Options type the id is not examined at all.
                    Case QuaneVelEnumUserinterfaceType.Options
                        '//Konfiguration des Dialogs angefordert
                        info = New QuaneVelUserInterfaceInformation("ctrlOptions")
                End Select
            Catch ex2 As Exception
                ex = ex2
                '//keine GUI-Information
            End Try

            '//geliehene Objekte zur³ckgeben
            If ex IsNot Nothing Then
                result.SetAsCompleted(ex, False)
            Else
                ' Completes with the control description, or with Nothing when no case matched.
                result.SetAsCompleted(info, False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Declared Private, so it can only be called through the IQuaneVelControlInformation
    ''' interface; typ and typinfo become Result1 and Result2.
    ''' </summary>
    Private Function BeginGetUserInterfaceInfo(ByVal typ As QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelControlInformation.BeginGetUserInterfaceInfo
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of QuaneVelUserInterfaceInformation)(callback, state), "", typ, typinfo), AddressOf ActionGetUserInterfaceInfo)
    End Function

    Private Function EndGetUserInterfaceInfo(ByVal asyncResult As IAsyncResult) As QuaneVelUserInterfaceInformation Implements IQuaneVelControlInformation.EndGetUserInterfaceInfo
        ' Unlike the Boolean End methods, this collects a typed QuaneVelUserInterfaceInformation
        ' result.
        Return AsyncResultFactory.EndAction(Of QuaneVelUserInterfaceInformation)(asyncResult)
    End Function

#End Region


End Class
