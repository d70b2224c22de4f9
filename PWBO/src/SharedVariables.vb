Imports PWID.Interfaces

''' <summary>
''' Kernel reference shared by the kernel's own classes; set once by ActionInitialise.
''' </summary>
Friend NotInheritable Class SharedVariables

    Public Shared Kernel As IQuaneVelKernel

    Public Shared Sub Initialize(ByVal pwbo As IQuaneVelKernel)
        Kernel = pwbo
    End Sub

End Class
