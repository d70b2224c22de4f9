' Captures a project node as a standalone clipboard entry. At construction it copies the node's
' caption, tag name, device name, type, icon, id, comment, visibility and catalogue object, and
' fetches its persistent data through a blocking Begin/End pair. Clipboard nodes form a tree: a
' node created with a clipboard parent records that parent and registers itself as the parent's
' child, so parents must be built before their children. Children and Parents return read-only
' copies taken under a lock, and Dispose drops the child list, catalogue object and persistent
' data.
Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.Intern.Interfaces
Imports PWID.Intern.Enumerations
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWID.Intern

Public Class clsProjectNodeClipboard
  Inherits clsPWBase
  Implements IQuaneVelClipboardNode

#Region "Constructor - Destructor"
  Friend Sub New(ByVal projnode As IQuaneVelProjectNode, ByVal clipparentnode As clsProjectNodeClipboard)
    MyBase.New()

    'Store the parent
    If clipparentnode IsNot Nothing Then
      ' m_ParentCol is created by its field initializer, which runs before this constructor body,
      ' so it is never Nothing here.
      SyncLock m_ParentCol
        m_ParentCol.Add(clipparentnode)
      End SyncLock
    End If

    'Create children col
    m_ChildCol = New List(Of IQuaneVelClipboardNode)

    m_DeviceName = projnode.DeviceName
    m_Caption = projnode.Caption
    m_Tagname = projnode.Tagname
    m_Typ = projnode.NodeTyp
    m_Icon = projnode.Icon

    Dim result As IAsyncResult = Nothing
    Dim nodeint As IQuaneVelProjectNodeInt = CType(projnode, IQuaneVelProjectNodeInt)

    ' The call is ended at once, so construction blocks until the data is available; if
    ' BeginGetPersistentData returns Nothing, m_Persdata stays Nothing and PersistentData returns
    ' Nothing.
    result = nodeint.BeginGetPersistentData(False, Nothing, Nothing)
    If result IsNot Nothing Then
      m_Persdata = nodeint.EndGetPersistentData(result)
    End If

    m_Id = projnode.Id
    ' The creation date is the local time the snapshot was taken, not a value from the project
    ' node.
    m_CreationDate = Now
    m_Comment = projnode.Comment
    m_CatalogueNode = projnode.CatalogueObject

    m_VisibleFlag = projnode.Visible


    'Add this to the parent node
    If clipparentnode IsNot Nothing Then
      ' Registration with the parent comes last, so a node reached through the parent's Children
      ' already has all its values copied.
      clipparentnode.AddChild(Me)
    End If
  End Sub

  'dispose managed and unmanaged ressouces
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    ' Always reports success; afterwards Children returns an empty collection, PersistentData and
    ' CatalogueObject return Nothing, and Icon can no longer fall back to the catalogue icon.
    Dim success As Boolean = False

    success = True

    If success Then
      'Release the references
      m_ChildCol = Nothing
      m_CatalogueNode = Nothing
      m_Persdata = Nothing

    End If

    Return success

  End Function
#End Region


#Region "Public Properties - IQuaneVelClipboardNode"
  Friend Sub AddChild(ByVal node As IQuaneVelClipboardNode)
    ' Locking the list itself pairs with the copy made in Children, so a reader never copies while
    ' a child is being added.
    SyncLock m_ChildCol
      m_ChildCol.Add(node)
    End SyncLock
  End Sub

#End Region

#Region "Protected IQuaneVelDescriptor"
  'interface functions from IQuaneVelDescriptor
  'Gets the ID of object
  Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
    Get
      ' An empty id from the project node (Nothing also compares equal to an empty string in
      ' Visual Basic) is replaced once by the base class id and cached, so later reads return the
      ' same value.
      If m_Id = "" Then
        m_Id = MyBase.IQuaneVelDescriptor_id
      End If

      Return m_Id
    End Get
  End Property

  'Gets the type of the object
  Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As QuaneVelEnumObjectTyp
    Get
      Return QuaneVelEnumObjectTyp.ProjectnodeClipboard
    End Get
  End Property
#End Region

