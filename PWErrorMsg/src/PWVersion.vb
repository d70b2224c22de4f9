''' <summary>
''' Being Const, these values are copied into calling code at compile time.
''' </summary>
NotInheritable Class PWVersion
    Public Const CVERSION As String = "5.0.4.12"
    Public Const CPRODUCT As String = "QuaneVel 5.0"
    Public Const CCOMPANY As String = "QuaneVel Consortium e.V."
    Public Const CCOPYRIGHT As String = "Copyright © QuaneVel Consortium e.V."
End Class
