''' <summary>
''' Turns numeric message ids into user-facing text and shows it through the UI kernel. GetMessage
''' asks the language object for the id in its "Errors" section and, if that comes back empty, falls
''' back to a built-in German text for ids it knows. ShowMessage uses that text, or a generic error
''' text followed by the id, fills fstr into it, formats it, and returns the button the user
''' pressed.
''' </summary>
Module modMessage
    Public Const MSG_NO_PARAMETER As Short = 500

    Public NoWarningCol As New Collection

    Public Function GetMessage(ByVal mlanguage As PWUtil5.clsLanguage, ByVal id As Short) As String
        Dim mstr As String

        ' Str puts a leading blank before non-negative numbers, so LTrim is needed: id 500 becomes
        ' the key "500", not " 500".
        mstr = mlanguage.GetString("Errors", LTrim(Str((id))), "")
        If mstr = "" Then
            Select Case id

                Case MSG_NO_PARAMETER : mstr = "Das Gerät %s hat keine einstellbaren Parameter."

            End Select
        End If

        GetMessage = mstr
    End Function

    Public Function ShowMessage(ByVal mlanguage As PWUtil5.clsLanguage, ByVal kernel As PWID.Interfaces.IQuaneVelUIKernel, ByRef id As Short, Optional ByRef buttons As PWID.Enumerations.QuaneVelEnumMessageTypes = PWID.Enumerations.QuaneVelEnumMessageTypes.Information, Optional ByRef helpid As Long = 0, Optional ByRef fstr As String = "") As PWID.Enumerations.QuaneVelEnumMessageReturn
        Dim mName As String
        Dim mstr As String

        mName = mlanguage.GetString("frmMessage", "frmMessage", "QuaneVel")
        mstr = GetMessage(mlanguage, id)

        'keine Warnmeldung gefunden
        If mstr = "" Then
            mstr = mlanguage.GetString("Errors", "Default", "Programmfehler! Fehlernummer")
            ' Here the blank from Str is kept and separates the number from the text, e.g. id 7
            ' appends " 7".
            mstr = mstr & Str(id)

        End If

        mstr = PWUtil5.clsStringUtil.FillString(mstr, fstr)

        mstr = PWUtil5.clsStringUtil.FormatString(mstr)
        ShowMessage = PWUtil5.AsyncActionHelper.ShowMessageBox( _
            kernel, _
            Nothing, _
            mstr, _
            mName, _
            buttons)
    End Function
End Module

' PACT Version Information
NotInheritable Class PWVersion

    Public Const CVERSION As String = "5.0.4.12"
    Public Const CPRODUCT As String = "QuaneVel 5.0"
    Public Const CCOMPANY As String = "QuaneVel Consortium e.V."
    Public Const CCOPYRIGHT As String = "Copyright © QuaneVel Consortium e.V."

End Class
