Friend NotInheritable Class PWVersion
    Public Const CVERSION As String = "5.0.4.12"

    '   QuaneVel 5.0
    Public Const CPRODUCT As String = "QuaneVel 5.0"
    Public Const CCOMPANY As String = "QuaneVel Consortium e.V."
    Public Const CCOPYRIGHT As String = "Copyright © QuaneVel Consortium e.V."


End Class
