Imports PWID.Interfaces

''' <summary>
''' One catalogue node in the list. Checked starts as the node's visibility; the admin dialog edits it
''' and applies it as visibility on OK.
''' </summary>
Public Class clsCatalogueItem
    Private m_Node As IQuaneVelCatalogueNode

    Public Sub New(ByVal node As IQuaneVelCatalogueNode)
        m_Node = node
        Checked = node.Visible
    End Sub

    Public ReadOnly Property Node() As IQuaneVelCatalogueNode
        Get
            Return m_Node
        End Get
    End Property

    Public Property Checked() As Boolean
End Class
