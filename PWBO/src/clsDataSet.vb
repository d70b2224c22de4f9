''' <summary>
''' Immutable pair of a string key and a string data value, both fixed by the constructor and
''' exposed only through read-only properties.
''' </summary>
Public Class clsDataSet
    Private m_Key As String
    Private m_Data As String

    Public ReadOnly Property Key() As String
        Get
            Return m_Key
        End Get
    End Property
    Public ReadOnly Property Data() As String
        Get
            Return m_Data
        End Get
    End Property

    Public Sub New(ByVal key As String, ByVal data As String)
        m_Key = key
        m_Data = data
    End Sub
End Class
