Module modGlobalConsts

    Public Const CREGPATH As String = "Software\QuaneVel\QuaneVel 4.0\"
    ''' <summary>
    ''' Settings key of the monitor; also the add-in's class id.
    ''' </summary>
    Public Const CSETTINGS As String = "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"

    'ClassIDs
    Public Const CCLASSID_ADDIN As String = "{F6B6122F-C519-435b-97BB-0A88F5E0FC44}"

    ''' <summary>
    ''' Meldungsklasse einer Zeile. 0 (unbekannt) wird beim Speichern ohne "[n]" geschrieben.
    ''' </summary>
    Public Enum MESSAGE_CLASS
        MSG_UNKNOWN = 0
        MSG_DEBUG = 1
        MSG_TRACE = 2
        MSG_ERROR = 3
        MSG_FDTCALL = 4
        MSG_COM = 5
    End Enum

End Module
