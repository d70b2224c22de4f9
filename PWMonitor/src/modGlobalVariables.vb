Module modGlobalVariables
    ''' <summary>
    ''' Log des Kernels; clsAddin setzt es beim Initialisieren, bevor ein ctrlMonitor entsteht.
    ''' </summary>
    Public PWBOLog As PWID.Interfaces.IQuaneVelLog
End Module
