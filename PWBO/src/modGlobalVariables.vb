Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5

Module modGlobalVariables

    ''' <summary>
    ''' These are shared program-wide and stay Nothing until assigned. LoadObject and ShowMessage
    ''' need QuaneVelSystemInformation, MainLanguage and PWPOUiKernel set first.
    ''' </summary>
    Public PWPOUiKernel As IQuaneVelUIKernel
    Public PWPOGuiInvoke As IQuaneVelGUIThreadInvoker
    Public PWBO As IQuaneVelKernel
    Public PWBOError As IQuaneVelErrorHandler
    Public PWBOInt As IQuaneVelKernelInt
    Public PWBOAction As IQuaneVelAction
    Public PWBOPriv As clsPWBO
    Public PWUA As IQuaneVelUserAuthenticationInt
    Public PWDB As IQuaneVelDatabase
    Public PWDBInt As IQuaneVelDatabaseInt
    Public QuaneVelSystemInformation As IQuaneVelSystemInformation
    Public MainLanguage As clsLanguage

End Module
