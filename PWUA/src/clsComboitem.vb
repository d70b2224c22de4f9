Public Class clsComboItem

    '//interne Member
    Private m_Text As String
    Private m_Id As String

    '//damit der Anzeigetext aus dem ComboBox angezeigt wird
    Public Overrides Function ToString() As String
        Return m_Text
    End Function


    '//Konstruktor setzt die Member
    Public Sub New(ByVal text As String, ByVal id As Long)
        Me.m_Text = text
        ' Id is kept as the text of a Long, so CLng in Id always gets the same value back; for
        ' example, 42 is kept as "42".
        Me.m_Id = CStr(id)
    End Sub

    '//indirekte Member, die den String-Member verwenden
    Public ReadOnly Property Text() As String
        Get
            Return m_Text
        End Get
    End Property
    Public ReadOnly Property Id() As Long
        Get
            Return CLng(m_Id)
        End Get
    End Property
End Class
