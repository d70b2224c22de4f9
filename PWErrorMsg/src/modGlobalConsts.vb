''' <summary>
''' Shared string constants: a registry base path and settings key name, a marker string for the
''' error-message UI, and class-id GUID strings for the debug, addin and base-control classes.
''' </summary>
Module modGlobalConsts

    Public Const REG_QUANEVEL As String = "Software\QuaneVel\QuaneVel 4.0\"

    ' Registry path and key.
    Public Const CREGPATH As String = "Software\QuaneVel\QuaneVel 4.0\"
    Public Const CSETTINGS As String = "Settings"
    Public Const CUIERRORMESSAGE As String = "####ERRORMESSAGE####"

    Public Const CCLASSID_DEBUG As String = "{794D7D91-4621-4dc9-9752-BF536920B7B8}"
    Public Const CCLASSID_ADDIN As String = "{D9A8E21A-4043-49a9-86BC-2F14FBB2EA4D}"
    Public Const CCLASSID_BASE_CONTROL As String = "{0D591169-3649-45ef-A5AA-46D683F76504}"

End Module
