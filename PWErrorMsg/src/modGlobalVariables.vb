''' <summary>
''' Holds the process-wide error handler whose Collection the error-message control searches by id.
''' </summary>
Module modGlobalVariables
    Public PWBOError As PWID.Interfaces.IQuaneVelErrorHandler
End Module
