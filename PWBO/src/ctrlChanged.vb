Imports PWUtil5
Imports PWID.Enumerations

''' <summary>
''' Save prompt shown by PrepareUnloadProject ("######SAVEDIALOG#######"). The answer goes to
''' clsPWBO.AskChangedState (CSAVE_YES, CSAVE_NO, CSAVE_CANCEL), then the window closes.
''' </summary>
Public Class ctrlChanged
    Inherits ctrlPWBase

    Friend WithEvents lblText As System.Windows.Forms.Label
    Friend WithEvents btYes As System.Windows.Forms.Button
    Friend WithEvents btNo As System.Windows.Forms.Button
    Friend WithEvents btCancel As System.Windows.Forms.Button

    ''' <summary>
    ''' Layout is fixed in pixels. The three 84-wide buttons sit 6 pixels apart, and btCancel ends
    ''' at 348 (264 + 84), the same right edge as lblText (12 + 336).
    ''' </summary>
    Public Sub New()
        MyBase.New()
        lblText = New System.Windows.Forms.Label
        btYes = New System.Windows.Forms.Button
        btNo = New System.Windows.Forms.Button
        btCancel = New System.Windows.Forms.Button
        lblText.SetBounds(12, 12, 336, 48)
        btYes.SetBounds(84, 72, 84, 24)
        btNo.SetBounds(174, 72, 84, 24)
        btCancel.SetBounds(264, 72, 84, 24)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblText, btYes, btNo, btCancel})
        Me.Size = New System.Drawing.Size(360, 108)
    End Sub

    ''' <summary>
    ''' Texts are filled only after the base initialisation succeeds. TypeName(Me) is the lookup
    ''' group, so renaming the class changes which strings are found, and the German third arguments
    ''' are the defaults.
    ''' </summary>
    Protected Overrides Function OnInitialized() As Boolean
        If Not MyBase.OnInitialized() Then Return False
        Dim group As String = TypeName(Me)
        lblText.Text = MainLanguage.GetString(group, "lblText", "Die Projektdaten wurden geändert. Wollen Sie die Änderungen speichern?")
        btYes.Text = MainLanguage.GetString(group, "btYes", "Ja")
        btNo.Text = MainLanguage.GetString(group, "btNo", "Nein")
        btCancel.Text = MainLanguage.GetString(group, "btCancel", "Abbrechen")
        ' The caption is requested without a callback. The group name is also the key for the
        ' caption text.
        Wnd.BeginSetCaption(clsGuid.GetGuid(False), MainLanguage.GetString(group, group, "QuaneVel"), Nothing, Nothing)
        Return True
    End Function

    ''' <summary>
    ''' The answer is stored before the unload starts, so it is already set when the window closes.
    ''' Source must be a clsPWBO, otherwise CType throws.
    ''' </summary>
    Private Sub SetAnswer(ByVal state As Integer)
        CType(Source, clsPWBO).AskChangedState = state
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    Private Sub btYes_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btYes.Click
        SetAnswer(CSAVE_YES)
    End Sub

    ''' <summary>
    ''' Discarding the changes is confirmed first (message 209).
    ''' </summary>
    Private Sub btNo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btNo.Click
        ' Any answer other than Yes stores nothing and leaves the dialog open, so the user can
        ' still pick another button.
        If ShowMessage(MSG_CONFIRM_NO_SAVE, QuaneVelEnumMessageTypes.YesNo Or QuaneVelEnumMessageTypes.Question) = QuaneVelEnumMessageReturn.Yes Then
            SetAnswer(CSAVE_NO)
        End If
    End Sub

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        SetAnswer(CSAVE_CANCEL)
    End Sub

End Class
