Imports System.Xml

Namespace Classes.Data
    ''' <summary>
    ''' Plain holder for one node read from an XML element: the node's own id and caption, its
    ''' parent links, and lists of child ids.
    ''' </summary>
    Class clsPW4NodeDesc

        Public ReadOnly NodeXmlElement As XmlElement
        Public ReadOnly NodeId As String
        Public ParentNodeId As String = ""
        Public ReadOnly ParentChannelNodeId As String
        ''' <summary>
        ''' Both lists are created empty by the constructor. ReadOnly only fixes the list instances,
        ''' so callers can still fill them with child ids.
        ''' </summary>
        Public ReadOnly ChildrenChannelList As List(Of String)
        Public ReadOnly ChildrenList As List(Of String)
        Public ReadOnly NodeCaption As String
        Public ChannelName As String = ""

        Sub New(element As XmlElement, id As String, parentid As String, nodecaption As String)
            NodeXmlElement = element
            NodeId = id
            ' Both parent fields start out equal. ParentChannelNodeId stays fixed, while
            ' ParentNodeId (and ChannelName) can be reassigned later.
            ParentChannelNodeId = parentid
            ParentNodeId = parentid
            ChildrenList = New List(Of String)
            ChildrenChannelList = New List(Of String)
            Me.NodeCaption = nodecaption
        End Sub

    End Class
End Namespace
