' Turns numeric message ids into texts and shows them to the user. GetMessage asks MainLanguage
' for the text stored under the "Errors" section with the id's decimal key, and falls back to
' built-in strings. ShowMessage adds a header, fills in the caller's values, formats the text,
' shows it through the UI kernel and returns the answer. PrintLangFile feeds every id in its range
' through the same lookup.
Imports PWID.Enumerations

Module modMessage

#Region "Public Variable..."
    ''' <summary>
    ''' Each message id also serves as a language key, so each value must stay unique and inside the
    ''' 1 to 2000 range that PrintLangFile walks. The value 213 is not assigned.
    ''' </summary>
    Public Const MSG_IGNORE_CLOSE_DTM_ERR As Short = 200
    Public Const MSG_ADD_NOTPOSSIBLE As Short = 201
    Public Const MSG_REMOVE_MODULE As Short = 202
    Public Const MSG_DELETE_NOT_POSSIBLE As Short = 203
    Public Const MSG_STOP_CONNECT As Short = 204
    Public Const MSG_NO_CONNECTION As Short = 205
    Public Const MSG_STOP_DOWNLOAD As Short = 206
    Public Const MSG_KILL_NODE As Short = 207
    Public Const ERR_NO_PWDO_FOUND As Short = 208
    Public Const MSG_CONFIRM_NO_SAVE As Short = 209
    Public Const ERR_OBJ_NOT_FOUND As Short = 210
    Public Const ERR_OBJ_LOAD As Short = 211
    Public Const MSG_INIT_DEVICECATALOG_NOTPOSSIBLE As Short = 212
    Public Const MSG_STOP_UPLOAD As Short = 214
    Public Const MSG_STOP_DISCONNECT As Short = 215
    Public Const MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE As Short = 216
    Public Const MSG_CLOSE_WINDOW_NOT_POSSIBLE As Short = 217
    Public Const MSG_STOP_DOWNLOAD_NOT_POSSIBLE As Short = 218
    Public Const MSG_STOP_UPLOAD_NOT_POSSIBLE As Short = 219
    Public Const MSG_DELETE_PLANTNODE_NOT_POSSIBLE As Short = 220
    Public Const MSG_DISCONNECT_NOT_POSSIBLE As Short = 221
    Public Const MSG_CLOSE_PROJECT_NOT_POSSIBLE As Short = 222
    Public Const MSG_DEVICECAT_CHANGED_START_SCAN As Short = 223
    Public NoWarningCol As New Collection

