' Loads a project database file into the in-memory database and recreates its project and plant
' nodes. OpenProjectDatabase opens the file, attaches it to PWDB and loads the root nodes. It then
' lists the Project and Plant items and passes them one at a time to LoadProjectNode and
' LoadPlantNode, loading every project item before any plant item. Both loaders create a node's
' parent first when that parent is still in the pending list, by recursing on it. Progress is
' reported through OnProgress, and a False return from it or any failure stops the load and rolls
' back the listed items.
Imports PWDB.Classes.Data
Imports PWID
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5

Imports System.Text
Imports PWUtil5.Receipts
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Classes

Namespace Classes
  Friend Class clsLoadProjectPW5
    Inherits clsLoadProject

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
    ''' Returns True only when every step succeeded; on False the ByRef exception holds the cause
    ''' when one was caught or reported. loadedNodes is declared outside the Try so the rollback
    ''' after it sees every item listed so far.
    ''' </summary>
    Protected Overrides Function OpenProjectDatabase(filename As String, ByRef exception As Exception) As Boolean
      Dim result As Boolean = False
      Dim loadedNodes As New List(Of clsPersistentDataItem)

      Try
        Dim projectDb As clsPWDatabase = Nothing
        Dim lstProjectNodes As List(Of clsPersistentDataItem) = Nothing
        Dim lstPlantNodes As List(Of clsPersistentDataItem) = Nothing
        Dim pnode As clsPersistentDataItem = Nothing
        Dim strTitle = MainLanguage.GetString( _
          "clsLoadProject", "ProjectLoadNode", "Lade Knoten")
        Dim strValidateMsg As String = MainLanguage.GetString( _
         "clsLoadProject", "ProjectValidateFile", "Überprüfe Projektdatei")


        ' Progress climbs from 1 by one point per opening step and is then raised to 10 before
        ' nodes are created; the node loops spread the rest over 10 to 100.
        Dim fPercent As Single = 1
        '------------------------------------------
        ' Öffne die Datenbank (und teste auf korrekten Inhalt)
        '------------------------------------------
        Try
          projectDb = New clsPWDatabase(filename, False)
          result = True
        Catch ex As Exception
          exception = ex
          result = False
        End Try

        If result Then
          fPercent += 1
          result = OnProgress(fPercent, strValidateMsg, exception)
        End If

        If result Then
          ' Attached before the root nodes and item lists are loaded, which both receive Me.PWDB.
          Me.PWDB.SetPWDatabase(projectDb)
          fPercent += 1
          result = OnProgress(fPercent, strTitle, exception)
        End If

        '------------------------------------------
        ' Auflisten der Projektknoten
        '------------------------------------------
        If result Then
          Try
            projectDb.LoadRootNodes(Me.PWDB)
          Catch ex As Exception
            exception = ex
            result = False
          End Try
          If fPercent < 10 Then
            fPercent += 1
          End If
          If result Then
            result = OnProgress(fPercent, strTitle, exception)
          End If
        End If

        If result Then
          If fPercent < 10 Then
            fPercent = 10
            result = OnProgress(fPercent, strTitle, exception)
          End If
        End If

        If result Then
          ' LoadNodes can report a problem through the ByRef exception, which is checked only
          ' after its items are recorded in loadedNodes, so even a failed listing is rolled back.
          ' Items already recorded are not added twice.
          lstProjectNodes = projectDb.LoadNodes(Me.PWDB, QuaneVelEnumObjectTyp.Project, exception)
          For Each pnode In lstProjectNodes
            If Not loadedNodes.Contains(pnode) Then
              loadedNodes.Add(pnode)
            End If
          Next
          If Not exception Is Nothing Then
            result = False
          End If
        End If

        If result Then
          lstPlantNodes = projectDb.LoadNodes(Me.PWDB, QuaneVelEnumObjectTyp.Plant, exception)
          For Each pnode In lstPlantNodes
            If Not loadedNodes.Contains(pnode) Then
              loadedNodes.Add(pnode)
            End If
          Next
          If Not exception Is Nothing Then
            result = False
          End If
        End If

        If result Then
          Dim dbNode As clsPersistentDataItem = Nothing
          Dim nIndex As Integer = 0
          ' Fixed before either list shrinks. Example: 3 project and 1 plant item give 4, so the
          ' first node reports 10 + 90 * 1 / 4 = 32.5 and the fourth 100. Parents loaded by
          ' recursion leave the lists without raising nIndex, so the last report can stay below
          ' 100. Empty lists give 0, but then no loop body runs.
          Dim fRemaining As Single = lstProjectNodes.Count + lstPlantNodes.Count
          '------------------------------------------
          ' Lade alle Projektknoten
          '------------------------------------------
          Do While lstProjectNodes.Count > 0
            nIndex += 1
            fPercent = CSng(10 + 90.0 * nIndex / fRemaining)
            result = OnProgress(fPercent, strTitle, exception)
            If Not result Then
              Exit Do
            End If
            ' The item leaves the pending list before it is loaded, so the recursive parent search
            ' cannot pick the same item again.
            dbNode = lstProjectNodes(0)
            lstProjectNodes.RemoveAt(0)
            Try
              result = LoadProjectNode(dbNode, lstProjectNodes, exception)
              If Not result Then
                Exit Do
              End If
            Catch ex As Exception
              exception = ex
              result = False
              Exit Do
            End Try
          Loop

          ' Plant items start only when every project item loaded, and share nIndex so progress
          ' continues from where project loading stopped.
          If result Then
            '------------------------------------------
            ' Lade alle Messstellenknoten
            '------------------------------------------
            Do While lstPlantNodes.Count > 0
              nIndex += 1
              fPercent = CSng(10 + 90.0 * nIndex / fRemaining)
              result = OnProgress(fPercent, strTitle, exception)
              If Not result Then
                Exit Do
              End If
              dbNode = lstPlantNodes(0)
              lstPlantNodes.RemoveAt(0)
              Try
                result = LoadPlantNode(dbNode, lstPlantNodes, exception)
                If Not result Then
                  Exit Do
                End If
              Catch ex As Exception
                exception = ex
                result = False
                Exit Do
              End Try
            Loop
          End If

        End If
      Catch ex As Exception
        exception = ex
        result = False
      End Try

      ' Each listed item, whether created or not, is removed from PWDB by Name before the
      ' persistent data is reset. This applies to any failure, including a False from OnProgress.
      If Not result Then
        'remove all loaded nodes and reset database
        For Each loadedNode As clsPersistentDataItem In loadedNodes
          Me.PWDB.RemovePersistentObject(loadedNode.Name)
        Next
        Me.PWDB.ResetPersistentData()
      End If


      Return result
    End Function

    ''' <summary>
    ''' Creates a plant node under its parent plant node. When the parent item is a Plant whose node
    ''' does not exist yet, the parent is taken out of PNodes and loaded first by recursion, so a
    ''' chain is built top-down. If that parent is not in PNodes, result stays False and this node
    ''' is skipped with exception unchanged. A parent that is missing or not a Plant leaves PNode as
    ''' Nothing, which is passed as the parent.
    ''' </summary>
    Private Function LoadPlantNode(dbnode As clsPersistentDataItem, PNodes As List(Of clsPersistentDataItem), ByRef exception As Exception) As Boolean
      Dim result As Boolean = False
      Dim dbparent As clsPersistentDataItem = Me.PWDB.GetPersistentObject(dbnode.ParentId)
      Dim PNode As IQuaneVelPlantNode = Nothing

      If Not dbparent Is Nothing Then
        If dbparent.ObjectType = QuaneVelEnumObjectTyp.Plant Then
          PNode = PWBO.Plant.GetPlantNode(dbparent.Name)
          If PNode Is Nothing Then
            Dim strLookingFor = dbparent.Name
            dbparent = Nothing
            For Each dbparent In PNodes
              If dbparent.Name = strLookingFor Then
                PNodes.Remove(dbparent)
                result = LoadPlantNode(dbparent, PNodes, exception)
                Exit For
              End If
            Next
            If result Then
              ' After Exit For, dbparent still holds the matched item, whose node was just
              ' created.
              PNode = PWBO.Plant.GetPlantNode(dbparent.Name)
            End If
          Else
            result = True
          End If
        Else
          result = True
        End If
      Else
        result = True
      End If

      If result Then

        ' The End call follows the Begin call at once, so this item is finished before the caller
        ' takes the next one. A Nothing handle is reported as an error.
        Dim aresult As IAsyncResult = PWBOInt.BeginCreatePlantNodeFromBlob(PNode, dbnode, Nothing, Nothing)
        If Not aresult Is Nothing Then
          Try
            Dim node As IQuaneVelPlantNode
            node = PWBOInt.EndCreatePlantNodeFromBlob(aresult)
            result = Not (node Is Nothing)
          Catch ex As Exception
            exception = ex
            result = False
          End Try
        Else
          exception = New QuaneVelException("Unexpected error BeginCreatePlantNodeFromBlob does not return a result")
          result = False
        End If
      End If

      Return result
    End Function

    ''' <summary>
    ''' Uses the same parent-first recursion as LoadPlantNode, limited to Project parents, but
    ''' clears the exception on entry, including on each recursive call. The node is created by the
    ''' device object whose Id equals the item's PWDOId.
    ''' </summary>
    Private Function LoadProjectNode(dbnode As clsPersistentDataItem, PNodes As List(Of clsPersistentDataItem), ByRef exception As Exception) As Boolean
      Dim result As Boolean = False
      Dim dbparent As clsPersistentDataItem = Me.PWDB.GetPersistentObject(dbnode.ParentId)
      Dim pnode As IQuaneVelProjectNode = Nothing

      exception = Nothing
      If Not dbparent Is Nothing AndAlso dbparent.ObjectType = QuaneVelEnumObjectTyp.Project Then
        pnode = PWBO.Project.GetProjectNode(dbparent.Name)
        If pnode Is Nothing Then
          Dim strLookingFor = dbparent.Name
          dbparent = Nothing
          For Each dbparent In PNodes
            If dbparent.Name = strLookingFor Then
              PNodes.Remove(dbparent)
              result = LoadProjectNode(dbparent, PNodes, exception)
              Exit For
            End If
          Next
          If result Then
            pnode = PWBO.Project.GetProjectNode(dbparent.Name)
          End If
        Else
          result = True
        End If
      Else
        result = True
      End If

      If result Then
        ' Reset so that an item whose PWDOId matches no device returns False with no exception,
        ' which stops OpenProjectDatabase and triggers its rollback.
        result = False
        Dim usedevice As IQuaneVelDeviceInt = Nothing
        For Each dev As IQuaneVelDeviceInt In PWBOInt.DeviceObjectCollection
          If dev.Id = dbnode.PWDOId Then
            usedevice = dev
            Exit For
          End If
        Next

        If Not usedevice Is Nothing Then
          Dim asyncRes As IAsyncResult
          Dim errormessage As String = ""
          Dim node As IQuaneVelProjectNode = Nothing

          asyncRes = usedevice.BeginCreateNodeFromBlob(pnode, dbnode, Nothing, Nothing)
          If Not asyncRes Is Nothing Then
            Try
              node = usedevice.EndCreateNodeFromBlob(asyncRes)
              result = Not (node Is Nothing)
            Catch ex As Exception
              exception = ex
              result = False
            End Try
          Else
            exception = New QuaneVelException("Unexpected error BeginCreateNodeFromBlob does not return a result")
            result = False
          End If

        End If

      End If

      Return result
    End Function

    Public Sub New(pwdb As IQuaneVelDatabase)
      MyBase.New(pwdb)
    End Sub

  End Class
End Namespace
