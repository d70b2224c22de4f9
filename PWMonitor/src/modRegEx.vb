Imports System.Text.RegularExpressions

''' <summary>
''' Regular expressions of the filters and the search. ctrlRegExEditor offers the editor syntax
''' (&lt; &gt; word bounds, { } tags, :i :q :b :z); it is turned into .NET syntax here.
''' </summary>
Module modRegEx

    Private Function ToNetPattern(ByVal pattern As String) As String
        Return Regex.Replace(pattern, "\\.|<|>|\{|\}|:[iqbz]", AddressOf ToNetToken)
    End Function

    Private Function ToNetToken(ByVal m As Match) As String
        Select Case m.Value
            Case "<" : Return "\b(?=\w)"
            Case ">" : Return "\b(?<=\w)"
            Case "{" : Return "("
            Case "}" : Return ")"
            Case ":i" : Return "[a-zA-Z_$][a-zA-Z0-9_$]*"
            Case ":q" : Return "(""[^""]*""|'[^']*')"
            Case ":b" : Return "[ \t]"
            Case ":z" : Return "[0-9]+"
        End Select
        Return m.Value
    End Function

    Public Function IsRegExMatch(ByVal pattern As String, ByVal text As String) As Boolean
        Return Regex.IsMatch(If(text, ""), ToNetPattern(pattern))
    End Function

    ''' <summary>
    ''' An empty pattern is valid (no filter).
    ''' </summary>
    Public Function IsValidRegExPattern(ByVal pattern As String) As Boolean
        Try
            Regex.IsMatch("", ToNetPattern(pattern))
            Return True
        Catch ex As ArgumentException
            Return False
        End Try
    End Function

End Module
