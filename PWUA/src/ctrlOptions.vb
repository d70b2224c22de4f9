' Options page for turning four user roles on or off and setting up to five passwords. OnLoad
' checks whether the Users registry key may be changed, clears any pending passwords and fills the
' checkboxes and password buttons from m_Source. While the page is open, the password dialog only
' stores new passwords in memory. btOk_Click then copies the checkbox states back into m_Source,
' writes UserAvail and every changed password (encrypted) under the Users key, and closes the page
' the same way Cancel does.
Imports System.Text
Imports Microsoft.Win32
Imports PWUtil5

Partial Class ctrlOptions
    Inherits PWUtil5.ctrlPWBase

#Region " Declarations "

    'Reference to the container TIM  
    Private m_Source As clsPWUA

    ''' <summary>
    ''' One flag per password slot (indices 0 to 4), set only when the dialog was confirmed, so OK
    ''' rewrites just those slots and leaves the other stored passwords untouched.
    ''' </summary>
    Private m_PasswordChanged(4) As Boolean
    ''' <summary>
    ''' Plain-text new passwords waiting for OK, kept at the same index as their flag.
    ''' </summary>
    Private m_Passwords(4) As String

    Private m_Language As clsControlLanguageHelper

#End Region

#Region " ctrlOptions.vb "

    ''' <summary>
    ''' Standardkonstruktor.
    ''' </summary>
    ''' <remarks>Sprache initialisieren.</remarks>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Designer erforderlich.
        Call InitializeComponent()

        'Sprache initialisieren
        m_Language = New clsControlLanguageHelper(MainLanguage, Me, Nothing)

        ' btOk_Click has no Handles clause, so this line is what connects it; because OnLoad also
        ' makes btOK the AcceptButton, pressing Enter reaches the same handler.
        AddHandler btOK.Click, AddressOf btOk_Click

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Sprache setzen
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub SetLanguage()

        Dim sControlName As String
        ' The type name is passed as both the first and the second argument of GetString, with the
        ' German caption as the third.
        sControlName = TypeName(Me)

        'Set language
        m_Language.Update()

        'Änderung am 20.01.2005
        Wnd.BeginSetCaption( _
               clsGuid.GetGuid(False), _
               MainLanguage.GetString(sControlName, sControlName, "Benutzerverwaltung"), _
               Nothing, Nothing)

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialize.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Function OnInitialized() As Boolean

        Dim bOK As Boolean = False

        Try
            PWDebug.TraceIn()

            bOK = MyBase.OnInitialized
            ' m_Source is only taken from Source after the base initialisation reports success.
            If bOK Then

                'TIM initialisieren
                m_Source = DirectCast(Source, clsPWUA)

            End If

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return bOK

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Set language.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub OnLanguage()

        Try
            PWDebug.TraceIn()

            MyBase.OnLanguage()

            'Sprache setzen
            MainLanguage.SetLanguageLcid(Me.Language, False)
            SetLanguage()

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Release objects.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Function OnUnload() As Boolean

        Dim bOK As Boolean = False

        Try
            PWDebug.TraceIn()

            bOK = MyBase.OnUnload()
            If bOK Then
                ' The reference to the container object is dropped only when the base class agrees
                ' to unload.
                m_Source = Nothing
            End If

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return bOK

    End Function

    ' --------------------------------------------------------------------------------
    ' <summary>
    ' Abbruch Click Event handler
    ' </summary>
    ' --------------------------------------------------------------------------------
    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Call Wnd.BeginUnload( _
               clsGuid.GetGuid(False), _
               Nothing, Nothing)

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

        Try
            PWDebug.TraceIn()

            'Is allowed to modify in this mode?
            Dim bEnabled As Boolean
            bEnabled = True
            ' If the Users key may not be changed, a critical message is shown and bEnabled stays
            ' False, so the checkboxes, every password button and OK are disabled while Cancel
            ' still works.
            If Not clsRegistry.RegActionAllowed( _
                   Registry.LocalMachine, _
                   QuaneVel.LocalMachineRegistryPath & "\Users", 1) _
             Then

                Call modMessage.ShowMessage(MSG_CHG_MACHINEREG_NOT_ALLOWED, PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical, 0, "")
                bEnabled = False
            End If

            'Set button Ok and Cancel into the group box
            ParentForm.AcceptButton = btOK
            ' Escape then triggers btCancel_Click.
            ParentForm.CancelButton = btCancel

            'Alle Passworte löschen
            Dim wUser As Short
            ' Any passwords left from an earlier visit are discarded before the page is shown.
            For wUser = 0 To 4
                m_Passwords(wUser) = ""
            Next wUser

            Dim chkUser As CheckBox
            Dim btPassword As Button

            ' Only roles 0 to 3 have a checkbox; slot 4 has just a password button, handled after
            ' the loop.
            For wUser = 0 To 3
                'Read User defined in TIM and set active checkboxes
                chkUser = clsCheckbox.GetCheckboxObj(Me.Controls, "chkUser", wUser)
                chkUser.Enabled = bEnabled
                ' CShort(True) is -1, so multiplying by -1 gives 1 for an active role and 0 for an
                ' inactive one.
                clsCheckbox.SetCheckbox( _
                       chkUser, _
                       CShort(m_Source(wUser)) * -1S)

                btPassword = GetButtonObj(Me.Controls, "btPassword", wUser)
                ' This must come after SetCheckbox, because setting the checkbox can raise
                ' chkUser_CheckedChanged, which enables the button from the checkbox alone; this
                ' line then also applies the registry result.
                btPassword.Enabled = (m_Source(wUser) And bEnabled)

            Next wUser

            btPassword4.Enabled = bEnabled
            btOK.Enabled = bEnabled

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        ' The base OnLoad runs even when the block above threw.
        Call MyBase.OnLoad(e)

    End Sub

    ''' <summary>
    ''' CheckChanged event handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub chkUser_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles chkUser0.CheckedChanged, _
             chkUser1.CheckedChanged, _
             chkUser2.CheckedChanged, _
             chkUser3.CheckedChanged

        Dim chkTeam As CheckBox
        Dim lnIndex As Long
        Dim bEnabled As Boolean

        'Get index
        chkTeam = CType(sender, CheckBox)
        ' The checkbox index selects the btPassword button with the same number; the button is
        ' enabled only when its role is checked.
        lnIndex = clsControl.GetControlIndex(chkTeam)

        'Check activation
        bEnabled = CBool(clsCheckbox.GetCheckbox(chkTeam, True, False))

        'Set enabling of buttons
        GetButtonObj(Me.Controls, "btPassword", lnIndex).Enabled = bEnabled

    End Sub

    ''' <summary>
    ''' ClickChanged event handler
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btPassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) _
     Handles btPassword0.Click, _
             btPassword1.Click, _
             btPassword2.Click, _
             btPassword3.Click, _
             btPassword4.Click

        Dim btTeam As Button
        Dim wUser As Short
        Dim sPassword As String
        Dim frmChangePW As frmUserChangePassword
        Dim lbDialogOK As Boolean

        sPassword = ""

        btTeam = CType(sender, Button)
        ' The button index is the password slot, 0 to 4, and also selects the lblUser label that
        ' supplies the dialog caption.
        wUser = CShort(clsControl.GetControlIndex(btTeam))

        'Open dialog for changing password
        frmChangePW = New frmUserChangePassword()
        lbDialogOK = frmChangePW.ShowDialog(clsControl.GetLabelObj(Me.Controls, "lblUser", wUser).Text, sPassword)

        ' When the dialog is cancelled, any password already pending for this slot stays as it
        ' was.
        If lbDialogOK Then
            m_PasswordChanged(wUser) = True
            m_Passwords(wUser) = sPassword
        End If

    End Sub

    ''' <summary>
    ''' OK Click event handler: writes the enabled roles (UserAvail, one "1"/"0" per role 0 to 3)
    ''' and every changed password, encrypted, back to the Users key and closes the page.
    ''' </summary>
    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim wUser As Short
        Dim sAvail As String = ""
        Dim sPath As String = QuaneVel.LocalMachineRegistryPath

        Try
            PWDebug.TraceIn()

            ' Roles are appended in order 0 to 3, so with roles 0 and 2 checked, sAvail becomes
            ' "1010".
            For wUser = 0 To 3
                m_Source(wUser) = CBool(clsCheckbox.GetCheckbox(clsCheckbox.GetCheckboxObj(Me.Controls, "chkUser", wUser), True, False))
                sAvail &= IIf(m_Source(wUser), "1", "0").ToString
            Next wUser
            clsRegistry.SetRegValue(Registry.LocalMachine, sPath, "Users", "UserAvail", sAvail)

            ' Slot 4 is included here although it has no role checkbox.
            For wUser = 0 To 4
                If m_PasswordChanged(wUser) Then
                    ' Str(3) yields " 3" with a leading space, and Trim removes it, so the value
                    ' name becomes "Password3".
                    clsRegistry.SetRegValue(Registry.LocalMachine, sPath, "Users", "Password" & Trim(Str(wUser)), Encrypt(m_Passwords(wUser)))
                    ' Clearing the flag stops a later OK from writing the same password again.
                    m_PasswordChanged(wUser) = False
                End If
            Next wUser

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        ' This sits outside the Try, so the page closes even when saving threw.
        Call Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)

    End Sub

#End Region

End Class