#End Region

    ''' <summary>
    ''' Runs each id from 1 to 2000 through GetMessage and passes each non-empty text to
    ''' MainLanguage.GetString as the default value. The return value is discarded, so the only
    ''' effect is whatever GetString does with those arguments.
    ''' </summary>
    Public Sub PrintLangFile()

        Dim i As Short
        Dim message As String

        For i = 1 To 2000
            message = modMessage.GetMessage(i)
            ' Str puts a leading space before a positive number, which LTrim removes: id 210 gives
            ' the key "210", not " 210".
            If message <> "" Then MainLanguage.GetString("Errors", LTrim(Str(i)), message)
        Next i

    End Sub

    ''' <summary>
    ''' id is ByRef but is not changed here. A text found for the id in the Errors section of
    ''' MainLanguage wins over the built-in ones. An id with neither returns an empty string, which
    ''' ShowMessage treats as unknown.
    ''' </summary>
    Public Function GetMessage(ByRef id As Short) As String

        GetMessage = MainLanguage.GetString("Errors", LTrim(Str(id)), "")
        If GetMessage = "" Then
            ' The built-in texts use %s where the fstr values are inserted, and literal \n
            ' sequences, since VB string literals have no escapes. Both are passed on as text to
            ' the clsStringUtil calls in ShowMessage.
            Select Case id
                Case MSG_DEVICECAT_CHANGED_START_SCAN
                    GetMessage = "Auf Ihrem System wurden neue Geräte-DTMs installiert oder entfernt. Wollen Sie den QuaneVel Gerätekatalog jetzt neu aufbauen?"
                Case MSG_CLOSE_WINDOW_NOT_POSSIBLE
                    GetMessage = "It was not possible to close the window <%s>. Project can not be closed."
                Case MSG_DELETE_PLANTNODE_NOT_POSSIBLE
                    GetMessage = "It was not possible to delete the plantview node <%s>."
                Case MSG_IGNORE_CLOSE_DTM_ERR
                    GetMessage = "Der Gerätetreiber <%s> konnte nicht geschlossen werden! Wollen Sie trotzdem fortfahren?"
                Case MSG_ADD_NOTPOSSIBLE
                    GetMessage = "Das Modul ""%s"" kann an dieser Stelle nicht eingefügt werden."
                Case MSG_REMOVE_MODULE
                    GetMessage = "Wollen Sie das Modul ""%s"" wirklich entfernen?"

                Case MSG_DELETE_NOT_POSSIBLE
                    GetMessage = "Das Gerät konnte nicht entfernt werden."
                Case MSG_STOP_CONNECT
                    GetMessage = "Wollen Sie den Verbindungsaufbau wirklich unterbrechen?"
                Case MSG_STOP_DISCONNECT
                    GetMessage = "Wollen Sie den Verbindungsabbau wirklich unterbrechen?"
                Case MSG_NO_CONNECTION
                    GetMessage = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?"
                Case MSG_STOP_DOWNLOAD
                    GetMessage = "Wollen Sie den Download abbrechen?"
                Case MSG_STOP_DOWNLOAD_NOT_POSSIBLE
                    GetMessage = "Der Download konnte nicht abgebrochen werden. Wollen Sie den Download trotzdem stoppen ohne auf eine Meldung des DTMs zu warten?"
                Case MSG_STOP_UPLOAD
                    GetMessage = "Wollen Sie den Upload abbrechen?"
                Case MSG_STOP_UPLOAD_NOT_POSSIBLE
                    GetMessage = "Der Upload konnte nicht abgebrochen werden. Wollen Sie den Download trotzdem stoppen ohne auf eine Meldung des DTMs zu warten?"
                Case MSG_KILL_NODE
                    GetMessage = "The device dtm is not fully unloaded. The Cancel button will force an unload. Continue?"
                Case ERR_NO_PWDO_FOUND
                    GetMessage = "QuaneVel konnte die Gerätetreiber Instanz nicht laden!"
                Case MSG_CONFIRM_NO_SAVE
                    GetMessage = "Wollen Sie die geänderten Daten wirklich verwerfen?"
                ' ERR_OBJ_NOT_FOUND has two %s markers and ERR_OBJ_LOAD has three, matching the
                ' two or three pipe-separated parts that LoadObject passes.
                Case ERR_OBJ_NOT_FOUND
                    GetMessage = "QuaneVel konnte das %s Object <%s> nicht finden!"
                Case ERR_OBJ_LOAD
                    GetMessage = "QuaneVel konnte das %s Object <%s> nicht laden!\n\nFehler: %s"
                Case MSG_INIT_DEVICECATALOG_NOTPOSSIBLE
                    GetMessage = "Diese Funktion kann nur aufgerufen werden, wenn kein Projekt geöffnet ist."
                Case MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE
                    GetMessage = "Der Gerätekatalog kann nicht aktualisiert werden, da der schreibende Zugriff auf die Katalogdatenbank nicht möglich ist."
                Case MSG_DISCONNECT_NOT_POSSIBLE
                    GetMessage = "Die Verbindung zum Gerät konnte nicht geschlossen werden.\nFehler: %s\nWollen Sie das Schliessen der Verbindung erzwingen?"
                Case MSG_CLOSE_PROJECT_NOT_POSSIBLE
                    GetMessage = "QuaneVel konnte das Projekt nicht schliessen.\n\nFehler: %s\n\nWollen Sie das Schliessen des Projekts erzwingen?"
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns the user's answer from AsyncActionHelper.ShowMessageBox. buttons selects the box
    ''' type and defaults to vbCritical, and fstr carries the pipe-separated values for the %s
    ''' markers.
    ''' </summary>
    Public Function ShowMessage(ByVal id As Short, Optional ByVal buttons As QuaneVelEnumMessageTypes = QuaneVelEnumMessageTypes.vbCritical, Optional ByVal helpid As Long = 0, Optional ByVal fstr As String = "") As QuaneVelEnumMessageReturn

        Dim header As String
        Dim message As String

        header = MainLanguage.GetString("frmMessage", "frmMessage", "QuaneVel")
        message = GetMessage(id)
        ' An unknown id still shows a box: with the built-in default text, id 999 gives
        ' "Programmfehler! Fehlernummer 999", with the space coming from Str.
        If message = "" Then
            message = MainLanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            message = message & Str(id)
        End If

        message = PWUtil5.clsStringUtil.FillString(message, fstr)
        message = PWUtil5.clsStringUtil.FormatString(message)
        ' The header comes from the frmMessage entry of MainLanguage. No owner window is passed,
        ' and PWPOUiKernel must already be assigned.
        ShowMessage = PWUtil5.AsyncActionHelper.ShowMessageBox(PWPOUiKernel, Nothing, message, header, buttons)

    End Function

End Module
