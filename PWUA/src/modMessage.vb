''' <summary>
''' Maps numeric message ids to user-facing text and shows that text in a message box. GetMessage
''' first asks the language resource's "Errors" section, keyed by the id. If nothing is found there,
''' it falls back to built-in German text for the five known ids, and returns an empty string for
''' any other id. ShowMessage uses GetMessage and substitutes a default program-error text with the
''' id appended when the result is empty. It then passes the text through the string utilities and
''' the asynchronous message-box helper. PrintLangFile runs ids 1000 to 2000 through GetMessage and
''' passes each non-empty text back to the language resource as the default for that id.
''' </summary>
Friend Module modMessage

    ''' <summary>
    ''' Lower bound of the range PrintLangFile scans; it equals the first message id.
    ''' </summary>
    Private Const MSG_START As Short = 1000
    Public Const MSG_NO_USERINFO As Short = 1000
    Public Const MSG_INV_PASSWORD As Short = 1001
    Public Const MSG_PASSWORD_NOT_MATCH As Short = 1002
    Public Const MSG_CHG_MACHINEREG_NOT_ALLOWED As Short = 1003
    Public Const MSG_PASSWORD_TO_LONG As Short = 1004

    Public NoWarningCol As New Collection

    Public Sub PrintLangFile()
        Dim id As Short
        Dim stmp As String

        ' 2000 fits in Short, so the Short loop variable ends the loop without overflowing.
        For id = MSG_START To 2000
            stmp = GetMessage(id)
            If Not stmp = "" Then
                MainLanguage.GetString("Errors", LTrim(Str(id)), stmp)
            End If
        Next id
    End Sub

    Public Function GetMessage(ByRef id As Short) As String
        Dim errorstr As String
        ' Str puts a leading space before non-negative numbers, and LTrim removes it, so id 1002
        ' is looked up under the key "1002".
        errorstr = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        If errorstr = "" Then
            Select Case id
                Case MSG_CHG_MACHINEREG_NOT_ALLOWED
                    ' VB has no escape sequences, so "\n" stays in the text as two literal
                    ' characters.
                    errorstr = "Änderungen in den QuaneVel Benutzerdaten können nicht gespeichert werden." & "\n" & "Ihr Windows Benutzerkonto erlaubt keinen schreibenden Zugriff auf maschinen globale Einstellungen."

                Case MSG_NO_USERINFO
                    errorstr = "QuaneVel konnte keine Benutzerinformationen finden. Bitte installieren Sie das Programm mit der Option ""Default Password"" neu."
                Case MSG_INV_PASSWORD
                    errorstr = "Ungültiges Passwort!"
                Case MSG_PASSWORD_NOT_MATCH
                    errorstr = "Passwort und Passwort Bestätigung stimmen nicht überein!"
                Case MSG_PASSWORD_TO_LONG
                    errorstr = "Das eingegebene Passwort ist auf Grund der verwendeten Sonderzeichen zu lang."
            End Select
        End If
        GetMessage = errorstr
    End Function

    Public Function ShowMessage(ByRef id As Short, Optional ByRef buttons As PWID.Enumerations.QuaneVelEnumMessageTypes = PWID.Enumerations.QuaneVelEnumMessageTypes.Ok, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PWID.Enumerations.QuaneVelEnumMessageReturn
        Dim newtitle As String
        Dim newmessage As String

        newtitle = MainLanguage.GetString("frmMessage", "frmMessage", "QuaneVel")
        newmessage = GetMessage(id)
        ' For an id with no text anywhere, the default text gets Str(id) appended with its leading
        ' space, e.g. id 1500 ends in " 1500".
        If newmessage = "" Then
            newmessage = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            newmessage = newmessage & Str(id)
        End If

        newmessage = PWUtil5.clsStringUtil.FillString(newmessage, fstr)
        newmessage = PWUtil5.clsStringUtil.FormatString(newmessage)

        ShowMessage = PWUtil5.AsyncActionHelper.ShowMessageBox(PWPOUiKernel, Nothing, newmessage, newtitle, buttons)


    End Function
End Module
