' Login control that offers the user roles for which the source's indexer returns true, preselects
' the role last saved in the current user's registry settings, and checks the typed password
' against that role's decrypted registry value. OnInitialized casts the source and calls
' SetLanguage before filling the combo, so the role names exist when items are added. A successful
' login sets the role on the source, saves the chosen role and unloads the window; Cancel only
' unloads.
Imports Microsoft.Win32
Imports PWID

Public Class ctrlUserLogin
    Inherits PWUtil5.ctrlPWBase

    Private Const COEMSERVICE As String = "OemService"
    Private Const CADMINISTRATOR As String = "Administrator"
    ''' <summary>
    ''' Indexes 0 to 4 hold localized role names, matching the zero-based role index used as combo
    ''' item data.
    ''' </summary>
    Dim m_UserRoleStr(5) As String
    Dim m_Source As clsPWUA
    Dim m_Language As PWUtil5.clsControlLanguageHelper

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        m_Language = New PWUtil5.clsControlLanguageHelper(MainLanguage, Me, Nothing)

    End Sub
#End Region

#Region "Protected Overrides Function OnInitialized as Boolean"
    Protected Overrides Function OnInitialized() As Boolean
        Dim bResult As Boolean = False
        Dim iCounter As Short
        Dim iDefaultUserRole As Long
        Try
            PWUtil5.PWDebug.TraceIn()
            'Initialize the base class
            bResult = MyBase.OnInitialized()
            If bResult Then
                m_Source = DirectCast(Source, clsPWUA)
                SetLanguage()

                ' Falls back to "4" when nothing is stored; Val turns non-numeric text into 0.
                iDefaultUserRole = CLng(Val(PWUtil5.clsRegistry.GetRegValue(Registry.CurrentUser, QuaneVel.LocalMachineRegistryPath, "Settings", "UserRole", "4")))
                For iCounter = 0 To 4
                    ' Only roles the source allows are added, so combo positions need not match
                    ' role indexes; the index travels as item data instead.
                    If m_Source(iCounter) Then
                        AddComboItem(cmbUser, m_UserRoleStr(iCounter), iCounter)
                    End If
                Next iCounter
                SetComboItemData(cmbUser, iDefaultUserRole, 0, True)
            End If
            PWUtil5.PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
        Return bResult
    End Function
#End Region

#Region "Private Sub SetLanguage()"
    Private Sub SetLanguage()
        Dim sClassName As String
        sClassName = TypeName(Me)
        m_UserRoleStr(0) = MainLanguage.GetString(sClassName, "Observer", "Beobachter")
        m_UserRoleStr(1) = MainLanguage.GetString(sClassName, "Operator", "Bediener")
        m_UserRoleStr(2) = MainLanguage.GetString(sClassName, "Maintenance", "Wartungs-Personal")
        m_UserRoleStr(3) = MainLanguage.GetString(sClassName, "Planning", "Planungs Ingenieur")
        m_UserRoleStr(4) = MainLanguage.GetString(sClassName, CADMINISTRATOR, CADMINISTRATOR)

        m_Language.Update()
        ' The caption is looked up under the class name as its own key, with a fixed fallback.
        Wnd.BeginSetCaption(PWUtil5.clsGuid.GetGuid(False), MainLanguage.GetString(sClassName, sClassName, "QuaneVel Login"), Nothing, Nothing)
    End Sub
#End Region

#Region "Protected Overrides Sub OnLanguage()"
    Protected Overrides Sub OnLanguage()
        Try
            PWUtil5.PWDebug.TraceIn()
            'Set the language of the Base control
            MyBase.OnLanguage()
            ' Switches the shared language to this control's Language before the role names and
            ' caption are rebuilt.
            MainLanguage.SetLanguageLcid(Language, False)
            SetLanguage()
            PWUtil5.PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

#Region "Protected Overrides Function OnUnload as Boolean"
    Protected Overrides Function OnUnload() As Boolean
        Dim bResult As Boolean = False
        Try
            PWUtil5.PWDebug.TraceIn()
            'Set the base class first
            bResult = MyBase.OnUnload()
            'Then clean up your mess
            If bResult Then
                ' The source reference is dropped only when the base unload succeeded.
                m_Source = Nothing
            End If
            PWUtil5.PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
        Return bResult
    End Function
#End Region

#Region "Private Sub btOk_Click"
    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOk.Click
        Dim iUserRole As Long
        Dim decryptFailed As Boolean
        Dim sPassword As String
        ' Role index of the selected entry, e.g. 2 for maintenance.
        iUserRole = GetComboItemData(cmbUser)
        ' Value name is "Password" plus the index; Str(2) gives " 2" and Trim strips the leading
        ' space, so role 2 reads "Password2" from the machine hive.
        sPassword = CType(PWUtil5.clsRegistry.GetRegValue(Registry.LocalMachine, QuaneVel.LocalMachineRegistryPath, "Users", "Password" & Trim(Str(iUserRole)), ""), String)
        If sPassword <> "" Then
            sPassword = modEncryption.Decrypt(sPassword, decryptFailed)
            ' Or evaluates both sides, and either a mismatch or a failed decrypt rejects the
            ' login.
            If sPassword <> txtPassword.Text Or decryptFailed Then
                modMessage.ShowMessage(MSG_INV_PASSWORD, PWID.Enumerations.QuaneVelEnumMessageTypes.Information, 0, "")
                Exit Sub
            Else
                ' The enum is offset by one from the combo index, so index 2 becomes enum value 3.
                m_Source.SetUserRole = CType((iUserRole + 1), PWID.Enumerations.QuaneVelEnumUserRole)
            End If
            'OemService can not Log on, another on is oem but not a service.
        Else
            ' A role with no stored password cannot log in at all.
            modMessage.ShowMessage(MSG_INV_PASSWORD, PWID.Enumerations.QuaneVelEnumMessageTypes.Information, 0, "")
            Exit Sub
        End If

        ' Saved under the current user so the next OnInitialized preselects this role.
        PWUtil5.clsRegistry.SetRegValue(Registry.CurrentUser, QuaneVel.LocalMachineRegistryPath, "Settings", "UserRole", Trim(Str(iUserRole)))
        Wnd.BeginUnload(PWUtil5.clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub
#End Region

#Region "Private Sub btCancel_Click"
    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Wnd.BeginUnload(PWUtil5.clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub
#End Region

#Region "Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWUtil5.PWDebug.TraceIn()
            ' Lets Enter trigger OK and Escape trigger Cancel on the hosting form.
            Me.ParentForm.AcceptButton = btOk
            Me.ParentForm.CancelButton = btCancel
            PWUtil5.PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
        ' The base OnLoad runs even if setting the buttons threw.
        MyBase.OnLoad(e)
    End Sub
#End Region

End Class
