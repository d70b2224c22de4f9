Friend NotInheritable Class PWVersion

    Public Const CVERSION As String = "5.0.4.12"
    ''' <summary>
    ''' Constants without a type take String from their literal.
    ''' </summary>
    Public Const CPRODUCT = "QuaneVel 5.0"
    Public Const CCOMPANY = "QuaneVel Consortium e.V."
    Public Const CCOPYRIGHT = "Copyright © QuaneVel Consortium e.V."

End Class
