Imports PWUtil5
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces

Friend Module modGlobalVariables
    ''' <summary>
    ''' Set by clsPWDB.ActionInitialize from the kernel, cleared again by ActionTerminate.
    ''' </summary>
    Public MainLanguage As clsLanguage
    Public QuaneVel As IQuaneVelSystemInformation
    Public PWPOUiKernel As IQuaneVelUIKernel
    Public PWBO As IQuaneVelKernel
    Public PWBOInt As IQuaneVelKernelInt

End Module
