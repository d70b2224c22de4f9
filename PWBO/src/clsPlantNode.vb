Imports System.Text
Imports System.IO
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWID
Imports PWID.Interfaces
Imports PWID.Collection
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports System.Threading
Imports System.Collections.ObjectModel


''' <summary>
''' A node in the plant tree. It keeps its children in an ordered list and other components' data
''' under their descriptor ids, and it writes itself to the database item when the database raises
''' BeforeSaveEvent.
''' </summary>
Public Class clsPlantNode
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelPlantNode

    'version of this item data
    Private Const CAKTVERSION As String = "3"
    'Data nodenames
    Private Const CNODE_VERSION As String = "Version"
    Private Const CNODE_ID As String = "Id"
    Private Const CNODE_PROJECTNODE As String = "ProjectNode"
    Private Const CNODE_DATAID As String = "DataId"
    Private Const CNODE_DATA As String = "Data"
    Private Const CNODE_CREATIONDATE As String = "CreationDate"
    Private Const CNODE_CHANGEDATE As String = "ChangeDate"
    Private Const CNODE_CAPTION As String = "Caption"
    Private Const CNODE_ICON As String = "Icon"
    Private Const CNODE_PARENT As String = "Parent"
    Private Const CNODE_PREVIOUS As String = "Previous"

    Private m_Id As String = ""                                         'Key
    Private m_ProjectNode As PWID.Interfaces.IQuaneVelProjectNode         'Reference to Project Node
    Private m_ProjectNodeId As String                                   'Temporary Id of Project Node
    Private m_ChildNodeCol As List(Of PWID.Interfaces.IQuaneVelPlantNode) = Nothing   'Child collection
    Private m_Parent As PWID.Interfaces.IQuaneVelPlantNode                'Reference to Parent Node
    Private m_PersDataCol As clsCollection                          'collection for persistent data
    Private m_Changed As Boolean = False                                'change flag
    Private m_ChangeDate As Date                                        'date of last change to this node
    Private m_CreationDate As Date                                      'date of creating this node
    Private m_Icon As System.Drawing.Icon = Nothing                     'reference to icon of this node
    Private m_Caption As String = ""                                    'name of this node
    Private m_DataVersion As String = CAKTVERSION                       'versioninformation of PersData

    Private m_DataItem As PWID.Interfaces.IQuaneVelPersistentDataItem = Nothing   'reference to write persistent data

    Public Event GetPersistentDataEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventActionPersistentDataArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.GetPersistentDataEvent
    Public Event SetCaptionEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventActionBaseArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.SetCaptionEvent
    Public Event SetIconEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventActionBaseArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.SetIconEvent
    Public Event SetPersistentDataEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventActionBaseArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.SetPersistentDataEvent
    Public Event SetProjectNodeEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventActionBaseArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.SetProjectNodeEvent


    ''' <summary>
    ''' Returns caption of this node.
    ''' </summary>
    ''' <remarks>
    ''' Needed for sorting.
    ''' </remarks>
    Public ReadOnly Property Caption() As String Implements PWID.Interfaces.IQuaneVelPlantNode.Caption
        Get
            Return m_Caption
        End Get
    End Property

    ''' <summary>
    ''' Occurs if a property value was changed.
    ''' </summary>
    Public Event ChangedEvent As EventHandler(Of PWID.EventArgs.QuaneVelEventBaseArgs) Implements PWID.Interfaces.IQuaneVelPlantNode.ChangedEvent

    ''' <summary>
    ''' Returns changeflag.
    ''' </summary>
    Public ReadOnly Property Changed() As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.Changed
        Get
            Return m_Changed
        End Get
    End Property

    ''' <summary>
    ''' Returns date of last changing of this object.
    ''' </summary>
    ''' <remarks>
    ''' Needed for sorting.
    ''' </remarks>
    Public ReadOnly Property ChangeDate() As Date Implements PWID.Interfaces.IQuaneVelPlantNode.ChangeDate
        Get
            Return m_ChangeDate
        End Get
    End Property

    ''' <summary>
    ''' Returns all children of this node.
    ''' </summary>
    ''' <remarks>
    ''' If call from non ui thread, collection will be locked.
    ''' </remarks>
    Public ReadOnly Property Children() As ReadOnlyCollection(Of IQuaneVelPlantNode) Implements PWID.Interfaces.IQuaneVelPlantNode.Children
        Get
            Dim col As List(Of IQuaneVelPlantNode) = Nothing

            If m_ChildNodeCol IsNot Nothing Then
                ' Callers get a copy taken under the same lock that AddChild and RemoveChild use.
                ' Later changes to the children do not appear in a copy already returned.
                SyncLock m_ChildNodeCol
                    col = New List(Of PWID.Interfaces.IQuaneVelPlantNode)(m_ChildNodeCol)
                End SyncLock
            Else
                col = New List(Of PWID.Interfaces.IQuaneVelPlantNode)
            End If

            Return col.AsReadOnly
        End Get
    End Property

    ''' <summary>
    ''' Returns date of creating this object.
    ''' </summary>
    ''' <remarks>
    ''' Needed for sorting.
    ''' </remarks>
    Public ReadOnly Property CreationDate() As Date Implements PWID.Interfaces.IQuaneVelPlantNode.CreationDate
        Get
            Return m_CreationDate
        End Get
    End Property

    ''' <summary>
    ''' Returns icon.
    ''' </summary>
    Public ReadOnly Property Icon() As System.Drawing.Icon Implements PWID.Interfaces.IQuaneVelPlantNode.Icon
        Get
            Return m_Icon
        End Get
    End Property

    ''' <summary>
    ''' Returns parentnode.
    ''' </summary>
    Public ReadOnly Property Parent() As PWID.Interfaces.IQuaneVelPlantNode Implements PWID.Interfaces.IQuaneVelPlantNode.Parent
        Get
            Return m_Parent
        End Get
    End Property

    ''' <summary>
    ''' Returns node which is previous of this node.
    ''' </summary>
    Public ReadOnly Property Previous() As PWID.Interfaces.IQuaneVelPlantNode Implements PWID.Interfaces.IQuaneVelPlantNode.Previous
        Get
            Dim i As Integer
            Dim prevnode As PWID.Interfaces.IQuaneVelPlantNode = Nothing

            If Not m_Parent Is Nothing Then                          'PlantNodes without a parent
                For i = 0 To m_Parent.Children.Count - 1            'must be searched completly
                    ' Siblings are matched by Id, not by reference. The first child gets Nothing.
                    If m_Id = m_Parent.Children(i).Id Then 'search this node in child collection of parentnode
                        If i > 0 Then                               'a previous node exists
                            prevnode = m_Parent.Children(i - 1)
                        End If
                        Exit For
                    End If
                Next i
            Else
                ' Root nodes have no parent list, so the plant collection is walked. The result is
                ' the last parentless node before this one in collection order. If this node is
                ' not found, the last root in the collection is returned.
                Dim node As IQuaneVelPlantNode
                For Each node In PWBO.Plant.Collection
                    If node.Id = m_Id Then
                        Exit For
                    ElseIf node.Parent Is Nothing Then
                        prevnode = node
                    End If
                Next
            End If

            Return prevnode
        End Get
    End Property

    ''' <summary>
    ''' Returns the connected projectnode.
    ''' </summary>
    Public ReadOnly Property ProjectNode() As PWID.Interfaces.IQuaneVelProjectNode Implements PWID.Interfaces.IQuaneVelPlantNode.ProjectNode
        Get
            ' The project node read from the stream is resolved on first access. The id is cleared
            ' afterwards even if the lookup returns Nothing, so the lookup runs at most once.
            If m_ProjectNode Is Nothing And m_ProjectNodeId <> "" Then
                m_ProjectNode = PWBO.Project.GetProjectNode(m_ProjectNodeId)
                m_ProjectNodeId = ""
            End If
            Return m_ProjectNode
        End Get
    End Property

    ''' <summary>
    ''' Sets or resets the changeflag.
    ''' </summary>
    ''' <param name="flag">changeflag</param>
    Private Sub SetChangeFlag(ByVal flag As Boolean)
        ' Only real transitions raise ChangedEvent and update ChangeDate. Setting the flag also
        ' marks the plant as changed, but clearing it leaves the plant's flag alone.
        If m_Changed = flag Then
            Exit Sub
        End If

        m_Changed = flag
        m_ChangeDate = Now

        Dim ev = New PWID.EventArgs.QuaneVelEventBaseArgs
        RaiseEvent ChangedEvent(Me, ev)

        If flag = True Then
            DirectCast(PWBO.Plant, clsPlant).SetChangeFlag(True)
        End If
    End Sub


    ''' <summary>
    ''' Private constructor with base init.
    ''' </summary>
    Private Sub New()
        ' Shared setup for both public constructors. It creates the collections, sets both dates
        ' to now and subscribes to the save event.
        MyBase.New()

        m_PersDataCol = New clsCollection                               'collection for persistent data
        m_ChildNodeCol = New List(Of IQuaneVelPlantNode)                    'child collection

        m_ChangeDate = Now
        m_CreationDate = Now
        m_Changed = False

        ' The handler is removed in Dispose. Until then the database event holds a reference to
        ' this node.
        AddHandler PWDB.BeforeSaveEvent, AddressOf PWDB_BeforeSaveEvent
    End Sub

    ''' <summary>
    ''' Constructor for creating a connected object based on the databasedata.
    ''' </summary>
    ''' <param name="parent">parentnode</param>
    ''' <param name="item">databasedata</param>
    ''' <remarks>
    ''' Called from clsPlant during initialisation of this BO.
    ''' </remarks>
    Public Sub New(ByVal parent As IQuaneVelPlantNode, ByVal item As PWID.Interfaces.IQuaneVelPersistentDataItem)
        MyClass.New()

        Dim i As Long = 1
        Dim key As String = ""
        Dim data As String = ""
        ' item.Value must hold a String written as UTF-8, as the save handler produces.
        Dim datastream As New MemoryStream(UTF8Encoding.UTF8.GetBytes(DirectCast(item.Value, String)))    'converts databasedata to Stream
        Dim reader As New PWUtil5.Resources.PWDataReader(datastream, True)     'Reader to read Stream
        reader.GetValue(CNODE_VERSION, m_DataVersion, "")         'reads version information
        reader.GetValue(CNODE_CAPTION, m_Caption, "")
        reader.GetValue(CNODE_PROJECTNODE, m_ProjectNodeId, "")
        reader.GetValue(CNODE_ICON, m_Icon, Nothing)
        ' Change and creation dates are read from the stream; if missing, both keep the time set
        ' by the private constructor.
        reader.GetValue(CNODE_CHANGEDATE, m_ChangeDate, m_ChangeDate)
        reader.GetValue(CNODE_CREATIONDATE, m_CreationDate, m_CreationDate)
        reader.GetValue(CNODE_ID, m_Id, "")
        m_DataItem = item

        ' The persistent data collection starts empty, so a stream without data pairs leaves no
        ' entries.
        m_PersDataCol = New clsCollection                               'collection for persistent data, for the Case that there is no personaldata in the stream
        ' Persistent data is stored as numbered pairs DataId1/Data1, DataId2/Data2 and so on.
        ' Reading stops at the first missing DataId, so the numbers must start at 1 with no gaps,
        ' as the loop in the save handler writes them.
        While True
            ' Str puts a leading space before positive numbers (Str(1) is " 1"), so Trim is needed
            ' to build keys like "DataId1". The save handler builds them the same way.
            reader.GetValue(CNODE_DATAID & Trim(Str(i)), key, Nothing)
            If key Is Nothing Then
                Exit While
            End If
            reader.GetValue(CNODE_DATA & Trim(Str(i)), data, "")
            m_PersDataCol.Add(New clsDataSet(key, data), key)
            i += 1
        End While

        ' The parent comes from the caller; the Parent entry in the stream is not read here.
        m_Parent = parent                                               'sets parent

        If Not m_Parent Is Nothing Then
            Dim col As ReadOnlyCollection(Of IQuaneVelPlantNode)
            col = m_Parent.Children
            Dim previous As PWID.Interfaces.IQuaneVelPlantNode = Nothing
            If col.Count > 0 Then
                previous = col(col.Count - 1)
            End If
            ' A loaded node is appended after the parent's current last child, so the order in
            ' which nodes are loaded becomes the sibling order.
            DirectCast(m_Parent, clsPlantNode).AddChild(Me, previous)                'adds this node to parent child collection
        End If
        ' m_Changed is already False from the private constructor, so this call returns at once.
        ' No ChangedEvent is raised and the plant is not flagged for a node just loaded.
        SetChangeFlag(False)
    End Sub

    ''' <summary>
    ''' Constructor for create a new object.
    ''' </summary>
    ''' <param name="parent">parentnode</param>
    ''' <param name="caption">name for new node</param>
    ''' <param name="icon">reference to icon for new node</param>
    ''' <param name="projnode">reference to projectnode</param>
    ''' <remarks>
    ''' Called from clsPlant during creating a new node.
    ''' </remarks>
    Public Sub New(ByVal parent As IQuaneVelPlantNode, ByVal caption As String, ByVal icon As System.Drawing.Icon, ByVal projnode As PWID.Interfaces.IQuaneVelProjectNode)
        MyClass.New()

        m_Parent = parent
        m_Caption = caption
        m_Icon = icon
        m_ProjectNode = projnode
        m_ChangeDate = Now
        m_CreationDate = Now
        ' The flag is set directly, not through SetChangeFlag, so no ChangedEvent is raised and
        ' the plant's change flag is not set by creating a node.
        m_Changed = True

        ' Registration is asynchronous. Until PWDB_AddPersistentObject stores m_DataItem, the save
        ' handler writes nothing for this node.
        PWDB.BeginAddPersistentObject(Me, parent, New AsyncCallback(AddressOf PWDB_AddPersistentObject), Nothing)  'in db registrieren
    End Sub

    ''' <summary>
    ''' Destructor to remove
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            Try
                If PWDB IsNot Nothing Then
                    RemoveHandler PWDB.BeforeSaveEvent, AddressOf PWDB_BeforeSaveEvent

                    ' The removal is started and then waited for, so Dispose returns only after
                    ' the database has dropped the object.
                    Dim ret As IAsyncResult = PWDB.BeginRemovePersistentObject(Me, Nothing, Nothing)

                    If ret IsNot Nothing Then
                        PWDB.EndRemovePersistentObject(ret)
                    End If
                End If
            Catch ex As Exception
                PWDebug.ShowException(ex)
            End Try
        End If

        ' After these are cleared, Children returns an empty list and AddChild and RemoveChild do
        ' nothing.
        m_ChildNodeCol = Nothing
        m_PersDataCol = Nothing
        m_Parent = Nothing
        m_ProjectNode = Nothing
        m_DataItem = Nothing

        Return MyBase.Dispose(disposing)
    End Function

    ''' <summary>
    ''' Checks node is parent.
    ''' </summary>
    ''' <param name="node">The node to check if it is a parent</param>
    ''' <returns>True if node is parent of current node, false otherwise</returns>
    Public Function IsParent(ByVal node As PWID.Interfaces.IQuaneVelPlantNode) As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.IsParent
        Dim res = False

        Dim parentNode = Parent
        ' Only ancestors are checked, so the node itself and Nothing both give False.
        While parentNode IsNot Nothing
            If node Is parentNode Then
                res = True
                Exit While
            End If
            parentNode = parentNode.Parent
        End While

        Return res
    End Function

    ''' <summary>
    ''' Sets the parentnode.
    ''' </summary>
    ''' <param name="newparent">parentnode</param>
    ''' <remarks>
    ''' Called from clsPlant during initialisation of this BO.
    ''' </remarks>
    Public Sub SetParent(ByVal newparent As PWID.Interfaces.IQuaneVelPlantNode, ByVal previous As PWID.Interfaces.IQuaneVelPlantNode) Implements IQuaneVelPlantNode.SetParent
        ' This does not take the node out of an old parent's children. RemoveParent does that and
        ' is called separately.
        m_Parent = newparent

        If newparent IsNot Nothing Then                             'A node without a parent is possible
            DirectCast(newparent, clsPlantNode).AddChild(Me, previous)
        End If
    End Sub

    ''' <summary>
    ''' Removes the parentnode.
    ''' </summary>
    ''' <remarks>
    ''' Called from Plantobject during recreating connection to parent
    ''' or deleting of this node.
    ''' </remarks>
    Public Sub RemoveParent() Implements PWID.Interfaces.IQuaneVelPlantNode.RemoveParent
        If Not m_Parent Is Nothing Then                             'A node without a parent is possible
            DirectCast(m_Parent, clsPlantNode).RemoveChild(Me)        'removes this node from parent child collection
        End If

        m_Parent = Nothing
    End Sub

    ''' <summary>
    ''' Adds a child node to list of children
    ''' </summary>
    ''' <param name="node">Child node</param>
    ''' <param name="previous">Position</param>
    ''' <remarks>Save cause it will be locked</remarks>
    Public Sub AddChild(ByVal node As PWID.Interfaces.IQuaneVelPlantNode, ByVal previous As PWID.Interfaces.IQuaneVelPlantNode) Implements PWID.Interfaces.IQuaneVelPlantNode.AddChild
        If m_ChildNodeCol IsNot Nothing Then
            SyncLock m_ChildNodeCol
                ' previndex stays -1 when previous is Nothing or is not a child, and the node then
                ' goes to the front. Example: with children [A, B], previous = A gives [A, new,
                ' B], and previous = Nothing gives [new, A, B].
                Dim previndex = -1

                If previous IsNot Nothing Then
                    For i = 0 To m_ChildNodeCol.Count - 1
                        If previous Is m_ChildNodeCol(i) Then
                            previndex = i
                            Exit For
                        End If
                    Next
                End If

                If m_ChildNodeCol.Count = 0 Then
                    m_ChildNodeCol.Add(node)
                Else
                    m_ChildNodeCol.Insert(previndex + 1, node)
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Removes a child from list of children.
    ''' </summary>
    ''' <param name="node">Child node</param>
    ''' <remarks>Save cause it will be locked</remarks>
    Public Sub RemoveChild(ByVal node As PWID.Interfaces.IQuaneVelPlantNode) Implements PWID.Interfaces.IQuaneVelPlantNode.RemoveChild
        If m_ChildNodeCol IsNot Nothing Then
            SyncLock m_ChildNodeCol
                m_ChildNodeCol.Remove(node)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Removes the projectnode.
    ''' </summary>
    Public Sub RemoveProjectNode() Implements PWID.Interfaces.IQuaneVelPlantNode.RemoveProjectNode
        m_ProjectNode = Nothing
        m_ProjectNodeId = ""
    End Sub


    ''' <summary>
    ''' Defines objecttype as PlantNode
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As PWID.Enumerations.QuaneVelEnumObjectTyp
        Get
            Return QuaneVelEnumObjectTyp.IQuaneVelPlantNode
        End Get
    End Property

    ''' <summary>
    ''' Returns the key
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
        Get
            ' A node loaded without an Id takes the base id on first access, and that value is
            ' then written on save.
            If m_Id = "" Then
                m_Id = MyBase.IQuaneVelDescriptor_id
            End If
            Return m_Id
        End Get
    End Property

    ''' <summary>
    ''' Defines async call wrapper.
    ''' </summary>
    Public Function BeginGetPersistentData(ByVal invokeid As String, ByVal Descriptor As PWID.Interfaces.IQuaneVelDescriptor, ByVal callback As System.AsyncCallback, ByVal state As Object) As IAsyncResult Implements PWID.Interfaces.IQuaneVelPlantNode.BeginGetPersistentData
        Return AsyncResultFactory.StartAction(
            New ActionParameterResult1(Of IQuaneVelDescriptor)(
                New AsyncResult(Of String)(callback, state),
                invokeid,
                Descriptor),
            AddressOf ActionGetPersistentData)
    End Function

    ''' <summary>
    ''' Wrapper for async ActionHandler
    ''' </summary>
    Private Sub ActionGetPersistentData(ByVal state As Object)
        ' Failures outside the inner Try are reported only through PWDebug; no exception reaches
        ' the caller.
        Try
            TraceIn()

            Dim ret As Boolean = False
            Dim _state As ActionParameterResult1(Of IQuaneVelDescriptor) = state
            Dim _async As AsyncResult(Of String) = _state.AsyncResult
            Dim ex As Exception = Nothing, newex As Exception

            Dim Data As String = ""

            Try
                Dim dataset As clsDataSet = Nothing
                ' An unknown descriptor id is not an error. The lookup failure is swallowed and
                ' the call succeeds with an empty string.
                Try
                    dataset = m_PersDataCol.Item(_state.Result1.Id)
                Catch ex1 As Exception
                End Try
                If dataset IsNot Nothing Then
                    Data = dataset.Data
                End If
                ret = True
            Catch newex
                ex = newex
            End Try

            Dim ev As New PWID.EventArgs.QuaneVelEventActionPersistentDataArgs(
                _state.InvokeId,
                ret,
                ex,
                Data)
            ' The event is raised before the async result completes, so event handlers run before
            ' the callback and before EndGetPersistentData returns.
            RaiseEvent GetPersistentDataEvent(Me, ev)

            If ex IsNot Nothing Then
                _async.SetAsCompleted(ex, False)
            Else
                _async.SetAsCompleted(Data, False)
            End If

            TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for async EndGetPersistentData
    ''' </summary>
    Public Function EndGetPersistentData(ByVal asyncResult As System.IAsyncResult) As String Implements PWID.Interfaces.IQuaneVelPlantNode.EndGetPersistentData
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function

    ''' <summary>
    ''' Defines async call wrapper.
    ''' </summary>
    Public Function BeginSetCaption(ByVal invokeid As String, ByVal caption As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As IAsyncResult Implements PWID.Interfaces.IQuaneVelPlantNode.BeginSetCaption
        Return AsyncResultFactory.StartAction(
            New ActionParameterResult1(Of String)(
                New AsyncResult(Of Boolean)(callback, state),
                invokeid,
                caption),
            AddressOf ActionSetCaption)
    End Function

    ''' <summary>
    ''' Wrapper for async SetCaption
    ''' </summary>
    Private Sub ActionSetCaption(ByVal state As Object)
        Try
            TraceIn()

            Dim ret As Boolean = False
            Dim _state As ActionParameterResult1(Of String) = state
            Dim _async As AsyncResult(Of Boolean) = _state.AsyncResult
            Dim ex As Exception = Nothing, newex As Exception

            Try
                ' An unchanged caption neither sets the change flag nor updates ChangeDate, while
                ' the icon and project node setters always set the flag.
                If m_Caption <> _state.Result1 Then
                    m_Caption = _state.Result1
                    SetChangeFlag(True)
                End If
                ret = True
            Catch newex
                ex = newex
            End Try

            RaiseEvent SetCaptionEvent(Me, New PWID.EventArgs.QuaneVelEventActionBaseArgs(_state.InvokeId, ret, ex))

            If ex IsNot Nothing Then
                _async.SetAsCompleted(ex, False)
            Else
                _async.SetAsCompleted(ret, False)
            End If

            TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for async SetCaption
    ''' </summary>
    Public Function EndSetCaption(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.EndSetCaption
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Defines async call wrapper.
    ''' </summary>
    Public Function BeginSetIcon(ByVal invokeid As String, ByVal icon As System.Drawing.Icon, ByVal callback As System.AsyncCallback, ByVal state As Object) As IAsyncResult Implements PWID.Interfaces.IQuaneVelPlantNode.BeginSetIcon
        Return AsyncResultFactory.StartAction(
            New ActionParameterResult1(Of System.Drawing.Icon)(
                New AsyncResult(Of Boolean)(callback, state),
                invokeid,
                icon),
            AddressOf ActionSetIcon)
    End Function

    ''' <summary>
    ''' Wrapper for async SetIcon
    ''' </summary>
    Private Sub ActionSetIcon(ByVal state As Object)
        Try
            TraceIn()

            Dim ret As Boolean = False
            Dim _state As ActionParameterResult1(Of System.Drawing.Icon) = state
            Dim _async As AsyncResult(Of Boolean) = _state.AsyncResult
            Dim ex As Exception = Nothing, newex As Exception

            Try
                m_Icon = _state.Result1
                SetChangeFlag(True)
                ret = True
            Catch newex
                ex = newex
            End Try

            RaiseEvent SetIconEvent(Me, New PWID.EventArgs.QuaneVelEventActionBaseArgs(_state.InvokeId, ret, ex))

            If ex IsNot Nothing Then
                _async.SetAsCompleted(ex, False)
            Else
                _async.SetAsCompleted(ret, False)
            End If

            TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for async SetIcon
    ''' </summary>
    Public Function EndSetIcon(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.EndSetIcon
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Defines async call wrapper.
    ''' </summary>
    Public Function BeginSetPersistentData(ByVal invokeid As String, ByVal Descriptor As PWID.Interfaces.IQuaneVelDescriptor, ByVal data As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As IAsyncResult Implements PWID.Interfaces.IQuaneVelPlantNode.BeginSetPersistentData
        Return AsyncResultFactory.StartAction(
            New ActionParameterResult2(Of IQuaneVelDescriptor, String)(
                New AsyncResult(Of Boolean)(callback, state),
                invokeid,
                Descriptor,
                data),
            AddressOf ActionSetPersistentData)
    End Function

    ''' <summary>
    ''' Wrapper for async SetPersistentData
    ''' </summary>
    Private Sub ActionSetPersistentData(ByVal state As Object)
        Try
            TraceIn()

            Dim ret As Boolean = False
            Dim _state As ActionParameterResult2(Of IQuaneVelDescriptor, String) = state
            Dim _async As AsyncResult(Of Boolean) = _state.AsyncResult
            Dim ex As Exception = Nothing, newex As Exception

            Try
                ' Removing first and then adding replaces any value already stored under this
                ' descriptor id.
                m_PersDataCol.Remove(_state.Result1.Id)
                Dim newitem = New clsDataSet(_state.Result1.Id, _state.Result2)
                m_PersDataCol.Add(newitem, _state.Result1.Id)
                SetChangeFlag(True)
                ret = True
            Catch newex
                ex = newex
            End Try

            Dim ev = New PWID.EventArgs.QuaneVelEventActionBaseArgs(_state.InvokeId, ret, ex)
            RaiseEvent SetPersistentDataEvent(Me, ev)

            If ex IsNot Nothing Then
                _async.SetAsCompleted(ex, False)
            Else
                _async.SetAsCompleted(ret, False)
            End If

            TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Wrapper for async EndSetPersistentData
    ''' </summary>
    Public Function EndSetPersistentData(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.EndSetPersistentData
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function


    ''' <summary>
    ''' Async calling method.
    ''' </summary>
    ''' <param name="invokeid">id of call</param>
    ''' <param name="node">new projectnode</param>
    ''' <param name="callback">callback</param>
    ''' <param name="state">state</param>
    ''' <returns>async result</returns>
    Public Function BeginSetProjectNode(ByVal invokeid As String, ByVal node As PWID.Interfaces.IQuaneVelProjectNode, ByVal callback As System.AsyncCallback, ByVal state As Object) As IAsyncResult Implements PWID.Interfaces.IQuaneVelPlantNode.BeginSetProjectNode
        Return AsyncResultFactory.StartAction(
            New ActionParameterResult1(Of IQuaneVelProjectNode)(
                New AsyncResult(Of Boolean)(callback, state),
                invokeid,
                node),
            AddressOf ActionSetProjectNode)
    End Function

    ''' <summary>
    ''' Wrapper for async projectnode setting.
    ''' </summary>
    Private Sub ActionSetProjectNode(ByVal state As Object)
        Try
            TraceIn()

            Dim ret As Boolean = False
            Dim _state As ActionParameterResult1(Of IQuaneVelProjectNode) = state
            Dim _async As AsyncResult(Of Boolean) = _state.AsyncResult
            Dim ex As Exception = Nothing, newex As Exception

            Try
                m_ProjectNode = _state.Result1
                SetChangeFlag(True)
                ret = True
            Catch newex
                ex = newex
            End Try

            Dim ev = New PWID.EventArgs.QuaneVelEventActionBaseArgs(_state.InvokeId, ret, ex)
            RaiseEvent SetProjectNodeEvent(Me, ev)

            If ex IsNot Nothing Then
                _async.SetAsCompleted(ex, False)
            Else
                _async.SetAsCompleted(ret, False)
            End If

            TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Endmethod for set projectnode.
    ''' </summary>
    ''' <param name="asyncResult">result</param>
    ''' <returns>Bool for success</returns>
    ''' <remarks>Malfunctions will be catched via exception</remarks>
    Public Function EndSetProjectNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements PWID.Interfaces.IQuaneVelPlantNode.EndSetProjectNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Defines the delegate for add projectnode method.
    ''' </summary>
    Public Delegate Sub AddProjectNodeDelegate(ByVal refid As String, ByVal node As PWID.Interfaces.IQuaneVelProjectNode)

    ''' <summary>
    ''' Defines the delegate for remove projectnode method.
    ''' </summary>
    Public Delegate Sub RemoveProjectNodeDelegate(ByVal refid As String, ByVal node As PWID.Interfaces.IQuaneVelProjectNode)


    ''' <summary>
    ''' Gets result of async call.
    ''' </summary>
    Private Sub PWDB_AddPersistentObject(ByVal result As IAsyncResult)
        Try
            TraceIn()
            m_DataItem = PWDB.EndAddPersistentObject(result)
            TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handler to save data to db.
    ''' </summary>
    Private Sub PWDB_BeforeSaveEvent(ByVal sender As Object, ByVal ev As PWID.EventArgs.QuaneVelEventBaseArgs)
        Try
            TraceIn()
            ' Nodes not yet registered with the database are skipped on save.
            If Not m_DataItem Is Nothing Then                                                   'Is object already connect with DB ?
                Dim datastream As New MemoryStream
                Dim writer As New PWDataWriter(datastream, "PLANTNODE", CAKTVERSION)              'Writer to write Stream
                ' Every save writes the current version, so data read in an older version is
                ' upgraded here.
                m_DataVersion = CAKTVERSION
                writer.AddData(CNODE_VERSION, CAKTVERSION)
                writer.AddData(CNODE_ID, Id)
                writer.AddData(CNODE_CHANGEDATE, m_ChangeDate)
                writer.AddData(CNODE_CREATIONDATE, m_CreationDate)
                writer.AddData(CNODE_CAPTION, m_Caption)
                writer.AddData(CNODE_ICON, m_Icon)
                If ProjectNode Is Nothing Then
                    writer.AddData(CNODE_PROJECTNODE, "")
                Else
                    writer.AddData(CNODE_PROJECTNODE, m_ProjectNode.Id)
                End If
                If m_Parent Is Nothing Then
                    writer.AddData(CNODE_PARENT, "")
                Else
                    ' The parent is stored only by its Id.
                    writer.AddData(CNODE_PARENT, m_Parent.Id)
                End If
                Dim i As Long
                Dim dataset As clsDataSet
                ' Pairs are numbered from 1 in collection order, which is the format the loading
                ' constructor reads back.
                For i = 1 To m_PersDataCol.Count                                                'Write all persistent data into the writer
                    dataset = DirectCast(m_PersDataCol.Item(i), clsDataSet)
                    writer.AddData(CNODE_DATAID & Trim(Str(i)), dataset.Key)
                    writer.AddData(CNODE_DATA & Trim(Str(i)), dataset.Data)
                Next i
                writer.Close()                                                                  'Close writing to stream
                ' The change flag is reset before the value is handed to the database item.
                ' Resetting it does not reset the plant's flag.
                SetChangeFlag(False)
                ' The stream is stored as a UTF-8 string, and the loading constructor decodes it
                ' the same way.
                m_DataItem.Value = UTF8Encoding.UTF8.GetString(datastream.ToArray)              'Sets the Databasedata to the stream value(bytearray)
            End If
            TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

End Class
