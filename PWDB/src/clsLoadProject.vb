' Imports a project file in XML form into the persistent data of the database object given to the
' constructor, reporting progress and honouring cancellation. The abstract base holds a cancel
' flag and a stored exception: LoadProject resets both and calls the subclass's
' OpenProjectDatabase, SetCancel sets them, and OnProgress forwards a message and returns False
' once cancelled. The subclass checks the file's creator id and version, collects the data-item
' nodes, and links each one to its parent and to the node two levels up. It then prepares a
' persistent item per node through a device found by id, creates project nodes from those items
' with parents before children, and on any failure removes the prepared items and resets
' persistent data.
Imports PWDB.Classes.Data
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5
Imports System.Xml

''' <summary>
''' Subclasses do the reading in OpenProjectDatabase, call OnProgress between steps, and stop as
''' soon as it returns False.
''' </summary>
Friend MustInherit Class clsLoadProject : Inherits clsPWBase
    ''' <summary>
    ''' Set only by SetCancel and cleared by LoadProject, so a cancel applies to the one load in
    ''' progress.
    ''' </summary>
    Private m_Cancel As Boolean
    ''' <summary>
    ''' Stays Nothing until SetCancel stores the user-cancel exception, which OnProgress then hands
    ''' back to the caller.
    ''' </summary>
    Private m_Exception As Exception = Nothing
    Private m_PWDB As clsPWDB = Nothing

    Protected MustOverride Function OpenProjectDatabase(ByVal filename As String, _
                                                        ByRef exception As Exception) As Boolean

    Public Sub New(ByVal pwdb As IQuaneVelDatabase)
        MyBase.New()
        m_PWDB = DirectCast(pwdb, clsPWDB)
    End Sub
    ''' <summary>
    ''' Returns False after SetCancel, and writes the stored exception into the caller's variable on
    ''' every call, which is Nothing when not cancelled.
    ''' </summary>
    Protected Function OnProgress(ByVal prg As Single, ByVal msg As String, ByRef exception As Exception) As Boolean
        ' Appends the rounded percentage: a prg of 42.6 gives the message followed by " (43%)". An
        ' empty message is passed on unchanged.
        If msg <> "" Then msg &= " (" & CInt(prg).ToString & "%)"
        m_PWDB.OnMessage(msg)
        exception = m_Exception
        Return Not m_Cancel
    End Function

    Protected ReadOnly Property PWDB() As clsPWDB
        Get
            Return m_PWDB
        End Get
    End Property
    ''' <summary>
    ''' Resetting the flag and exception first means a cancel from an earlier load does not abort
    ''' this one.
    ''' </summary>
    Friend Function LoadProject(ByVal name As String, ByRef exception As Exception) As Boolean
        m_Cancel = False
        m_Exception = Nothing
        Return OpenProjectDatabase(name, exception)
    End Function
    ''' <summary>
    ''' The next OnProgress call returns False, and the loader then returns False together with the
    ''' user-cancel exception.
    ''' </summary>
    Friend Sub SetCancel()
        m_Cancel = True
        m_Exception = New QuaneVelExceptionUserCancel
    End Sub
