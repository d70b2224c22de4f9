Imports PWUtil5

''' <summary>
''' Modal dialog that asks for a new password twice and returns it only when both entries match and
''' fit the encrypted field size.
''' </summary>
Friend Class frmUserChangePassword
	Inherits PWUtil5.frmBaseForm

    Private m_Cancel As Boolean
    Private m_Desc As String
    Private m_Password As String
    Private m_Language As PWUtil5.clsControlLanguageHelper

    Public Function ShowDialog(ByVal desc As String, ByRef password As String) As Boolean
        m_Desc = desc

        ' Starts as cancelled so that closing the window by any route other than a successful OK
        ' reports failure to the caller.
        m_Cancel = True

        m_Language = New PWUtil5.clsControlLanguageHelper(MainLanguage, Me, Nothing)
        m_Language.Update()

        ' Blocks until the form closes; the base dialog raises Load, so m_Desc must already be set
        ' before this call for OnLoad to use it.
        MyBase.ShowDialog()

        If Not m_Cancel Then
            password = m_Password
        End If

        ShowDialog = Not m_Cancel
    End Function

	Private Sub btCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btCancel.Click
		Me.Close()
	End Sub
	
	Private Sub btOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btOk.Click
        Dim isOK As Boolean
        Dim passwordAsByte() As Byte

		isOK = True
        If txtPassword0.Text <> txtPassword1.Text Then
            ShowMessage(MSG_PASSWORD_NOT_MATCH)
            isOK = False
        End If

        If isOK Then
            passwordAsByte = System.Text.Encoding.UTF8.GetBytes(txtPassword0.Text)
            '   two byte per charakter
            If (passwordAsByte.Length * 2) > PW_ENCRYPTION_LENGTH_PW40 Then
                ShowMessage(MSG_PASSWORD_TO_LONG)
                isOK = False
            End If
        End If

        If isOK Then
            m_Password = txtPassword0.Text

            m_Cancel = False
            Me.Close()
        End If
    End Sub

	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()

            ' Inserts the description given to ShowDialog into the caption text.
            Me.Text = clsStringUtil.FillString(Me.Text, m_Desc)

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub

End Class
