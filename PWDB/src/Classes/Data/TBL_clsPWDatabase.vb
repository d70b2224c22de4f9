' Opens a SQLite database file that holds a header table and a DATANODE table of tree nodes, and
' turns node rows into persistent data items. The constructor checks the file (it must exist
' unless a new one is wanted, and a lock is retried for two seconds). It then opens the
' connection, loads both tables into memory through clsTable, and either creates the header and
' root rows or finds the existing ones. clsTable keeps an in-memory DataSet copy and one DataView
' that every lookup re-sorts. It writes pending changes back through its adapter after each insert
' or update. Saves go through a row cache keyed by NODEID and PARENTNODEID, and loads read the
' in-memory view; Dispose releases the tables before the connection.
Imports PWID
Imports PWID.Enumerations
Imports PWUtil5
Imports PWUtil5.Resources
Imports System.IO
Imports System.Data.SQLite
Imports System.Windows.Forms

Namespace Classes.Data

    Friend Class clsPWDatabase
        Inherits clsBase


        ''' <summary>
        ''' Written into every new database and compared with the stored DATABASEVERSION on open to
        ''' decide whether rows can be read in SORTPOS order.
        ''' </summary>
        Private Const cMAXDBVERSION As Long = 51
        ''' <summary>
        ''' Shared by all instances: it is read from the registry by the first open that finds it
        ''' empty and then reused for every later connection string in the process. The default
        ''' turns off synchronous writes and journaling.
        ''' </summary>
        Private Shared m_ConnectionPragma As String = ""
        Public Shared ReadOnly DatabaseTemplate As String = "template.sqlite"

        ''' <summary>
        ''' The path actually used for the connection, which may differ from the constructor
        ''' argument by one leading backslash.
        ''' </summary>
        Private m_Filename As String = ""

        Private m_Db As SQLiteConnection = Nothing
        Private m_PWTable As clsTable = Nothing
        ''' <summary>
        ''' Header row of the QUANEVEL table; UpdateChangeDate stamps and writes it.
        ''' </summary>
        Private m_PWRow As DataRow = Nothing
        Private m_DataTable As clsTable = Nothing
        ''' <summary>
        ''' Fixed at open time; it decides both the DATANODE query and how LoadNodes orders rows.
        ''' </summary>
        Private m_SortPosSupported As Boolean
        ''' <summary>
        ''' Cache of DATANODE rows already located or inserted, so repeated saves of the same node
        ''' skip the table search.
        ''' </summary>
        Private m_DataRows As Dictionary(Of String, DataRow) = Nothing

        ''' <summary>
        ''' Serializes Dispose so the tables and connection are released only once, even if two
        ''' threads dispose together.
        ''' </summary>
        Private m_LockObject As New Object

        Public Sub New(ByVal filename As String, ByVal newflag As Boolean)
            Dim e As Exception = Nothing
            Dim dr As DataRow

            ' With newflag set, a missing file is allowed, and SQLite creates it when the
            ' connection opens.
            If Not newflag AndAlso Not File.Exists(filename) Then
                e = New Exceptions.QuaneVelExceptionUserMessage(GetMessage(MSG_FILE_NOT_FOUND, filename))
            ElseIf clsFile.IsFileLocked(filename) Then
                Dim sw As New clsPerformanceTime
                PWDebug.ShowData(0, "Open Database: " & filename & " Lock detected starting 2 second retry loop")
                sw.SetStart()
                ' Polls every 100 ms until the lock clears or 2000 ms pass; the check after the
                ' loop decides, so a lock that clears right at the deadline still lets the open go
                ' ahead.
                Do
                    Threading.Thread.Sleep(100)
                    If Not clsFile.IsFileLocked(filename) Then
                        Exit Do
                    End If
                Loop While sw.TimeElapstMS < (2 * 1000)
                If clsFile.IsFileLocked(filename) Then
                    e = New Exceptions.QuaneVelExceptionUserMessage(GetMessage(MSG_FILE_LOCKED, filename))
                End If
            End If
            If e Is Nothing Then
                PWDebug.ShowData(0, "Open Database: " & filename)
            Else
                PWDebug.ShowData(0, "Open Database: " & filename & " Exception: " & e.Message)
            End If

            ' Errors are collected in e instead of thrown at once, so the cleanup below can run
            ' before the caller sees them.
            If e Is Nothing Then
                Try
                    ' Only the first instance that finds the shared value empty reads the
                    ' registry.
                    If m_ConnectionPragma = "" Then m_ConnectionPragma = clsRegistry.GetRegValue(QuaneVel.KeyMain, "PWDB", "", "SQLiteConnectionPragmas", "synchronous=OFF;journal mode=OFF")
                    m_Filename = filename
                    ' Example: \\server\share\db.sqlite becomes \\\server\share\db.sqlite before
                    ' it goes into the connection string.
                    If m_Filename.StartsWith("\\") Then m_Filename = "\" & m_Filename
                    m_DataRows = New Dictionary(Of String, DataRow)
                    m_Db = New SQLiteConnection("Data Source=""" & m_Filename & """;Mode=Share Exclusive;" & m_ConnectionPragma)
                    m_Db.Open()

                    ' Reads the whole QUANEVEL table into memory; later header changes go through
                    ' this copy.
                    m_PWTable = New clsTable(m_Db, "QUANEVEL")

                    If newflag Then
                        ' A new database gets a header row stamped with the creation time, the
                        ' running application's name and version, and the current schema version.
                        ' InsertRow writes it at once.
                        m_PWRow = m_PWTable.NewRow
                        m_PWRow("CREATIONDATE") = DateTime.Now
                        m_PWRow("CHANGEDATE") = DateTime.Now
                        m_PWRow("CREATORID") = Application.ProductName
                        m_PWRow("CREATORVERSION") = Application.ProductVersion
                        m_PWRow("DATABASEVERSION") = cMAXDBVERSION
                        m_PWTable.InsertRow(m_PWRow)
                        m_SortPosSupported = True
                    Else
                        ' Only the ParamArray overload takes a single argument, so this sorts by
                        ' CREATORID with no search values and returns the first row, or Nothing
                        ' when the table is empty.
                        m_PWRow = m_PWTable.FindFirstRow("CREATORID")
                        ' SORTPOS ordering is used only when the stored version equals
                        ' cMAXDBVERSION exactly; any other version loads in table order and
                        ' LoadNodes rebuilds parent-before-child order. The first QUANEVEL row
                        ' must exist and DATABASEVERSION must come back as Long.
                        m_SortPosSupported = (DirectCast(m_PWRow("DATABASEVERSION"), Long) = cMAXDBVERSION)
                    End If
                    If m_SortPosSupported Then
                        ' The table is filled in SORTPOS order, and LoadNodes keeps the order of
                        ' the rows it finds.
                        m_DataTable = New clsTable(m_Db, "DATANODE", "SELECT * FROM DATANODE ORDER BY SORTPOS ASC")
                    Else
                        m_DataTable = New clsTable(m_Db, "DATANODE")
                    End If
                    ' The root row names the root id as both NODEID and PARENTNODEID, which is why
                    ' LoadRootNodes has to skip it among the root's children.
                    If newflag Then
                        dr = m_DataTable.NewRow
                        dr("NODEID") = "QUANEVEL"
                        dr("PARENTNODEID") = "QUANEVEL"
                        dr("CREATIONDATE") = DateTime.Now
                        dr("CHANGEDATE") = DateTime.Now
                        m_DataTable.InsertRow(dr)
                    Else
                        ' Returns Nothing when the existing file has no such root row.
                        dr = m_DataTable.FindFirstRow("NODEID, PARENTNODEID", New Object() {"QUANEVEL", "QUANEVEL"})
                    End If
                    ' Cache key is NODEID & "_" & PARENTNODEID, the same format SaveDataItem
                    ' builds; the root row is stored as "QUANEVEL_QUANEVEL".
                    m_DataRows.Add(DirectCast(dr("NODEID"), String) & "_" & DirectCast(dr("PARENTNODEID"), String), dr)
                Catch ex As SQLiteException
                    ' Only SQLite errors are turned into a user message here; any other exception
                    ' leaves the constructor without passing through the Dispose below.
                    e = New Exceptions.QuaneVelExceptionUserMessage(GetMessage(MSG_OPEN_DATABASE, ex.Message))
                End Try
            End If

            ' On any collected error, the partly opened tables and connection are released before
            ' throwing, so the caller never receives an instance.
            If e IsNot Nothing Then
                Me.Dispose()
                Throw e
            End If

        End Sub

        ''' <summary>
        ''' The tables are disposed first because their adapters and commands use the connection,
        ''' which is closed last.
        ''' </summary>
        Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
            If disposing Then

                SyncLock m_LockObject

                    If m_PWTable IsNot Nothing Then
                        m_PWTable.Dispose()
                        m_PWTable = Nothing
                    End If

                    If m_DataTable IsNot Nothing Then
                        m_DataTable.Dispose()
                        m_DataTable = Nothing
                    End If

                    If m_Db IsNot Nothing Then
                        PWDebug.ShowData(0, "Close Database: " & m_Db.FileName)
                        m_Db.Close()
                        m_Db.Dispose()
                        ' Sometimes it seems that the an still existing object (or two) 
                        ' holds a reference to the files, so call the finalizers.
                        GC.Collect()
                        PWDebug.ShowData(0, "Close Database done")
                        m_Db = Nothing
                    End If

                End SyncLock

            End If
            ' The fields are cleared even when disposing is False, so the instance cannot be used
            ' after either kind of release.
            m_Db = Nothing
            m_PWRow = Nothing
            m_PWTable = Nothing
            m_DataTable = Nothing
            m_DataRows = Nothing

            Return MyBase.Dispose(disposing)
        End Function


        ''' <summary>
        ''' Adds a row after first pulling in its parent when that parent is among rows, so parents
        ''' precede children in sortedrows. Example: rows [B (parent A), A (parent QUANEVEL)] gives
        ''' A, B. LoadNodes relies on the dictionary values keeping this insertion order.
        ''' </summary>
        Private Sub AddSortedRow(ByVal sortedrows As Dictionary(Of String, DataRow), ByVal rows() As DataRowView, ByVal index As Integer)
            ' The recursion searches only forward from index + 1, because earlier rows have
            ' already been added. A parent whose NODEID is not among rows is not searched for, so
            ' the child is simply added in place.
            Dim dr As DataRow, nodeid As String
            dr = rows(index).Row
            nodeid = DirectCast(dr("NODEID"), String)
            If Not sortedrows.ContainsKey(nodeid) Then
                Dim parent As String
                parent = DirectCast(dr("PARENTNODEID"), String)
                ' The root and rows with no parent need no predecessor.
                If Not String.IsNullOrEmpty(parent) AndAlso parent <> "QUANEVEL" AndAlso Not sortedrows.ContainsKey(parent) Then
                    Dim d As DataRow
                    Dim n As String
                    ' Cycle example: A has parent B and B has parent A. Adding A looks ahead and
                    ' adds B first; B's own search finds nothing after it, so the result is B, A
                    ' and the recursion ends.
                    For i As Integer = index + 1 To rows.Length - 1
                        d = rows(i).Row
                        n = DirectCast(d("NODEID"), String)
                        If n = parent Then
                            AddSortedRow(sortedrows, rows, i)
                            Exit For
                        End If
                    Next
                End If
                sortedrows.Add(nodeid, dr)
            End If
        End Sub


        ''' <summary>
        ''' Builds an item from one DATANODE row. With pwdb given, the item comes from
        ''' GetOrAddPersistentObject, which may hand back an existing object. Without it, a
        ''' standalone item is created. In both cases the row's data is applied through SetData.
        ''' </summary>
        Private Function CreateDataItem(ByVal pwdb As clsPWDB, ByVal row As DataRow, ByVal validateparent As Boolean) As clsPersistentDataItem
            Dim dataitem As clsPersistentDataItem = Nothing
            Dim parentnodeid As String
            Dim nodeid As String
            Dim pwdoid As String
            Dim sortpos As Integer
            Dim dt As System.Nullable(Of enumPWDatatype)
            Dim data As String
            Dim obt As QuaneVelEnumObjectTyp

            nodeid = CStr(row("NODEID"))
            parentnodeid = CStr(row("PARENTNODEID"))
            pwdoid = ""
            ' A null PWDOID is passed on as an empty string.
            If row("PWDOID") Is DBNull.Value Then
                pwdoid = ""
            Else
                pwdoid = CStr(row("PWDOID"))
            End If
            sortpos = 0
            ' When SORTPOS ordering is not in use, or the column is null, the item gets position
            ' 0.
            If m_SortPosSupported AndAlso row("SORTPOS") IsNot DBNull.Value Then sortpos = CInt(row("SORTPOS"))
            Try
                ' Enum.Parse matches member names case-sensitively and also accepts numeric
                ' strings; any failure is rethrown naming the stored value.
                obt = DirectCast([Enum].Parse(GetType(QuaneVelEnumObjectTyp), CStr(row("NODETYPE"))), QuaneVelEnumObjectTyp)
            Catch ex As Exception
                Throw New Exceptions.QuaneVelException("Invalid node type " & CStr(row("NODETYPE")))
            End Try
            ' A null DATATYPE means the item carries no data, and both type and data are passed as
            ' Nothing.
            If row("DATATYPE") Is DBNull.Value Then
                dt = Nothing
                data = Nothing
            Else
                dt = CType(row("DATATYPE"), enumPWDatatype)
                data = CStr(row("DATA"))
            End If

            If pwdb IsNot Nothing Then
                dataitem = pwdb.GetOrAddPersistentObject(nodeid, parentnodeid, obt, pwdoid, Me, validateparent, sortpos)
            Else
                dataitem = New clsPersistentDataItem(nodeid, Nothing, parentnodeid, obt, sortpos, pwdoid, Me)
            End If
            ' Applied even to an object that already existed in pwdb, so the stored row overwrites
            ' its data.
            dataitem.SetData(data, dt)

            Return dataitem
        End Function

        ''' <summary>
        ''' Besides CHANGEDATE this also writes any other pending change of the QUANEVEL table.
        ''' </summary>
        Public Sub UpdateChangeDate()

            ' Each call moves CHANGEDATE to the current time, even if nothing else changed.
            m_PWRow("CHANGEDATE") = DateTime.Now
            m_PWTable.UpdateRow(m_PWRow)

        End Sub

        Public Sub RemoveRootNode(ByVal id As String)

        End Sub


        ''' <summary>
        ''' Finds the node's row in the cache, then in the table, and inserts a new row only if both
        ''' miss. NODETYPE, PWDOID and SORTPOS are set only when the row is created; later saves
        ''' change just CHANGEDATE, DATATYPE and DATA. The item's children are then saved
        ''' recursively, so parents are written before their children.
        ''' </summary>
        Public Sub SaveDataItem(ByVal dataitem As clsPersistentDataItem)
            Dim subitem As clsPersistentDataItem = Nothing
            Dim dr As DataRow = Nothing
            Dim data As String = ""
            Dim d As Nullable(Of enumPWDatatype) = Nothing

            Dim key As String
            ' The lock covers only the lookup and insert, so two callers cannot both add the same
            ' key; the field updates below run outside it.
            SyncLock (m_DataRows)
                ' Example: Name "A" with ParentId "B" gives the key "A_B".
                key = dataitem.Name & "_" & dataitem.ParentId
                If Not m_DataRows.TryGetValue(key, dr) Then
                    dr = m_DataTable.FindFirstRow("NODEID, PARENTNODEID", New Object() {dataitem.Name, dataitem.ParentId})
                    If dr Is Nothing Then
                        dr = m_DataTable.NewRow
                        dr("NODEID") = dataitem.Name
                        dr("PARENTNODEID") = dataitem.ParentId
                        dr("CREATIONDATE") = DateTime.Now
                        dr("NODETYPE") = dataitem.ObjectType
                        If Not String.IsNullOrEmpty(dataitem.PWDOId) Then dr("PWDOID") = dataitem.PWDOId
                        ' A SortPos of 0 or less leaves SORTPOS null, which CreateDataItem reads
                        ' back as 0.
                        If dataitem.SortPos > 0 Then dr("SORTPOS") = dataitem.SortPos
                        m_DataTable.InsertRow(dr)
                    End If
                    ' Rows found in the table are cached too, so the next save of this node skips
                    ' the view search.
                    m_DataRows.Add(key, dr)
                End If
            End SyncLock

            dr("CHANGEDATE") = DateTime.Now
            d = dataitem.GetData(data)
            ' Without a data type DATATYPE is stored as null, but DATA is still written with
            ' whatever GetData returned.
            If Not d.HasValue Then
                dr("DATATYPE") = DBNull.Value
            Else
                dr("DATATYPE") = d
            End If
            dr("DATA") = data
            ' Writes every pending change of the DATANODE table, not only this row.
            m_DataTable.UpdateRow(dr)

            ' Each child triggers its own adapter update, so saving a tree of n items makes at
            ' least n write passes.
            For Each subitem In dataitem.Items
                SaveDataItem(subitem)
            Next

        End Sub

        ''' <summary>
        ''' Returns the items directly under the root, skipping the root row itself. Contains stops
        ''' the same object from being added twice when pwdb returns an item it already holds.
        ''' </summary>
        Public Function LoadRootNodes(ByVal pwdb As clsPWDB) As List(Of clsPersistentDataItem)
            Dim result As New List(Of clsPersistentDataItem)
            Dim rows() As DataRowView = m_DataTable.FindRows("PARENTNODEID", "QUANEVEL")
            Dim dr As DataRow
            Dim crv As DataRowView
            Dim pdo As clsPersistentDataItem

            For Each crv In rows
                dr = crv.Row

                If DirectCast(dr("NODEID"), String) <> "QUANEVEL" Then
                    pdo = CreateDataItem(pwdb, dr, False)
                    If pdo IsNot Nothing AndAlso Not result.Contains(pdo) Then result.Add(pdo)
                End If

            Next

            Return result
        End Function

        ''' <summary>
        ''' Loads every node of one type. Errors do not propagate: they are returned through
        ''' exception, along with whatever was built before the failure.
        ''' </summary>
        Public Function LoadNodes(ByVal pwdb As clsPWDB, ByVal nodetype As QuaneVelEnumObjectTyp, ByRef exception As Exception) As List(Of clsPersistentDataItem)
            Dim result As New List(Of clsPersistentDataItem)
            Dim d As DataRow

            exception = Nothing
            Try
                ' The type is matched by its enum name, the same text CreateDataItem parses back;
                ' this re-sorts the shared view.
                Dim rows() As DataRowView = m_DataTable.FindRows("NODETYPE", nodetype.ToString)
                Dim sortedrows As New Dictionary(Of String, DataRow)
                If m_SortPosSupported Then
                    For i As Integer = 0 To rows.Length - 1
                        ' Two rows of this type with the same NODEID raise ArgumentException here,
                        ' before any item is built, so the caller gets an empty list plus the
                        ' exception.
                        sortedrows.Add(DirectCast(rows(i).Row("NODEID"), String), rows(i).Row)
                    Next
                Else
                    For i As Integer = 0 To rows.Length - 1
                        AddSortedRow(sortedrows, rows, i)
                    Next
                End If
                ' Dictionary values come back in insertion order, which carries either the SORTPOS
                ' order or the parent-first order into the result.
                For Each d In sortedrows.Values
                    result.Add(CreateDataItem(pwdb, d, False))
                Next

            Catch ex As Exception
                exception = ex
            End Try

            Return result
        End Function


        ''' <summary>
        ''' Items are built without pwdb, so they are standalone objects and not shared instances. A
        ''' row with an unparsable NODETYPE throws even if it is not a Setting.
        ''' </summary>
        Public Function LoadSubNodes(ByVal parentid As String) As Dictionary(Of String, clsPersistentDataItem)
            Dim result As New Dictionary(Of String, clsPersistentDataItem)
            Dim rows() As DataRowView = m_DataTable.FindRows("PARENTNODEID", parentid)
            Dim dr As DataRow
            Dim crv As DataRowView
            Dim obt As QuaneVelEnumObjectTyp
            Dim pdo As clsPersistentDataItem

            For Each crv In rows
                dr = crv.Row

                Try
                    obt = DirectCast([Enum].Parse(GetType(QuaneVelEnumObjectTyp), CStr(dr("NODETYPE"))), QuaneVelEnumObjectTyp)
                Catch ex As Exception
                    Throw New Exceptions.QuaneVelException("Invalid node type " & CStr(dr("NODETYPE")))
                End Try
                ' Only Setting children are returned, keyed by Name; two such children with the same
                ' name raise ArgumentException.
                If obt = QuaneVelEnumObjectTyp.Setting Then
                    pdo = CreateDataItem(Nothing, dr, True)
                    result.Add(pdo.Name, pdo)
                End If

            Next

            Return result
        End Function


        Public ReadOnly Property Filename() As String
            Get
                ' Returns the adjusted path, including the extra backslash added to UNC paths.
                Return m_Filename
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Keeps one in-memory copy of a table or query and writes changes back through a
    ''' SQLiteDataAdapter. The command builder creates the insert, update and delete statements from
    ''' the SELECT. All lookups share one DataView whose Sort each call replaces.
    ''' </summary>
    Friend Class clsTable
        Inherits clsBase

        Private m_Name As String = ""
        Private m_Tbl As DataTable = Nothing
        Private m_View As DataView = Nothing
        Private m_DataAdapter As SQLiteDataAdapter = Nothing
        Private m_Cmd As SQLiteCommand = Nothing
        Private m_DataSet As DataSet = Nothing
        ''' <summary>
        ''' The first autoincrement column, if any; the identity read-back is attached only when one
        ''' exists.
        ''' </summary>
        Private m_CounterCol As String = ""
        ''' <summary>
        ''' Set only while FetchDelete runs, so the row-updated handler does nothing during deletes.
        ''' </summary>
        Private m_DeleteFlag As Boolean = False


        Public Sub New(ByVal connection As SQLiteConnection, ByVal name As String)
            Me.New(connection, name, "")
        End Sub

        ''' <summary>
        ''' name is both the DataSet table name and the default SELECT target; with a custom query
        ''' it still labels the DataTable. FillSchema runs before Fill so keys and autoincrement
        ''' flags are known.
        ''' </summary>
        Public Sub New(ByVal connection As SQLiteConnection, ByVal name As String, ByVal sqlstr As String)
            Dim cmdb As SQLiteCommandBuilder

            m_DataSet = New DataSet
            If sqlstr = "" Then
                m_Cmd = New SQLiteCommand("SELECT * FROM " & name, connection)
            Else
                m_Cmd = New SQLiteCommand(sqlstr, connection)
            End If

            m_DataAdapter = New SQLiteDataAdapter(m_Cmd)
            cmdb = New SQLiteCommandBuilder(m_DataAdapter)

            ' Forces the builder to generate its commands now, so a table it cannot build commands
            ' for fails here and not on the first write.
            cmdb.GetUpdateCommand()
            m_DataAdapter.FillSchema(m_DataSet, SchemaType.Source, name)
            m_DataAdapter.Fill(m_DataSet, name)
            m_Tbl = m_DataSet.Tables(name)

            m_Name = name

            ' Caption equals the column name unless a caption was set, so it is used to index the
            ' row.
            For Each dc As DataColumn In m_Tbl.Columns
                If dc.AutoIncrement Then
                    m_CounterCol = dc.Caption
                    AddHandler m_DataAdapter.RowUpdated, AddressOf DataAdapter_OnRowUpdate
                    Exit For
                End If
            Next
            m_View = New DataView(m_Tbl)

        End Sub

        Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
            If disposing Then
                If m_DataAdapter IsNot Nothing AndAlso m_CounterCol <> "" Then
                    RemoveHandler m_DataAdapter.RowUpdated, AddressOf DataAdapter_OnRowUpdate
                End If
                If m_Cmd IsNot Nothing Then m_Cmd.Dispose()
                If m_DataAdapter IsNot Nothing Then m_DataAdapter.Dispose()
                If m_DataSet IsNot Nothing Then m_DataSet.Dispose()
            End If
            m_Tbl = Nothing
            m_DataAdapter = Nothing
            m_DataSet = Nothing
            Return MyBase.Dispose(disposing)
        End Function


        ''' <summary>
        ''' Runs after each row the adapter writes. When the counter column still holds 0, the new
        ''' id is read from the connection and stored in the row.
        ''' </summary>
        Private Sub DataAdapter_OnRowUpdate(ByVal sender As Object, ByVal e As System.Data.Common.RowUpdatedEventArgs)

            ' Temporary workaround: the data provider does not report the new autoincrement id, so it is read back after the insert
            ' The problem is that the last autoincrement id of the database table is set to 0 for all inserts in the database table.
            ' The result is that only one row is inserted in a table with autoincrement, so all other inserts are droped.
            If m_DeleteFlag Then Exit Sub
            If CInt(e.Row(m_CounterCol)) = 0 Then
                Using com As New SQLiteCommand("SELECT @@IDENTITY", CType(e.Command.Connection, SQLiteConnection))
                    e.Row(m_CounterCol) = com.ExecuteScalar
                    ' Marks the row unchanged so the id assigned here is not treated as a pending
                    ' edit on the next update.
                    e.Row.AcceptChanges()
                End Using
            End If

        End Sub

        Public ReadOnly Property DataTbl() As DataTable
            Get
                Return m_Tbl
            End Get
        End Property


        Public Function NewRow() As DataRow
            Return m_Tbl.NewRow
        End Function


        ''' <summary>
        ''' Sets the view's sort to colname and returns every matching row; the array is empty when
        ''' nothing matches.
        ''' </summary>
        Public Function FindRows(ByVal colname As String, ByVal search As Object) As DataRowView()
            Dim result As DataRowView() = Nothing

            m_View.Sort = colname
            result = m_View.FindRows(search)

            Return result
        End Function


        ''' <summary>
        ''' colnames is a comma-separated sort list, and the search values must follow the same
        ''' column order.
        ''' </summary>
        Public Function FindRows(ByVal colnames As String, ByVal ParamArray search As Object()) As DataRowView()
            Dim result As DataRowView() = Nothing

            m_View.Sort = colnames
            result = m_View.FindRows(search)

            Return result
        End Function


        ''' <summary>
        ''' DataView.Find returns -1 when nothing matches, which yields Nothing.
        ''' </summary>
        Public Function FindFirstRow(ByVal colname As String, ByVal search As Object) As DataRow
            Dim result As DataRow = Nothing
            Dim index As Integer = 0

            m_View.Sort = colname
            index = m_View.Find(search)
            If index >= 0 Then
                result = m_View.Item(index).Row
            End If

            Return result
        End Function


        ''' <summary>
        ''' With no search values, this returns the first row in the order of colnames, or Nothing
        ''' when the table is empty.
        ''' </summary>
        Public Function FindFirstRow(ByVal colnames As String, ByVal ParamArray search As Object()) As DataRow
            Dim result As DataRow = Nothing
            Dim index As Integer = 0

            m_View.Sort = colnames
            If search.Length > 0 Then
                index = m_View.Find(search)
                If index >= 0 Then
                    result = m_View.Item(index).Row
                End If
            Else
                If m_View.Count > 0 Then
                    result = m_View.Item(0).Row
                End If
            End If
            Return result
        End Function


        ''' <summary>
        ''' Only marks the row deleted; it reaches the database on the next adapter update.
        ''' </summary>
        Public Sub DeleteRow(ByVal row As DataRow)

            row.Delete()

        End Sub

        Public Sub FetchDelete()

            ' Temporary workaround
            ' The problems is that the last autoincrement id of the database table is set to 0 for all inserts in the database table.
            ' The result is that only one row is inserted in a table with autoincrement, so all other inserts are droped.
            m_DeleteFlag = True
            m_DataAdapter.Update(m_Tbl.DataSet, m_Name)
            m_DeleteFlag = False

        End Sub

        ''' <summary>
        ''' The row must come from this table's NewRow. Adding it and updating at once makes the
        ''' autoincrement handler fill in its id straight away.
        ''' </summary>
        Public Sub InsertRow(ByVal row As DataRow)
            m_Tbl.Rows.Add(row)
            Me.UpdateRow(row)
        End Sub


        ''' <summary>
        ''' Sends all pending inserts, updates and deletes of the table; the row argument does not
        ''' narrow the write.
        ''' </summary>
        Public Sub UpdateRow(ByVal row As DataRow)
            m_DataAdapter.Update(m_Tbl.DataSet, m_Name)
        End Sub

    End Class

End Namespace
