''' <summary>
''' Holds shared constants: class-id GUID strings, a catalogue file name, two dialog marker strings,
''' the three CSAVE_ codes 0, 1 and 2, and a default language id.
''' </summary>
Module modGlobalConsts

    Public Const CCLASSID_PWBO As String = "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"

    Public Const CCLASSID_PWCAT As String = "{3BB26ABA-F49F-4264-B610-39E402402986}"
    Public Const CCLASSID_DEBUG As String = "{2AC3D974-B4C8-4206-BAF8-631B553864C8}"
    Public Const CCLASSID_DOCOL As String = "{F670AFB6-B6C9-4beb-8CAE-C5064DE6F3A0}"
    Public Const CCLASSID_BASE_CONTROL As String = "{BF398492-916A-4a4e-9451-8533FA910E40}"


    Public Const CQUANEVEL_CATALOGUE_FILE = "QUANEVEL.CAT"

    Public Const CUI_SAVE = "######SAVEDIALOG#######"
    Public Const CUI_PROGRESS = "######PROGRESSDIALOG#######"

    Public Const CSAVE_CANCEL = 0
    Public Const CSAVE_NO = 1
    Public Const CSAVE_YES = 2

    Public Const CDEFLANGUAGEID As Integer = 1031


End Module
