Imports System.ComponentModel
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWID
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWID.EventArgs

Namespace Classes.Data
    ''' <summary>
    ''' Named value node that owns a dictionary of named child nodes. Children load lazily: a node
    ''' bound to a clsPWDatabase fetches them through LoadSubNodes on first access, while an unbound
    ''' (local) node starts with an empty dictionary. Values are limited to the types in
    ''' DatatypeSupported and are turned into text by GetData and back again by SetData.
    ''' </summary>
    Friend Class clsPersistentDataItem
        Inherits clsBase
        Implements IQuaneVelPersistentDataItem

        ''' <summary>
        ''' Nothing means the children are not loaded yet. InitializeSubItems fills this on first
        ''' use, keyed by each child's Name, so names are unique among siblings.
        ''' </summary>
        Dim m_Items As Dictionary(Of String, clsPersistentDataItem) = Nothing
        Dim m_Name As String = ""
        Dim m_ParentId As String = ""
        Dim m_PWDOId As String = ""
        Dim m_Value As Object = Nothing
        ''' <summary>
        ''' Set only by the Value setter when the value really changes. GetData and SetData clear
        ''' it, which marks the node as matching its stored text.
        ''' </summary>
        Dim m_Changed As Boolean = False
        Dim m_ObjectType As QuaneVelEnumObjectTyp
        ''' <summary>
        ''' Nothing makes the node local, so its sub items are never fetched from a database.
        ''' </summary>
        Dim m_PWDatabase As clsPWDatabase = Nothing
        Dim m_SortPos As Integer

        ''' <summary>
        ''' Deep copy used by Clone. It forces the source's children to load, then copies each one
        ''' recursively. The copy has no database, so it acts as a local node. m_Value is assigned,
        ''' not cloned, so reference values such as Byte() or Bitmap are shared with the source.
        ''' </summary>
        Private Sub New(srcitem As clsPersistentDataItem)
            MyBase.New()
            m_Name = srcitem.Name
            m_Value = srcitem.Value
            m_ParentId = srcitem.ParentId
            m_ObjectType = srcitem.ObjectType
            m_PWDOId = srcitem.PWDOId
            m_PWDatabase = Nothing
            m_SortPos = srcitem.SortPos

            'All subitems need to be loaded
            srcitem.InitializeSubItems()

            ' Built directly rather than through InitializeSubItems, so the copy holds exactly the
            ' copied children and nothing is loaded for it.
            m_Items = New Dictionary(Of String, clsPersistentDataItem)
            For Each subitem As clsPersistentDataItem In srcitem.Items
                m_Items.Add(subitem.Name, New clsPersistentDataItem(subitem))
            Next
        End Sub


        ''' <summary>
        ''' The node is database-bound or local depending on pwdatabase. m_Items stays Nothing, so
        ''' children load lazily on first access.
        ''' </summary>
        Friend Sub New(lname As String, _
                       lvalue As Object, _
                       lparentid As String, _
                       lobjecttype As QuaneVelEnumObjectTyp, _
                       sortpos As Integer, _
                       pwdoid As String, _
                       pwdatabase As clsPWDatabase)

            MyBase.New()
            m_Name = lname
            m_Value = lvalue
            m_ParentId = lparentid
            m_ObjectType = lobjecttype
            m_PWDOId = pwdoid
            m_SortPos = sortpos
            m_PWDatabase = pwdatabase
        End Sub

        ''' <summary>
        ''' Disposes loaded children recursively while holding the dictionary's lock. Value,
        ''' children and database link are dropped even when disposing is False, and then the base
        ''' result is returned.
        ''' </summary>
        Protected Overrides Function Dispose(disposing As Boolean) As Boolean
            Dim RetVal As Boolean
            If disposing Then
                If m_Items IsNot Nothing Then
                    SyncLock m_Items
                        For Each item In m_Items.Values
                            item.Dispose()
                        Next
                        m_Items.Clear()
                    End SyncLock
                End If
            End If
            m_Value = Nothing
            m_Items = Nothing
            m_PWDatabase = Nothing
            RetVal = MyBase.Dispose(disposing)
            Return RetVal
        End Function

        ''' <summary>
        ''' make sure that all subitems are loaded
        ''' </summary>
        Private Sub InitializeSubItems()
            'It must be assumed that the DB has been loaded before
            'From MeasDB only PW data is relevant
            SyncLock Me
                ' Loading happens only once. Later calls find the existing dictionary, even if it
                ' is empty. The lock on Me stops two threads from loading at the same time.
                If m_Items Is Nothing Then
                    If m_PWDatabase Is Nothing Then
                        'By a local item the list will always be initialized
                        m_Items = New Dictionary(Of String, clsPersistentDataItem)
                    Else

                        ' Children are requested by this node's Name, and the returned dictionary
                        ' replaces the not-loaded state.
                        m_Items = m_PWDatabase.LoadSubNodes(m_Name)
                    End If
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' Returns True for Nothing, or when the runtime type is exactly one of the listed types.
        ''' The check compares Type objects with Is, so an Int16 or a class derived from Bitmap is
        ''' rejected.
        ''' </summary>
        Private Shared Function DatatypeSupported(value As Object) As Boolean
            ' Static local: it is built on the first call with a non-Nothing value and then reused
            ' by every later call on any instance.
            Static DatatypeList As List(Of Type) = Nothing
            Dim RetVal As Boolean = False

            'The item of type "Nothing" can always be set.
            If value Is Nothing Then
                RetVal = True
            Else
                If DatatypeList Is Nothing Then
                    DatatypeList = New List(Of Type)
                    'supported datatypes
                    DatatypeList.Add(GetType(String))
                    DatatypeList.Add(GetType(DateTime))
                    DatatypeList.Add(GetType(Byte()))
                    DatatypeList.Add(GetType(Int32))
                    DatatypeList.Add(GetType(Int64))
                    DatatypeList.Add(GetType(Boolean))
                    DatatypeList.Add(GetType(Drawing.Icon))
                    DatatypeList.Add(GetType(Drawing.Bitmap))
                End If
                For Each dt As Type In DatatypeList
                    If value.GetType Is dt Then
                        RetVal = True
                        Exit For
                    End If
                Next
            End If
            Return RetVal
        End Function


        ''' <summary>
        ''' Old value and children are dropped first, so the node reloads its children from the new
        ''' database on next access instead of keeping the previous ones.
        ''' </summary>
        Friend Sub SetPWDatabase(pwdatabase As clsPWDatabase)
            ResetData()
            m_PWDatabase = pwdatabase
        End Sub

        ''' <summary>
        ''' this function should be called only for save action
        ''' </summary>
        Friend Function GetData(ByRef text As String) As Nullable(Of enumPWDatatype)
            ' A Nothing datatype together with Nothing text encodes an empty value, which SetData
            ' turns back into Nothing.
            Dim RetVal As Nullable(Of enumPWDatatype)

            RetVal = Nothing
            text = Nothing
            If m_Value IsNot Nothing Then
                ' Only exact runtime types match a Case. Anything not listed throws, and m_Changed
                ' is then left as it was.
                Select Case m_Value.GetType
                    Case GetType(String)
                        text = m_Value.ToString
                        RetVal = enumPWDatatype.PWString
                    Case GetType(DateTime)
                        ' Invariant conversion keeps the text independent of the current culture,
                        ' so SetData reads it back the same way on any machine.
                        text = TypeDescriptor.GetConverter(m_Value.GetType).ConvertToInvariantString(Value)
                        RetVal = enumPWDatatype.PWDate
                    Case GetType(Byte())
                        ' Raw bytes become Base64 text. For example, the bytes 1, 2, 3 give
                        ' "AQID".
                        text = System.Convert.ToBase64String(CType(m_Value, [Byte]()))
                        RetVal = enumPWDatatype.PWByteArray
                    Case GetType(Int32)
                        text = m_Value.ToString
                        RetVal = enumPWDatatype.PWInt32
                    Case GetType(Int64)
                        text = m_Value.ToString
                        RetVal = enumPWDatatype.PWInt64
                    Case GetType(Boolean)
                        text = TypeDescriptor.GetConverter(m_Value.GetType).ConvertToInvariantString(Value)
                        RetVal = enumPWDatatype.PWBoolean
                    Case GetType(Drawing.Icon)
                        ' Icons and bitmaps are binary-serialized into memory and stored as Base64
                        ' text. SetData reverses this through ImageTypeBinder.
                        Dim serStr As New System.IO.MemoryStream()
                        Dim serFormat As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        serFormat.Serialize(serStr, m_Value)
                        text = System.Convert.ToBase64String(serStr.ToArray)
                        RetVal = enumPWDatatype.PWIcon
                    Case GetType(Drawing.Bitmap)
                        Dim serStr As New System.IO.MemoryStream()
                        Dim serFormat As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        serFormat.Serialize(serStr, m_Value)
                        text = System.Convert.ToBase64String(serStr.ToArray)
                        RetVal = enumPWDatatype.PWBitmap
                    Case Else
                        Throw New Exceptions.QuaneVelException("Serialize: Unsupported datatype " & m_Value.GetType.ToString)
                End Select
            End If
            ' Reaching this line means the current value has been handed out as text, so the node
            ' no longer counts as changed.
            m_Changed = False

            Return RetVal
        End Function

        ''' <summary>
        ''' this function should be called only fro read action
        ''' </summary>
        Friend Sub SetData(ByRef text As String, datatype As Nullable(Of enumPWDatatype))
            If datatype Is Nothing Then
                m_Value = Nothing
            Else
                Select Case datatype
                    Case enumPWDatatype.PWString
                        m_Value = text
                    Case enumPWDatatype.PWDate
                        ' Reads the invariant form written by GetData. A malformed string throws
                        ' from the converter and leaves the previous value in place.
                        m_Value = TypeDescriptor.GetConverter(GetType(DateTime)).ConvertFromInvariantString(text)
                    Case enumPWDatatype.PWByteArray
                        m_Value = System.Convert.FromBase64String(text)
                    Case enumPWDatatype.PWInt32
                        ' Parsing with Convert, so for example "-5" gives the Int32 -5.
                        m_Value = System.Convert.ToInt32(text)
                    Case enumPWDatatype.PWInt64
                        m_Value = System.Convert.ToInt64(text)
                    Case enumPWDatatype.PWBoolean
                        m_Value = TypeDescriptor.GetConverter(GetType(Boolean)).ConvertFromInvariantString(text)
                    Case enumPWDatatype.PWIcon
                        Dim serStr As New System.IO.MemoryStream(System.Convert.FromBase64String(text))
                        Dim serFormat As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        ' The binder accepts only the Icon, Bitmap and Size type names. Any other
                        ' type named in the stream throws a SerializationException.
                        serFormat.Binder = New ImageTypeBinder()
                        m_Value = CType(serFormat.Deserialize(serStr), Drawing.Icon)
                    Case enumPWDatatype.PWBitmap
                        Dim serStr As New System.IO.MemoryStream(System.Convert.FromBase64String(text))
                        Dim serFormat As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
                        serFormat.Binder = New ImageTypeBinder()
                        m_Value = CType(serFormat.Deserialize(serStr), Drawing.Bitmap)
                    Case Else
                        Throw New Exceptions.QuaneVelException("Deserialize: Unsupported datatype " & datatype.ToString)
                End Select
            End If
            m_Changed = False
        End Sub

        ''' <summary>
        ''' Clears value, change flag and database link, then disposes and drops loaded children.
        ''' Because m_Items goes back to Nothing, the next access starts with an empty local
        ''' dictionary, since the database link is already gone.
        ''' </summary>
        Friend Sub ResetData()
            m_Value = Nothing
            m_Changed = False
            m_PWDatabase = Nothing
            If m_Items IsNot Nothing Then
                SyncLock Me
                    For Each item In m_Items.Values
                        item.Dispose()
                    Next

                    m_Items.Clear()
                    m_Items = Nothing
                End SyncLock
            End If
        End Sub

        ''' <summary>
        ''' Unlike ResetData, this detaches the database recursively but keeps values and loaded
        ''' children. Children that were never loaded will afterwards start empty instead of being
        ''' fetched.
        ''' </summary>
        Friend Sub ResetDataObject()
            m_PWDatabase = Nothing
            If m_Items IsNot Nothing Then
                For Each item In m_Items.Values
                    item.ResetDataObject()
                Next
            End If
        End Sub

        ''' <summary>
        ''' Loads the whole subtree depth-first. After it returns, every descendant's dictionary is
        ''' filled, so later access does not reach the database.
        ''' </summary>
        Friend Sub LoadAllData()
            InitializeSubItems()
            For Each item In m_Items.Values
                LoadAllData(item)
            Next

        End Sub

        Private Sub LoadAllData(item As clsPersistentDataItem)
            item.InitializeSubItems()
            ' Reading Items runs InitializeSubItems on each child again; this is harmless because
            ' loading happens only once.
            For Each subitem As clsPersistentDataItem In item.Items
                LoadAllData(subitem)
            Next
        End Sub

#Region "IQuaneVelPersistentDataItem Interface"

        Public Property ParentId As String Implements IQuaneVelPersistentDataItem.ParentId
            Get
                Return m_ParentId
            End Get
            Set(value As String)
                m_ParentId = value
            End Set
        End Property

        Public ReadOnly Property ObjectType As QuaneVelEnumObjectTyp Implements IQuaneVelPersistentDataItem.ObjectType
            Get
                Return m_ObjectType
            End Get
        End Property

        Public ReadOnly Property PWDOId As String Implements IQuaneVelPersistentDataItem.PWDOId
            Get
                Return m_PWDOId
            End Get
        End Property

        Public Property SortPos As Integer Implements IQuaneVelPersistentDataItem.SortPos
            Get
                Return m_SortPos
            End Get
            Set(value As Integer)
                m_SortPos = value
            End Set
        End Property

        ''' <summary>
        ''' An existing child with that name is returned unchanged and initialvalue is ignored. A
        ''' new child is a local Setting with sort position 0, no database, and this node's Name as
        ''' its ParentId. initialvalue is stored without the DatatypeSupported check.
        ''' </summary>
        Public Function AddItem(name As String, initialvalue As Object) As IQuaneVelPersistentDataItem Implements IQuaneVelPersistentDataItem.AddItem
            Dim RetVal As clsPersistentDataItem = Nothing

            InitializeSubItems()
            SyncLock m_Items
                If m_Items.ContainsKey(name) Then
                    RetVal = m_Items.Item(name)
                Else
                    RetVal = New clsPersistentDataItem(name, initialvalue, m_Name, QuaneVelEnumObjectTyp.Setting, 0, "", Nothing)
                    m_Items.Add(name, RetVal)
                End If
            End SyncLock
            Return RetVal
        End Function

        Private ReadOnly Property Changed As Boolean Implements Interfaces.IQuaneVelPersistentDataItem.Changed
            Get
                Return m_Changed
            End Get
        End Property

        ''' <summary>
        ''' Raised only by the Value setter, after a new value has been stored.
        ''' </summary>
        Private Event ChangedEvent As EventHandler(Of QuaneVelEventBaseArgs) Implements Interfaces.IQuaneVelPersistentDataItem.ChangedEvent

        Public Function Clone() As IQuaneVelPersistentDataItem Implements Interfaces.IQuaneVelPersistentDataItem.Clone
            Return New clsPersistentDataItem(Me)
        End Function

        ''' <summary>
        ''' Returns Nothing when no child has that name.
        ''' </summary>
        Friend Function GetItem(name As String) As IQuaneVelPersistentDataItem Implements Interfaces.IQuaneVelPersistentDataItem.GetItem
            Dim RetVal As IQuaneVelPersistentDataItem = Nothing

            InitializeSubItems()
            SyncLock m_Items
                If m_Items.ContainsKey(name) = True Then
                    RetVal = m_Items.Item(name)
                End If
            End SyncLock
            Return RetVal
        End Function


        ''' <summary>
        ''' Snapshot taken under the lock: later additions or removals do not show in the returned
        ''' collection. Order follows the dictionary's enumeration, not SortPos.
        ''' </summary>
        Friend ReadOnly Property Items As ObjectModel.ReadOnlyCollection(Of IQuaneVelPersistentDataItem) Implements Interfaces.IQuaneVelPersistentDataItem.Items
            Get
                Dim RetVal As List(Of IQuaneVelPersistentDataItem) = Nothing

                InitializeSubItems()
                If m_Items IsNot Nothing Then
                    SyncLock m_Items
                        RetVal = New List(Of IQuaneVelPersistentDataItem)
                        For Each itm In m_Items.Values
                            RetVal.Add(itm)
                        Next
                    End SyncLock
                End If
                Return RetVal.AsReadOnly
            End Get
        End Property

        Friend ReadOnly Property Name As String Implements Interfaces.IQuaneVelPersistentDataItem.Name
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>
        ''' Removes the child only from the in-memory dictionary. Returns False when the name is
        ''' absent.
        ''' </summary>
        Private Function RemoveItem(name As String) As Boolean Implements Interfaces.IQuaneVelPersistentDataItem.RemoveItem
            Dim RetVal = False

            InitializeSubItems()
            SyncLock m_Items
                If m_Items.ContainsKey(name) Then
                    m_Items.Remove(name)
                    RetVal = True
                End If
            End SyncLock
            Return RetVal
        End Function

        Friend Property Value As Object Implements Interfaces.IQuaneVelPersistentDataItem.Value
            Get
                Return m_Value
            End Get
            Set(value As Object)
                ' Assigning a value that Object.Equals treats as equal does nothing: no check, no
                ' flag, no event. For example, setting Int32 5 over Int32 5 is a no-op, but
                ' setting Int64 5 over it stores the new value and flags the change.
                If Not Object.Equals(m_Value, value) Then
                    If Not DatatypeSupported(value) Then
                        Throw New Exception("Datatype " & value.GetType.ToString & " not supported by QuaneVel database.")
                    End If
                    m_Value = value
                    m_Changed = True
                    RaiseEvent ChangedEvent(Me, New QuaneVelEventBaseArgs)
                End If
            End Set
        End Property

#End Region

        Private NotInheritable Class ImageTypeBinder
            Inherits Runtime.Serialization.SerializationBinder
            ''' <summary>
            ''' The assembly name is ignored. Only the type name decides, and unlisted names throw
            ''' rather than return Nothing.
            ''' </summary>
            Public Overrides Function BindToType(assemblyName As String, typeName As String) As Type
                Select Case typeName
                    Case "System.Drawing.Icon"
                        Return GetType(Drawing.Icon)
                    Case "System.Drawing.Bitmap"
                        Return GetType(Drawing.Bitmap)
                    Case "System.Drawing.Size"
                        Return GetType(Drawing.Size)
                End Select
                Throw New Runtime.Serialization.SerializationException("Unexpected type " & typeName)
            End Function
        End Class

    End Class
End Namespace
