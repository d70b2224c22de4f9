''' <summary>
''' Shared string constants: a change marker and a connect marker for display text, registry paths
''' (two names hold the same path), a window-position defaults file name, a settings section name
''' and class ID strings.
''' </summary>
Module modGlobalConsts

    Public Const CCHANGESIGN As String = "[ * ] "
    Public Const CCONNECTSIGN As String = " #"
    Public Const REG_QUANEVEL As String = "Software\QuaneVel\QuaneVel 4.0\"
    Public Const CREGPATH As String = "Software\QuaneVel\QuaneVel 4.0\"
    Public Const CWINDOWDEFAULT As String = "QUANEVELWNDPOS.DEF"
    Public Const CSETTINGS As String = "Settings"

    'ClassIDs
    Public Const CCLASSID_DEBUG As String = "{46C5EE19-4ABC-4da3-AB7D-F4864CDD3C8A}"
    Public Const CCLASSID_ADDIN As String = "{C8BADB3D-FC06-4c8b-9219-7715DD652B6D}"
    Public Const CCLASSID_CLIPBOARD_CONTROL As String = "{9CC55696-5F1F-4144-A5A4-304883C72708}"

End Module