#Region "IQuaneVelClipboardNode"
  Public ReadOnly Property Address() As String Implements IQuaneVelClipboardNode.Address
    Get
      Return m_Address
    End Get
  End Property

  Public ReadOnly Property Caption() As String Implements IQuaneVelClipboardNode.Caption
    Get
      Return m_Caption
    End Get
  End Property

  Public Event CaptionEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventBaseArgs) Implements IQuaneVelClipboardNode.CaptionEvent

  Public ReadOnly Property CatalogueObject() As IQuaneVelCatalogueNode Implements IQuaneVelClipboardNode.CatalogueObject
    Get
      Return m_CatalogueNode
    End Get
  End Property

  Public ReadOnly Property Children() As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelClipboardNode) Implements IQuaneVelClipboardNode.Children
    Get
      Dim col As List(Of IQuaneVelClipboardNode) = Nothing

      ' After Dispose m_ChildCol is Nothing, so an empty collection is returned instead of locking
      ' on Nothing.
      If m_ChildCol IsNot Nothing Then
        SyncLock m_ChildCol
          col = New List(Of IQuaneVelClipboardNode)(m_ChildCol)
        End SyncLock

      Else
        col = New List(Of IQuaneVelClipboardNode)
      End If

      Return col.AsReadOnly
    End Get
  End Property

  Public ReadOnly Property Comment() As String Implements IQuaneVelClipboardNode.Comment
    Get
      Return m_Comment
    End Get
  End Property

  Public ReadOnly Property CreationDate() As Date Implements IQuaneVelClipboardNode.CreationDate
    Get
      Return m_CreationDate
    End Get
  End Property

  Public ReadOnly Property DeviceName() As String Implements IQuaneVelClipboardNode.DeviceName
    Get
      Return m_DeviceName
    End Get
  End Property

  Public ReadOnly Property Icon() As System.Drawing.Icon Implements IQuaneVelClipboardNode.Icon
    Get
      If m_Icon IsNot Nothing Then
        Return m_Icon
      Else
        ' The field is read once into a local so the null test and the Icon access use the same
        ' reference.
        Dim cat As IQuaneVelCatalogueNode = m_CatalogueNode
        If cat IsNot Nothing Then Return cat.Icon
        Return Nothing
      End If
    End Get
  End Property

  Public ReadOnly Property NodeTyp() As QuaneVelEnumProjectNodeTyp Implements IQuaneVelClipboardNode.NodeTyp
    Get
      Return m_Typ
    End Get
  End Property

  Public ReadOnly Property Parents() As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelClipboardNode) Implements IQuaneVelClipboardNode.Parents
    Get
      Dim col As List(Of IQuaneVelClipboardNode) = Nothing

      If m_ParentCol IsNot Nothing Then
        SyncLock m_ParentCol
          col = New List(Of IQuaneVelClipboardNode)(m_ParentCol)
        End SyncLock

      Else
        col = New List(Of IQuaneVelClipboardNode)
      End If

      Return col.AsReadOnly
    End Get
  End Property

  Public ReadOnly Property Tagname() As String Implements IQuaneVelClipboardNode.Tagname
    Get
      Return m_Tagname
    End Get
  End Property

  Public ReadOnly Property Visible() As Boolean Implements IQuaneVelClipboardNode.Visible
    Get
      Return m_VisibleFlag
    End Get
  End Property

  Public ReadOnly Property PersistentData() As PWID.Interfaces.IQuaneVelPersistentDataItem Implements PWID.Interfaces.IQuaneVelClipboardNode.PersistentData
    Get
      Return m_Persdata
    End Get
  End Property
#End Region

#Region "Member Variables - IQuaneVelClipboardNode"
  Private m_Address As String = ""
  Private m_Caption As String
  Private m_ChildCol As List(Of IQuaneVelClipboardNode)
  Private m_ParentCol As List(Of IQuaneVelClipboardNode) = New List(Of IQuaneVelClipboardNode)
  Private m_Icon As System.Drawing.Icon
  Private m_CatalogueNode As PWID.Interfaces.IQuaneVelCatalogueNode
  Private m_Tagname As String
  Private m_Typ As Enumerations.QuaneVelEnumProjectNodeTyp
  Private m_Persdata As PWID.Interfaces.IQuaneVelPersistentDataItem
  Private m_DeviceName As String
  Private m_Id As String
  Private m_CreationDate As Date
  Private m_Comment As String
  Private m_VisibleFlag As Boolean

#End Region

End Class
