Imports PWID.Enumerations

Friend Module modMessage

    ''' <summary>
    ''' Each id is also the key looked up in the "Errors" section of the language file, so a text
    ''' found there replaces the built-in German default below.
    ''' </summary>
    Public Const MSG_INV_PW4VERSION As Short = 700
    Public Const MSG_OPEN_DATABASE As Short = 701
    Public Const MSG_FILE_NOT_FOUND As Short = 702
    Public Const MSG_FILE_LOCKED As Short = 703
    Public Const MSG_NO_OVERWRITE As Short = 704
    Public Const MSG_INV_DATAFILE As Short = 705
    Public Const MSG_SAVE_FAILED As Short = 706

    ''' <summary>
    ''' Text of the language file ("Errors" section) or the default below, with fstr filled into
    ''' the %s placeholders (pipe-separated).
    ''' </summary>
    Public Function GetMessage(ByVal id As Short, Optional ByVal fstr As String = "") As String
        ' Str puts a leading space before a non-negative number, which LTrim removes, so id 702 is
        ' looked up as key "702". MainLanguage must already be set before any call, as the lookup
        ' goes through it.
        Dim msg As String = MainLanguage.GetString("Errors", LTrim(Str(id)), "")

        ' An id outside 700 to 706 that has no language text keeps msg as "", so the result is
        ' built from an empty text.
        If msg = "" Then
            Select Case id
                Case MSG_INV_PW4VERSION
                    msg = "Die Projektdatei hat ein Format, das von dieser QuaneVel Version nicht unterstützt wird."
                Case MSG_OPEN_DATABASE
                    msg = "Die Projektdatei konnte nicht geöffnet werden.\nFehler: %s"
                Case MSG_FILE_NOT_FOUND
                    msg = "Die Datei <%s> wurde nicht gefunden."
                Case MSG_FILE_LOCKED
                    msg = "Die Datei <%s> wird von einem anderen Programm verwendet."
                Case MSG_NO_OVERWRITE
                    msg = "Die Datei existiert bereits. Mit Ihrer Benutzerrolle dürfen Sie keine bestehende Datei überschreiben."
                Case MSG_INV_DATAFILE
                    msg = "Die Datei <%s> ist keine gültige QuaneVel Projektdatei."
                Case MSG_SAVE_FAILED
                    msg = "Die Projektdatei konnte nicht gespeichert werden.\nFehler: %s"
            End Select
        End If
        ' Filling comes before formatting, so any text supplied in fstr also passes through
        ' FormatString.
        msg = PWUtil5.clsStringUtil.FillString(msg, fstr)
        Return PWUtil5.clsStringUtil.FormatString(msg)
    End Function

    Public Function ShowMessage(ByVal id As Short, Optional ByVal buttons As QuaneVelEnumMessageTypes = QuaneVelEnumMessageTypes.vbCritical, Optional ByVal helpid As Long = 0, Optional ByVal fstr As String = "") As QuaneVelEnumMessageReturn
        ' The title is read from section and key "frmMessage", with "QuaneVel" when the language
        ' file has no such entry.
        Dim title As String = MainLanguage.GetString("frmMessage", "frmMessage", "QuaneVel")
        ' The box gets no owner window (Nothing), and its result goes back to the caller
        ' unchanged.
        Return PWUtil5.AsyncActionHelper.ShowMessageBox(PWPOUiKernel, Nothing, GetMessage(id, fstr), title, buttons)
    End Function

End Module