End Class
    Friend Class clsLoadProjectPW4 : Inherits clsLoadProject
        ''' <summary>
        ''' Element names that form the XML paths read from the project file.
        ''' </summary>
        Private Const CPROJ_HEAD As String = "QuaneVelProject"
        Private Const CPROJ_MAIN As String = "QuaneVel"
        Private Const CPROJ_VERSION As String = "Version"
        Private Const CPROJ_CREATORID As String = "CreatorId"
        Private Const CPROJ_NODES As String = "ProjectNodes"
        Private Const CPROJ_NODE As String = "ProjectNode"
        Private Const CPROJ_NODEID As String = "NodeId"
        Private Const CPROJ_NODETYPE As String = "NodeTypeId"
        Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
        Private Const CPROJ_PARENTNODE As String = "ParentNode"
        Private Const CPROJ_NODECAPTION As String = "NodeCaption"
        Private Const CPROJ_DATAELEMENT As String = "NodeData"
        Private Const CPROJ_DATAATTRIBUTE As String = "Data"

        ''' <summary>
        ''' A node whose parent id equals this value is treated as top-level, and its parent id is
        ''' cleared.
        ''' </summary>
        Private Const CDESCRIPTOR_ID_PWDO_FDT_PW4 As String = "{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}"

        Public Sub New(ByVal pwdb As IQuaneVelDatabase)
            MyBase.New(pwdb)
        End Sub

        ''' <summary>
        ''' Every step runs only while ok is True, so the first failure or cancel skips the rest,
        ''' and its exception is what the caller gets back.
        ''' </summary>
        Protected Overrides Function OpenProjectDatabase(ByVal filename As String, _
                                                         ByRef exception As Exception) As Boolean
            Dim ok As Boolean = False
            Dim loaded As New Dictionary(Of String, clsPersistentDataItem)

            Try
                Dim xml As New clsXml
                Dim loadedcol As New clsCollection
                Dim failedcol As New clsCollection
                Dim xe As XmlElement = Nothing
                Dim i As Integer
                Dim count As Integer
                Dim frac As Single
                Dim prg As Single
                Dim msg, tmsg As String
                Dim nd As IQuaneVelDeviceInt = Nothing
                Dim hasdevice As Boolean = False

                Dim cnd As String = CDESCRIPTOR_ID_PWDO_FDT_PW4
                msg = MainLanguage.GetString("clsLoadProject", "ProjectLoadNode", "Lade Knoten")
                tmsg = MainLanguage.GetString("clsLoadProject", "ProjectValidateFile", "Überprüfe Projektdatei")

                ' Picks the first device whose Id matches. With no match the file is rejected
                ' before it is loaded.
                For Each dev As IQuaneVelDeviceInt In PWBOInt.DeviceObjectCollection
                    If dev.Id = "{D9E8F758-745C-4729-B2A4-27BB838FA48D}" Then
                        nd = dev
                        hasdevice = True
                        Exit For
                    End If
                Next
                If hasdevice Then
                    prg = 1
                    Try
                        ' The resolver is cleared before Load, so the document is read with no
                        ' resolver set.
                        xml.XmlResolver = Nothing
                        xml.Load(filename)
                        ok = True
                    Catch ex As Exception
                        exception = ex
                        ok = False
                    End Try
                Else
                    exception = New QuaneVelException("Unexpected error: Invalid datafile")
                End If

                If ok Then
                    prg += 1
                    ok = OnProgress(prg, tmsg, exception)
                End If
                If ok Then
                    ' The CreatorId under QuaneVelProject/QuaneVel must equal this database's Id,
                    ' otherwise the file is rejected as coming from another creator.
                    Dim h As String = xml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_CREATORID)
                    ok = h = PWDB.Id
                    If Not ok Then exception = New QuaneVelException("Unexpected error: Invalid datafile creator")
                End If
                If ok Then
                    prg += 1
                    ok = OnProgress(prg, tmsg, exception)
                End If
                If ok Then
                    Dim h As String = xml.GetInformation(CPROJ_HEAD & "/" & CPROJ_MAIN & "/" & CPROJ_VERSION)
                    ' Only the exact string "3" passes, so "3.0" or an empty value gives the
                    ' invalid-version user message.
                    ok = h = "3"
                    If Not ok Then exception = New QuaneVelExceptionUserMessage(GetMessage(MSG_INV_PW4VERSION, ""))
                End If
                If ok Then
                    xe = xml.GetFirstElement(CPROJ_HEAD & "/" & CPROJ_NODES)
                    count = xe.ChildNodes.Count

                    ' Reserves two steps per child plus two more, one pass for scanning and one
                    ' for loading. With 9 children and prg at 3, frac is 97/20 = 4.85, and the
                    ' last step lands at 3 + 19 × 4.85 = 95.15, below 100.
                    Dim l As Long = (xe.ChildNodes.Count + 1) * 2
                    frac = (100 - prg) / l
                    prg += frac
                    ok = OnProgress(prg, msg, exception)
                End If
                If ok Then
                    Dim nodecol As New List(Of clsPW4NodeDesc)
                    Dim pwvdacol As New List(Of String)
                    Dim sync As IAsyncResult = Nothing

                    ' First pass: walks the child elements in order and records the data-item
                    ' nodes. Elements of any other node type only advance the progress.
                    xe = xml.GetFirstChildElement(xe)
                    i = 0
                    While Not xe Is Nothing
                        prg += frac
                        i += 1
                        ok = OnProgress(prg, msg, exception)
                        If Not ok Then Exit While

                        ' Val turns the NodeTypeId text into a number, so text that is missing or
                        ' not numeric gives 0 and the node is skipped unless that matches the
                        ' data-item type.
                        If Val(xml.GetInformation(CPROJ_NODETYPE, xe)) = QuaneVelEnumObjectTyp.iQuaneVelObjectTypDataItem Then
                            Dim nodeid, parentid, nodecaption As String

                            nodeid = xml.GetInformation(CPROJ_NODEID, xe)
                            parentid = xml.GetInformation(CPROJ_PARENTNODE, xe)
                            nodecaption = xml.GetInformation(CPROJ_NODECAPTION, xe)
                            If parentid = cnd Then parentid = ""

                            nodecol.Add(New clsPW4NodeDesc(xe, nodeid, parentid, nodecaption))
                            ' The ids of top-level nodes are collected for the final summary call
                            ' to the device.
                            If parentid = "" Then
                                pwvdacol.Add(nodeid)
                            End If
                        End If
                        xe = xml.GetNextElement(xe)
                    End While

                    ' For each node with a parent id, the first node with that id gets this node
                    ' in its ChildrenChannelList and gives its caption as this node's ChannelName.
                    ' A parent id with no matching node links nothing.
                    For Each pn As clsPW4NodeDesc In nodecol
                        If pn.ParentChannelNodeId <> "" Then
                            For Each cn As clsPW4NodeDesc In nodecol
                                If cn.NodeId = pn.ParentChannelNodeId Then
                                    cn.ChildrenChannelList.Add(pn.NodeId)
                                    pn.ChannelName = cn.NodeCaption
                                    Exit For
                                End If
                            Next
                        End If
                    Next

                    ' Second pass, one level further: for A → B → C, A.ChildrenList gets C and
                    ' C.ParentNodeId becomes A, so each node learns its grandchildren and its
                    ' grandparent.
                    For Each pn As clsPW4NodeDesc In nodecol
                        For Each pnc As String In pn.ChildrenChannelList
                            For Each cn As clsPW4NodeDesc In nodecol
                                If cn.NodeId = pnc Then
                                    For Each cnc As String In cn.ChildrenChannelList
                                        pn.ChildrenList.Add(cnc)
                                        For Each fn As clsPW4NodeDesc In nodecol
                                            If fn.NodeId = cnc Then fn.ParentNodeId = pn.NodeId
                                        Next
                                    Next
                                End If
                            Next
                        Next
                    Next

                    ' A node that fails here stops the import. PrepareDataNode has already
                    ' removed it, so it is not in loaded.
                    For Each node As clsPW4NodeDesc In nodecol
                        ok = PrepareDataNode(nd, xml, node, loaded)
                        If Not ok Then
                            exception = New QuaneVelException("Unexpected error: Node preparation failed")
                            Exit For
                        End If
                    Next

                    ' After every node is prepared, one more call passes no item and only the list
                    ' of top-level ids to the device.
                    If ok Then sync = nd.BeginCreatePersistentObjectFromPW4Data(Nothing, _
                                                                     "", "", "", "", _
                                                                     pwvdacol.AsReadOnly, _
                                                                     "", _
                                                                     Nothing, Nothing)
                    ' sync stays Nothing when preparation failed, so the ElseIf reports a missing
                    ' result only when ok was still True.
                    If Not sync Is Nothing Then
                        Try
                            ok = nd.EndCreatePersistentObjectFromPW4Data(sync)
                        Catch ex As Exception
                            exception = ex
                            ok = False
                        End Try
                    ElseIf ok Then
                        exception = New QuaneVelException("Unexpected error BeginCreatePersistentObjectFromPW4Data does not return a result")
                        ok = False
                    End If

                    ' Creates the project nodes. Progress and i keep counting from the first pass,
                    ' and one failed or cancelled item ends the loop.
                    If ok Then
                        For Each item As clsPersistentDataItem In loaded.Values
                            prg += frac
                            i += 1
                            ok = OnProgress(prg, msg, exception)
                            If Not ok Then Exit For

                            ok = LoadDataNode(nd, item, loaded, loadedcol, failedcol, exception)
                            If Not ok Then
                                Exit For
                            End If
                        Next
                    End If
                End If

            Catch cex As Exception
                exception = cex
                ok = False
            End Try

            ' Rollback: each item prepared so far is removed by its Name, then the persistent data
            ' is reset.
            If Not ok Then
                For Each d As clsPersistentDataItem In loaded.Values
                    PWDB.RemovePersistentObject(d.Name)
                Next
                PWDB.ResetPersistentData()
            End If

            Return ok
        End Function

        ''' <summary>
        ''' Creates or reuses the persistent item for one node and asks the device to fill it from
        ''' the node's XML data and tree links. It returns True only when the device reports
        ''' success.
        ''' </summary>
        Private Function PrepareDataNode(ByVal pwdoint As IQuaneVelDeviceInt, _
                                         ByVal xml As clsXml, _
                                         ByVal node As clsPW4NodeDesc, _
                                         ByVal persistentcol As Dictionary(Of String, clsPersistentDataItem)) As Boolean
            Dim ok As Boolean = False
            Dim sync As IAsyncResult
            Dim xd As String
            Dim pnid As String
            Dim pi As clsPersistentDataItem

            ' Reads the Data text under the node's NodeData element, the same path that
            ' CPROJ_DATAELEMENT and CPROJ_DATAATTRIBUTE spell.
            xd = xml.GetInformation("NodeData/Data", node.NodeXmlElement)
            ' A top-level node gets the device's id as its parent, the same id used to find the
            ' device.
            If node.ParentChannelNodeId <> "" Then
                pnid = node.ParentChannelNodeId
            Else
                pnid = "{D9E8F758-745C-4729-B2A4-27BB838FA48D}"
            End If
            pi = PWDB.GetOrAddPersistentObject(node.NodeId, _
                                               pnid, _
                                               QuaneVelEnumObjectTyp.iQuaneVelObjectTypDataItem, _
                                               "{D9E8F758-745C-4729-B2A4-27BB838FA48D}", _
                                               Nothing, False, 0)

            sync = pwdoint.BeginCreatePersistentObjectFromPW4Data(pi, _
                                                                  node.NodeId, _
                                                                  node.ParentChannelNodeId, _
                                                                  node.ParentNodeId, _
                                                                  node.ChannelName, _
                                                                  node.ChildrenList.AsReadOnly, _
                                                                  xd, Nothing, Nothing)
            ' A Nothing result or an exception from the End call counts as failure. The exception
            ' is only logged, so the caller reports its own preparation-failed exception.
            If Not sync Is Nothing Then
                Try
                    ok = pwdoint.EndCreatePersistentObjectFromPW4Data(sync)
                Catch ex As Exception
                    PWDebug.ShowData(1, "CreatePersistentObjectFromPW4Data failed. Error: " & ex.Message)
                    ok = False
                End Try
            End If

            ' Dictionary.Add throws on a NodeId seen before, and the caller's outer Try catches it
            ' and rolls back. A failed item is removed at once, so it is never in the dictionary.
            If ok Then
                persistentcol.Add(node.NodeId, pi)
            Else
                PWDB.RemovePersistentObject(node.NodeId)
            End If

            Return ok
        End Function
        ''' <summary>
        ''' Creates the project node for one item after making sure its parent is created first,
        ''' recording each name in loadcol on success or failcol on failure.
        ''' </summary>
        Private Function LoadDataNode(ByVal pwdoint As IQuaneVelDeviceInt, _
                                      ByVal item As clsPersistentDataItem, _
                                      ByVal persistentcol As Dictionary(Of String, clsPersistentDataItem), _
                                      ByVal loadcol As clsCollection, _
                                      ByVal failcol As clsCollection, _
                                      ByRef exception As Exception) As Boolean
            Dim ok As Boolean = False
            ' An item already in loadcol returns True at once. This keeps an item from being
            ' created twice when it was first reached as a parent through recursion and is then
            ' reached again by the loop.
            ok = CBool(loadcol.Item(item.Name, False))
            If ok Then Return ok

            If Not ok Then
                ' The parent check runs only when the parent is another data item and not empty or
                ' the device id. Those two cases go on to creation directly.
                If item.ParentId <> "" And item.ParentId <> "{D9E8F758-745C-4729-B2A4-27BB838FA48D}" Then
                    ' A parent already in failcol blocks the item. The item is then put in failcol
                    ' under its own name and no node is created.
                    ok = CBool(Not failcol.Item(item.ParentId, False))
                    If ok Then
                        If Not loadcol.Item(item.ParentId, False) Then
                            ' Recursion creates the parent before the child whatever the
                            ' dictionary's order. A parent id that is not in persistentcol leaves
                            ' ok True, so the item is still created.
                            If persistentcol.ContainsKey(item.ParentId) Then
                                ok = LoadDataNode(pwdoint, persistentcol(item.ParentId), persistentcol, loadcol, failcol, exception)
                            End If
                        End If
                    End If
                Else
                    ok = True
                End If
            End If

            If ok Then
                Dim sync As IAsyncResult
                Dim pa As IQuaneVelProjectNode

                ' Its parent project node is looked up by the item's ParentId, which is why the
                ' recursion above must finish first.
                pa = PWBO.Project.GetProjectNode(item.ParentId)
                ok = False
                sync = pwdoint.BeginCreateNodeFromBlob(pa, item, Nothing, Nothing)
                If Not sync Is Nothing Then
                    Try
                        ' The creation counts as successful only when the End call returns a node.
                        ' An exception is kept for the caller.
                        ok = Not (pwdoint.EndCreateNodeFromBlob(sync) Is Nothing)
                    Catch ex As Exception
                        ok = False
                        exception = ex
                    End Try
                End If

                ' A failed creation is recorded under the item's Value when it is a non-empty
                ' string, otherwise under its Name.
                If Not ok Then
                    Dim t As String = ""
                    If Not item Is Nothing Then
                        t = TryCast(item.Value, String)
                    End If
                    If String.IsNullOrEmpty(t) Then t = item.Name
                    failcol.Add(True, t)
                Else
                    loadcol.Add(True, item.Name)
                End If
            Else
                failcol.Add(True, item.Name)
            End If
            Return ok
        End Function
    End Class
