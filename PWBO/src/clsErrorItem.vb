' Bundles an invoke id with its error descriptor and the async result typed on that descriptor,
' all set once in the constructor and read-only afterwards.
Imports PWID.Classes
Imports PWUtil5

Public Class clsErrorItem

    Public ReadOnly Invokeid As String
    Public ReadOnly Err As QuaneVelErrorDescriptor
    Public ReadOnly Result As AsyncResult(Of QuaneVelErrorDescriptor)

    Public Sub New(ByVal invokeid As String, ByVal err As QuaneVelErrorDescriptor, _
               ByVal result As AsyncResult(Of QuaneVelErrorDescriptor))
        Me.Invokeid = invokeid
        Me.Err = err
        Me.Result = result
    End Sub

End Class
