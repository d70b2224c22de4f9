Imports System.Environment
Imports PWUtil5

''' <summary>
''' Public module fields are shared across the whole assembly and hold Nothing until some code
''' assigns them.
''' </summary>
Friend Module modGlobalVariables
    ''' <summary>
    ''' Passed to clsControlLanguageHelper when the password dialog localizes its controls.
    ''' </summary>
    Public MainLanguage As clsLanguage

    '----------------------------------------------------------------------------
    '   360 + 720
    '   Can be initialized without localizing, must not be localized
    '----------------------------------------------------------------------------
    Public QuaneVel As PWID.Interfaces.IQuaneVelSystemInformation
    Public PWPOUiKernel As PWID.Interfaces.IQuaneVelUIKernel
    Public PWBO As PWID.Interfaces.IQuaneVelKernel
    Public PWBOError As PWID.Interfaces.IQuaneVelErrorHandler

End Module
