' Keeps the project's list of nodes and exposes the project operations as Begin/End pairs: add
' from catalogue or clipboard, exchange, move, remove, connect, disconnect, download, upload and
' trigger change. Each Begin method packs its arguments and an AsyncResult into an
' action-parameter object and hands it to AsyncResultFactory.StartAction. The matching Action
' method checks preconditions and raises a cancelable Valid event. It then leaves the work to the
' catalogue node's device object or to a helper class, and completes the AsyncResult with a node
' id, a Boolean or an exception. The node list, the pending-removal maps and the deferred-load
' list are touched only under SyncLock m_LockObject. Device-object and database events keep the
' list and the changed flags current. Add events are buffered only between StartProjectLoad and
' EndProjectLoad.
Option Strict On
Option Explicit On
Option Infer Off

Imports PWID
Imports System.Collections.ObjectModel
Imports PWUtil5
Imports PWID.Interfaces
Imports PWID.Classes
Imports PWID.Exceptions
imports PWID.Intern.Interfaces
Imports PWID.Enumerations
imports PWID.EventArgs

Public Class clsProject
  Inherits clsPWBase
  Implements PWID.Interfaces.IQuaneVelProject

  ''' <summary>
  ''' Nodes known to the project. Nodes enter only through DoOnAddProjectNodeCallback on success and
  ''' leave through NodeDestroyed. Dispose sets it to Nothing, after which Collection and
  ''' SortedCollection return empty lists.
  ''' </summary>
  Private m_ProjectCollection As List(Of IQuaneVelProjectNode) = Nothing
  Private m_ProjectName As String
  ''' <summary>
  ''' NodeDestroyed looks this up by node id to recover the invoke id that ActionRemoveProjectNode
  ''' stored for the removal request. A node destroyed without such a request gets "" as its invoke
  ''' id.
  ''' </summary>
  Private m_DelRefIdCol As clsCollection ' remember, which nodes are already marked as destroyed
  ''' <summary>
  ''' Backs the Changed property. Only SetChangeFlag writes it, and ChangedEvent fires only when the
  ''' value actually flips.
  ''' </summary>
  Private m_Changed As Boolean
  ''' <summary>
  ''' Set on successful add, move and remove and by the device-object events. Cleared when the
  ''' database reports an update without a bare unsaved project, or after a successful save.
  ''' </summary>
  Private m_ProjectChanged As Boolean
  ''' <summary>
  ''' Non-Nothing only between StartProjectLoad and EndProjectLoad. While set,
  ''' DoOnAddProjectNodeCallback queues its event args here instead of raising AddProjectNodeEvent.
  ''' </summary>
  Private m_ProjectLoadDeferredCallbackCol As List(Of QuaneVelEventActionProjectNodeArgs) = Nothing
  Private m_LockObject As New Object
  ''' <summary>
  ''' Pending remove requests, mapping invoke id to the AsyncResult to complete.
  ''' ActionRemoveProjectNode adds an entry and RemoveNodeHelper_Finished takes it out. Reusing an
  ''' invoke id that is still pending makes Add throw, and that second request completes with the
  ''' exception.
  ''' </summary>
  Private m_RemoveNodeList As New Dictionary(Of String, PWUtil5.AsyncResult(Of Boolean))

  ''' <summary>
  ''' Subscribes to the created, deleted and moved events of each device object present in
  ''' PWBOInt.DeviceObjectCollection at construction time, and to the database update and save
  ''' events. Dispose removes exactly these handlers.
  ''' </summary>
  Public Sub New()
    m_DelRefIdCol = New clsCollection
    m_ProjectCollection = New List(Of IQuaneVelProjectNode)

    m_Changed = False
    For Each deviceobject As IQuaneVelDeviceInt In PWBOInt.DeviceObjectCollection
      AddHandler deviceobject.CreatedNodeEvent, AddressOf DeviceObject_CreatedNodeEvent
      AddHandler deviceobject.DeletedNodeEvent, AddressOf DeviceObject_DeletedNodeEvent
      AddHandler deviceobject.MovedNodeEvent, AddressOf DeviceObject_MovedNodeEvent
    Next
    AddHandler PWDB.UpdatedEvent, AddressOf Database_UpdatedEvent
    AddHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
  End Sub

  ''' <summary>
  ''' When disposing, detaches every handler the constructor attached and returns True. If detaching
  ''' throws, the exception is logged, False is returned and the fields stay set. When not
  ''' disposing, no handlers are touched but the fields are still cleared.
  ''' </summary>
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    Dim result As Boolean = False

    If disposing Then
      Try
        If PWBOInt IsNot Nothing Then
          For Each deviceobject As IQuaneVelDeviceInt In PWBOInt.DeviceObjectCollection
            RemoveHandler deviceobject.CreatedNodeEvent, AddressOf DeviceObject_CreatedNodeEvent
            RemoveHandler deviceobject.DeletedNodeEvent, AddressOf DeviceObject_DeletedNodeEvent
            RemoveHandler deviceobject.MovedNodeEvent, AddressOf DeviceObject_MovedNodeEvent
          Next
        End If
        RemoveHandler PWDB.UpdatedEvent, AddressOf Database_UpdatedEvent
        RemoveHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
        result = True
      Catch ex As Exception
        PWDebug.ShowException(ex)
      End Try
    Else
      result = True
    End If
    ' Clearing the fields only on success leaves the object usable if detaching failed part way.
    If result Then
      m_ProjectCollection = Nothing
      m_DelRefIdCol = Nothing
    End If

    Return result
  End Function

#Region " events "
  ''' <summary>
  ''' The events are Private but subscribers reach them through the IQuaneVelProject members they
  ''' implement; only code in this class can raise them.
  ''' </summary>
  Private Event AddProjectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.AddProjectNodeEvent
  Private Event AddProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelBaseArgs) _
      Implements IQuaneVelProject.AddProjectNodeValidEvent
  Private Event ConnectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.ConnectNodeEvent
  Private Event ConnectProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelProjectNodeArgs) _
      Implements IQuaneVelProject.ConnectProjectNodeValidEvent
  Private Event DisconnectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.DisconnectNodeEvent
  Private Event DisconnectProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelProjectNodeArgs) _
      Implements IQuaneVelProject.DisconnectProjectNodeValidEvent
  Private Event DownloadNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.DownloadNodeEvent
  Private Event ExchangeProjectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.ExchangeProjectNodeEvent
  Private Event ExchangeProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelProjectNodeArgs) _
      Implements IQuaneVelProject.ExchangeProjectNodeValidEvent
  Private Event MoveProjectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionMoveProjectNodeArgs) _
      Implements IQuaneVelProject.MoveProjectNodeEvent
  Private Event MoveProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelProjectNodeArgs) _
      Implements IQuaneVelProject.MoveProjectNodeValidEvent
  Private Event RemoveProjectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.RemoveProjectNodeEvent
  Private Event RemoveProjectNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventCancelProjectNodeArgs) _
      Implements IQuaneVelProject.RemoveProjectNodeValidEvent
  Private Event SortProjectNodesEvent(ByVal sender As Object, ByVal e As PWID.EventArgs.QuaneVelEventActionProjectNodeArgs) _
      Implements PWID.Interfaces.IQuaneVelProject.SortProjectNodesEvent
  Private Event TriggerProjectChangeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs) _
      Implements IQuaneVelProject.TriggerProjectChangeEvent
  Private Event UploadNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs) _
      Implements IQuaneVelProject.UploadNodeEvent
  Private Event NameChangeEvent(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs) _
      Implements IQuaneVelProject.NameChangeEvent
  Private Event ChangedEvent(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs) _
      Implements IQuaneVelProject.ChangedEvent

  ''' <summary>
  ''' The single raise point for AddProjectNodeEvent, used both for immediate add reports and when
  ''' EndProjectLoad flushes the queued ones.
  ''' </summary>
  Protected Sub OnAddProjectNodeEvent(ByVal e As QuaneVelEventActionProjectNodeArgs)
    RaiseEvent AddProjectNodeEvent(Me, e)
  End Sub
#End Region

#Region " method "
  ''' <summary>
  ''' Replaces any list already present with a new empty one, so a second call before EndProjectLoad
  ''' drops the add events queued so far.
  ''' </summary>
  Friend Sub StartProjectLoad()
    SyncLock m_LockObject
      m_ProjectLoadDeferredCallbackCol = New List(Of QuaneVelEventActionProjectNodeArgs)
    End SyncLock
  End Sub

  ''' <summary>
  ''' Takes the queued list out under the lock and sets the field to Nothing, then raises the events
  ''' outside the lock. Handlers therefore do not run while the lock is held, and adds that arrive
  ''' during the flush are raised at once rather than queued. Without a preceding StartProjectLoad
  ''' it does nothing.
  ''' </summary>
  Friend Sub EndProjectLoad()
    Dim projectLoadeDeferredCallbackCol As List(Of QuaneVelEventActionProjectNodeArgs) = Nothing

    SyncLock m_LockObject
      If m_ProjectLoadDeferredCallbackCol IsNot Nothing Then
        projectLoadeDeferredCallbackCol = m_ProjectLoadDeferredCallbackCol
        m_ProjectLoadDeferredCallbackCol = Nothing
      End If
    End SyncLock
    If projectLoadeDeferredCallbackCol IsNot Nothing Then
      ' Queued events are raised in the order DoOnAddProjectNodeCallback added them.
      For Each projectnodeevnentargs As QuaneVelEventActionProjectNodeArgs In projectLoadeDeferredCallbackCol
        OnAddProjectNodeEvent(projectnodeevnentargs)
      Next
      projectLoadeDeferredCallbackCol = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Reports a node's destruction and takes it out of the project. The steps run in this order:
  ''' resolve the invoke id, raise RemoveProjectNodeEvent, detach the state handler, drop the node
  ''' from the list, then tell the plant. A Nothing node is ignored.
  ''' </summary>
  Friend Sub NodeDestroyed(ByVal node As IQuaneVelProjectNode)
    If node Is Nothing Then
      Return
    End If

    Dim projectnodeeventargs As QuaneVelEventActionProjectNodeArgs
    Dim invokeid As String

    SyncLock m_LockObject
      ' The "" default covers nodes deleted by a device object without a request from
      ' ActionRemoveProjectNode. The entry is removed so a later node with the same id is not
      ' linked to the old request.
      invokeid = CStr(m_DelRefIdCol.Item(node.Id, ""))
      If invokeid <> "" Then
        m_DelRefIdCol.Remove(node.Id)
      End If
    End SyncLock

    projectnodeeventargs = New QuaneVelEventActionProjectNodeArgs(invokeid, True, Nothing, node)
    ' Raised while the node is still in the list, so handlers can still find it through
    ' GetProjectNode.
    RaiseEvent RemoveProjectNodeEvent(Me, projectnodeeventargs)

    ' Undoes the AddHandler in DoOnAddProjectNodeCallback so a destroyed node no longer drives the
    ' changed flag.
    RemoveHandler node.ChangeStateEvent, AddressOf ProjectNode_ChangeState

    SyncLock m_LockObject
      m_ProjectCollection.Remove(node)
    End SyncLock

    ' The plant receives the same invoke id that went out with RemoveProjectNodeEvent.
    CType(PWBO.Plant, clsPlant).RemoveProjectNode(invokeid, node)
  End Sub

  ''' <summary>
  ''' Raises NameChangeEvent only when the name really changes. Because VB string comparison treats
  ''' Nothing and "" as equal, setting "" on a project whose name was never set raises nothing.
  ''' </summary>
  Friend WriteOnly Property ProjectName() As String
    Set(ByVal value As String)
      Dim eventArg As QuaneVelEventBaseArgs

      If m_ProjectName = value Then
        Return
      End If
      m_ProjectName = value
      eventArg = New QuaneVelEventBaseArgs
      RaiseEvent NameChangeEvent(Me, eventArg)
    End Set
  End Property

  ''' <summary>
  ''' Raises ChangedEvent only on a transition. For example, SetChangeFlag(True) while m_Changed is
  ''' already True returns at once.
  ''' </summary>
  Friend Sub SetChangeFlag(ByVal flag As Boolean)
    If flag = m_Changed Then
      Return
    End If
    m_Changed = flag
    RaiseEvent ChangedEvent(Me, New QuaneVelEventBaseArgs)
  End Sub

  ''' <summary>
  ''' Reads ChangeState on every node without using the values.
  ''' </summary>
  Friend Sub TriggerChange()
    Dim dummy As QuaneVelEnumNodeChangeState

    ' Iterates the snapshot from Collection, so nodes added or removed meanwhile do not break the
    ' enumeration.
    For Each prjnode As IQuaneVelProjectNode In Collection
      'just give the changed statemachine a chance to move/change
      dummy = prjnode.ChangeState
    Next
  End Sub

  ''' <summary>
  ''' Appends all descendants of clipboardnode, not the node itself, to clipcol. Each level's
  ''' children are added before the recursion into them, so every node comes after its parent. For
  ''' root R with children A and B, where A has child A1, the list becomes A, B, A1.
  ''' ActionAddProjectNodeFromClipboard relies on this parent-first order.
  ''' </summary>
  Private Sub AddToClipCol(ByVal clipcol As List(Of IQuaneVelClipboardNode), _
                           ByVal clipboardnode As IQuaneVelClipboardNode)
    Dim i As Integer

    For i = 0 To clipboardnode.Children.Count - 1
      clipcol.Add(clipboardnode.Children.Item(i))
    Next

    For i = 0 To clipboardnode.Children.Count - 1
      AddToClipCol(clipcol, clipboardnode.Children.Item(i))
    Next
  End Sub

  ''' <summary>
  ''' Decides whether a catalogue entry may sit under a parent. Under the root (Nothing) it must
  ''' require no protocols. Under a real parent, at least one of the parent catalogue object's
  ''' supported protocol ids must equal one of the entry's required protocol ids. For example, a
  ''' parent supporting P1 and P2 accepts an entry requiring P2. An entry that requires no protocols
  ''' is rejected under any real parent, because the inner loop never runs.
  ''' </summary>
  Private Function IsValidParent(ByVal catalognod As IQuaneVelCatalogueNode, _
                                 ByVal parentnod As IQuaneVelProjectNode) As Boolean
    Dim i, j As Integer
    Dim result As Boolean = False
    Dim RequiredProtocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
    Dim SupportedProtocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing

    If parentnod Is Nothing Then
      result = (catalognod.RequiredProtocols.Count = 0)
    Else
      RequiredProtocol = catalognod.RequiredProtocols
      SupportedProtocol = parentnod.CatalogueObject.SupportedProtocols

      result = False
      For i = 0 To SupportedProtocol.Count - 1
        For j = 0 To RequiredProtocol.Count - 1
          If SupportedProtocol.Item(i).Id = RequiredProtocol.Item(j).Id Then
            result = True
            Exit For
          End If
        Next
        If result Then
          Exit For
        End If
      Next
    End If
    Return result
  End Function

  ''' <summary>
  ''' Asks subscribers of ConnectProjectNodeValidEvent whether the connect may go ahead. All
  ''' handlers share one args object, so the Cancel value left by the last one decides, and any veto
  ''' makes the result False.
  ''' </summary>
  Friend Function ConnectNodeValid(ByVal invokeid As String, _
                                   ByVal node As IQuaneVelProjectNode) As Boolean
    Dim Result As Boolean = False
    Dim cancelargs As QuaneVelEventCancelProjectNodeArgs

    cancelargs = New QuaneVelEventCancelProjectNodeArgs(invokeid, node)
    RaiseEvent ConnectProjectNodeValidEvent(Me, cancelargs)
    Result = Not cancelargs.Cancel

    Return Result
  End Function

  ''' <summary>
  ''' Same veto pattern as ConnectNodeValid, for disconnects.
  ''' </summary>
  Friend Function DisconnectNodeValid(ByVal invokeid As String, _
                                      ByVal node As IQuaneVelProjectNode) As Boolean
    Dim Result As Boolean = False
    Dim cancelargs As QuaneVelEventCancelProjectNodeArgs

    cancelargs = New QuaneVelEventCancelProjectNodeArgs(invokeid, node)
    RaiseEvent DisconnectProjectNodeValidEvent(Me, cancelargs)
    Result = Not cancelargs.Cancel

    Return Result
  End Function

  ''' <summary>
  ''' Same veto pattern as ConnectNodeValid, for removals.
  ''' </summary>
  Friend Function RemoveProjectNodeValid(ByVal invokeid As String, _
                                         ByVal node As IQuaneVelProjectNode) As Boolean
    Dim Result As Boolean = False
    Dim cancelargs As QuaneVelEventCancelProjectNodeArgs

    cancelargs = New QuaneVelEventCancelProjectNodeArgs(invokeid, node)
    RaiseEvent RemoveProjectNodeValidEvent(Me, cancelargs)
    Result = Not cancelargs.Cancel

    Return Result
  End Function

  ''' <summary>
  ''' Reports the end of a connect as ConnectNodeEvent. CType throws if the descriptor is not an
  ''' IQuaneVelProjectNode, while Nothing passes through as a Nothing node.
  ''' </summary>
  Friend Sub OnConnectNode(ByVal invokeid As String, _
                           ByVal node As IQuaneVelDescriptor, _
                           ByVal success As Boolean, _
                           ByVal ex As Exception)
    Dim nodeargs As QuaneVelEventActionProjectNodeArgs

    nodeargs = New QuaneVelEventActionProjectNodeArgs(invokeid, success, _
                                                      ex, CType(node, IQuaneVelProjectNode))
    RaiseEvent ConnectNodeEvent(Me, nodeargs)
  End Sub

  ''' <summary>
  ''' Reports the end of a disconnect as DisconnectNodeEvent, with the same cast rule as
  ''' OnConnectNode.
  ''' </summary>
  Friend Sub OnDisconnectNode(ByVal invokeid As String, _
                              ByVal node As IQuaneVelDescriptor, _
                              ByVal success As Boolean, _
                              ByVal ex As Exception)
    Dim nodeargs As QuaneVelEventActionProjectNodeArgs = Nothing

    nodeargs = New QuaneVelEventActionProjectNodeArgs(invokeid, success, _
                                                      ex, CType(node, IQuaneVelProjectNode))
    RaiseEvent DisconnectNodeEvent(Me, nodeargs)
  End Sub

  ''' <summary>
  ''' Reports the end of a download as DownloadNodeEvent, with the same cast rule as OnConnectNode.
  ''' </summary>
  Friend Sub OnDownloadNode(ByVal invokeid As String, _
                            ByVal node As IQuaneVelDescriptor, _
                            ByVal success As Boolean, _
                            ByVal ex As Exception)
    Dim nodeargs As QuaneVelEventActionProjectNodeArgs = Nothing

    nodeargs = New QuaneVelEventActionProjectNodeArgs(invokeid, success, _
                                                      ex, CType(node, IQuaneVelProjectNode))
    RaiseEvent DownloadNodeEvent(Me, nodeargs)
  End Sub

  ''' <summary>
  ''' Reports the end of an upload as UploadNodeEvent, with the same cast rule as OnConnectNode.
  ''' </summary>
  Friend Sub OnUploadNode(ByVal invokeid As String, _
                          ByVal node As IQuaneVelDescriptor, _
                          ByVal success As Boolean, _
                          ByVal ex As Exception)
    Dim nodeargs As QuaneVelEventActionProjectNodeArgs

    nodeargs = New QuaneVelEventActionProjectNodeArgs(invokeid, success, _
                                                      ex, CType(node, IQuaneVelProjectNode))
    RaiseEvent UploadNodeEvent(Me, nodeargs)
  End Sub

  ''' <summary>
  ''' Records an add and reports it. Only a successful add joins the list and gets its ChangeState
  ''' handler. A failed add is still reported, usually with a Nothing node.
  ''' </summary>
  Private Sub DoOnAddProjectNodeCallback(ByVal invokeid As String, _
                                         ByVal node As IQuaneVelProjectNode, _
                                         ByVal success As Boolean, _
                                         ByVal ex As Exception)
    Dim nodeargs As QuaneVelEventActionProjectNodeArgs

    If success Then
      AddHandler node.ChangeStateEvent, AddressOf ProjectNode_ChangeState
      SyncLock m_LockObject
        m_ProjectCollection.Add(node)
      End SyncLock
    End If

    nodeargs = New QuaneVelEventActionProjectNodeArgs(invokeid, success, _
                                                      ex, node)
    ' The queue-or-raise choice is made under the same lock that EndProjectLoad uses to swap the
    ' list out. Each report therefore either lands in the list before the swap and gets flushed,
    ' or is raised directly, and is never lost in between. Setting nodeargs to Nothing marks it as
    ' queued.
    SyncLock m_LockObject
      If m_ProjectLoadDeferredCallbackCol IsNot Nothing Then
        m_ProjectLoadDeferredCallbackCol.Add(nodeargs)
        nodeargs = Nothing
      End If
    End SyncLock
    If nodeargs IsNot Nothing Then
      OnAddProjectNodeEvent(nodeargs)
    End If
  End Sub

  ''' <summary>
  ''' Worker for BeginAddProjectNodeFromCatalogue. Result1 is the parent id, Result2 the catalogue
  ''' id, Result3 the set-device-address flag passed to BeginCreateNode, and Result4 the verbose
  ''' flag. It completes with the new node's id, with "" on a plain failure, or with an exception.
  ''' </summary>
  Private Sub ActionAddProjectNodeFromCatalogue(ByVal state As Object)
    Dim fres As Boolean
    Dim actionparam As ActionParameterResult4(Of String, String, Boolean, Boolean)
    Dim asyncres As AsyncResult(Of String) = Nothing
    Dim exc As Exception = Nothing
    Dim result As IQuaneVelProjectNode = Nothing
    Dim ParentProjectNodeId As String = ""
    Dim ParentProjectNode As IQuaneVelProjectNode = Nothing
    Dim CatalogueNode As IQuaneVelCatalogueNode = Nothing
    Dim RequiredProtocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
    Dim SupportedProtocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
    Dim DeviceTypeName As String = ""
    Dim Counter As Integer

    Try
      PWDebug.TraceIn()
      fres = False
      actionparam = CType(state, ActionParameterResult4(Of String, String, Boolean, Boolean))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of String))
      exc = Nothing
      result = Nothing

      ' A single pass; it ends with Exit Do either way.
      Do
        ParentProjectNode = Nothing
        CatalogueNode = Nothing
        ParentProjectNodeId = ""
        RequiredProtocol = Nothing
        SupportedProtocol = Nothing
        DeviceTypeName = ""

        'if the parentid is "" then the project-root node is selected as parent for the new device
        If actionparam.Result1 <> "" Then
          ' An unknown parent id leaves fres False from its initial value, so the add fails
          ' without an exception.
          ParentProjectNode = GetProjectNode(actionparam.Result1)
          If ParentProjectNode IsNot Nothing Then
            fres = True
          End If
        Else
          fres = True
        End If

        'lookup catalogue node
        For Each catalognode As IQuaneVelCatalogueNode In PWBO.Catalogue.Collection
          If catalognode.Id = actionparam.Result2 Then
            CatalogueNode = catalognode
            Exit For
          End If
        Next
        If CatalogueNode Is Nothing Then
          fres = False
        End If

        ' Walks upward from the requested parent to find one the entry fits. The requested parent
        ' is always tried. Further up, invisible ancestors are skipped without counting, and the
        ' first visible ancestor or the root is the only other candidate. Example: requested P
        ' does not fit, P's parent Q is invisible, and Q's parent R is visible and fits; the node
        ' is created under R. If R did not fit either, the add fails. Reaching the root tries
        ' IsValidParent with Nothing.
        If fres Then
          Counter = 0
          Do
            fres = (Counter = 0)
            If Not fres Then
              fres = (ParentProjectNode Is Nothing)
              If Not fres Then
                fres = ParentProjectNode.Visible
              End If
            End If
            If fres Then
              Counter += 1
            End If
            If fres Then
              fres = Me.IsValidParent(CatalogueNode, ParentProjectNode)
              If fres Then
                Exit Do
              End If
            End If
            If ParentProjectNode Is Nothing Then
              Exit Do
            End If
            If ParentProjectNode.Parents.Count > 0 Then
              ParentProjectNode = ParentProjectNode.Parents.Item(0)
            Else
              ParentProjectNode = Nothing
            End If
          Loop While Counter < 2
        End If

        If fres Then
          Dim validcancelargs As QuaneVelEventCancelBaseArgs

          validcancelargs = New QuaneVelEventCancelBaseArgs(actionparam.InvokeId)
          ' A veto here ends in fres False with no exception, so the caller receives "" and, in
          ' verbose mode, the not-possible message.
          RaiseEvent AddProjectNodeValidEvent(Me, validcancelargs)
          fres = Not validcancelargs.Cancel
        End If

        If fres Then
          Dim asyncresult3 As IAsyncResult

          ' Runs the device's create synchronously inside this worker. Begin is given no callback
          ' and End is called at once. An exception from End is kept in exc so it can be reported
          ' to the caller.
          asyncresult3 = CType(CatalogueNode.DeviceObject, IQuaneVelDeviceInt).BeginCreateNode(ParentProjectNode, _
                                                      CatalogueNode, _
                                                      actionparam.Result3, _
                                                      Nothing, Nothing)
          If asyncresult3 Is Nothing Then
            fres = False
          Else
            Try
              result = CType(CatalogueNode.DeviceObject, IQuaneVelDeviceInt).EndCreateNode(asyncresult3)
            Catch ex As Exception
              fres = False
              exc = ex
            End Try
            If result Is Nothing Then
              fres = False
            End If
          End If
        End If

        ' Success marks the project changed and skips the message branch.
        If fres Then
          SetChangeFlag(True)
          m_ProjectChanged = True
          Exit Do
        Else
          ' In verbose mode message 201 is shown only for a failure without an exception. A
          ' QuaneVelExceptionUserMessage is shown and then cleared, so the caller gets ""
          ' instead of the exception. Other exceptions are not shown and are returned to the
          ' caller.
          If actionparam.Result4 Then
            If exc Is Nothing Then
              ' "<UNKNOWN>" is used when the catalogue id matched nothing.
              If CatalogueNode Is Nothing Then
                DeviceTypeName = "<UNKNOWN>"
              Else
                DeviceTypeName = CatalogueNode.Name
              End If
              ShowMessage(MSG_ADD_NOTPOSSIBLE, PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical, 0, DeviceTypeName)
            ElseIf (TypeOf (exc) Is QuaneVelExceptionUserMessage) Then
              PWDebug.ShowError(CatalogueNode, exc.Message)
              exc = Nothing
            End If
          End If
        End If
        Exit Do
      Loop
      ' Every failure is reported here as an add event with success False and a Nothing node,
      ' since result is only set by a successful create. Success is not reported here; the list
      ' and AddProjectNodeEvent are then updated through DeviceObject_CreatedNodeEvent.
      If Not fres Then
        ' for all cases that could cause a inconsistency exit loop, sethandler in the device class will handle a valid exit
        DoOnAddProjectNodeCallback(actionparam.InvokeId, result, fres, exc)
      End If
      ' Completion order: a kept exception first, then the new id, then "". In non-verbose mode a
      ' QuaneVelExceptionUserMessage is not cleared, so it reaches the caller.
      If exc IsNot Nothing Then 'if we acquired not the create state , then return the reasone
        asyncres.SetAsCompleted(exc, False)
      Else
        If fres Then
          asyncres.SetAsCompleted(result.Id, False)
        Else
          asyncres.SetAsCompleted("", False)
        End If
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
      ' Completes with the exception only if no earlier step has completed the result, so it is
      ' never completed twice.
      If asyncres IsNot Nothing AndAlso Not asyncres.IsCompleted Then
        asyncres.SetAsCompleted(ex, False)
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Public entry point that takes all options. Arguments are packed in the order that
  ''' ActionAddProjectNodeFromCatalogue reads as Result1 to Result4.
  ''' </summary>
  Public Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, _
                                                   ByVal parentid As String, _
                                                   ByVal catalogueid As String, _
                                                   ByVal triggersetdeviceaddress As Boolean, _
                                                   ByVal verbose As Boolean, _
                                                   ByVal callback As AsyncCallback, _
                                                   ByVal state As Object) As IAsyncResult Implements IQuaneVelProject.BeginAddProjectNodeFromCatalogue
    Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, String, Boolean, Boolean)( _
                                          New AsyncResult(Of String)(callback, state), invokeid, parentid, _
                                          catalogueid, triggersetdeviceaddress, verbose), _
                                          AddressOf ActionAddProjectNodeFromCatalogue)
  End Function

  ''' <summary>
  ''' Shorter interface overload; both set-device-address and verbose default to True.
  ''' </summary>
  Private Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, _
                                                    ByVal parentid As String, _
                                                    ByVal catalogueid As String, _
                                                    ByVal callback As AsyncCallback, _
                                                    ByVal state As Object) As IAsyncResult Implements IQuaneVelProject.BeginAddProjectNodeFromCatalogue
    Return Me.BeginAddProjectNodeFromCatalogue(invokeid, parentid, catalogueid, True, True, callback, state)
  End Function

  ''' <summary>
  ''' Interface overload that defaults verbose to True.
  ''' </summary>
  Private Function BeginAddProjectNodeFromCatalogue(ByVal invokeid As String, _
                                                    ByVal parentid As String, _
                                                    ByVal catalogueid As String, _
                                                    ByVal triggersetdeviceaddress As Boolean, _
                                                    ByVal callback As AsyncCallback, _
                                                    ByVal state As Object) As IAsyncResult Implements IQuaneVelProject.BeginAddProjectNodeFromCatalogue
    Return Me.BeginAddProjectNodeFromCatalogue(invokeid, parentid, catalogueid, triggersetdeviceaddress, True, callback, state)
  End Function
  
  ''' <summary>
  ''' Returns the string the action completed with: the new node id, or "" on failure.
  ''' </summary>
  Private Function EndAddProjectNodeFromCatalogue(ByVal asyncres As System.IAsyncResult) As String Implements IQuaneVelProject.EndAddProjectNodeFromCatalogue
    Return AsyncResultFactory.EndActionString(asyncres)
  End Function

  ''' <summary>
  ''' Worker for BeginAddProjectNodeFromClipboard. Result1 is the parent id ("" for the root) and
  ''' Result2 the clipboard node id. It recreates the clipboard node and all its descendants as
  ''' project nodes and completes with the id of the node created for the top clipboard node.
  ''' </summary>
  Private Sub ActionAddProjectNodeFromClipboard(ByVal state As Object)
    'here are the result saved
    Dim result As List(Of IQuaneVelProjectNode) = Nothing
    'false, if error during processing some action
    Dim fres As Boolean = False
    Dim _devicetypename As String = ""
    'used as return, if the state result is false
    Dim _exception As Exception = Nothing
    'used as data-saver
    Dim _parentprojectnode As IQuaneVelProjectNode = Nothing
    Dim _clipboardnode As IQuaneVelClipboardNode = Nothing
    Dim _cataloguenode As IQuaneVelCatalogueNode = Nothing
    Dim _requiredIndex As Integer
    Dim _supportedIndex As Integer
    Dim _requiredprotocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
    Dim _supportedprotocol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
    Dim idx As Hashtable
    Dim actionparam As ActionParameterResult2(Of String, String)
    Dim asyncres As AsyncResult(Of String)


    Try
      PWDebug.TraceIn()
      fres = False
      actionparam = CType(state, ActionParameterResult2(Of String, String))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of String))
      _exception = Nothing
      result = Nothing
      _devicetypename = ""

      Do
        _clipboardnode = Nothing
        _parentprojectnode = Nothing
        _cataloguenode = Nothing

        ' Unlike the catalogue add, there is no walk up to an ancestor: the requested parent must
        ' fit or the paste fails.
        If actionparam.Result1 <> "" Then
          _parentprojectnode = GetProjectNode(actionparam.Result1)
          If _parentprojectnode IsNot Nothing Then
            fres = True
          End If
        Else
          fres = True
        End If

        If fres Then
          _clipboardnode = PWBO.Clipboard.GetClipboardNode(actionparam.Result2)
          If _clipboardnode Is Nothing Then
            fres = False
          End If
        End If

        ' Repeats IsValidParent inline for the top clipboard node only; descendants are not
        ' checked against their new parents here. A protocol mismatch records the device type name
        ' so the not-possible message is shown.
        If fres Then
          _cataloguenode = _clipboardnode.CatalogueObject
          If (_parentprojectnode Is Nothing) Then
            'if only the root node is selected then dont check the proto
            fres = _cataloguenode.RequiredProtocols.Count = 0
          Else
            _requiredprotocol = Nothing
            _supportedprotocol = Nothing
            _requiredprotocol = _cataloguenode.RequiredProtocols
            _supportedprotocol = _parentprojectnode.CatalogueObject.SupportedProtocols

            fres = False
            For _supportedIndex = 0 To _supportedprotocol.Count - 1
              For _requiredIndex = 0 To _requiredprotocol.Count - 1
                ' if the supported protocol not equal the reqiured return
                If _supportedprotocol.Item(_supportedIndex).Id = _requiredprotocol.Item(_requiredIndex).Id Then
                  fres = True 'link successful 
                  Exit For
                End If
              Next
              If fres Then
                Exit For 'finished, link created successful, all right
              End If
            Next
            If fres = False Then 'all counters reached end, no link possible, exit and make error !
              _devicetypename = _cataloguenode.Name
            End If
          End If
        End If
        ' A veto fails the paste silently: no device type name is recorded, so no message is shown
        ' and the caller receives "".
        If fres Then
          Dim validcancelargs As QuaneVelEventCancelBaseArgs

          validcancelargs = New QuaneVelEventCancelBaseArgs(actionparam.InvokeId)
          RaiseEvent AddProjectNodeValidEvent(Me, validcancelargs)
          fres = Not validcancelargs.Cancel
        End If

        If fres Then
          Dim _clipboardnodelist As New List(Of IQuaneVelClipboardNode)
          idx = New Hashtable
          Dim asyncresult3 As IAsyncResult = Nothing
          Dim ParentProjectNode As IQuaneVelProjectNode = Nothing
          'used for create the new nodes as children
          Dim newpnode As IQuaneVelProjectNode
          Dim newclipnode As IQuaneVelClipboardNode
          Dim newnodcreated As Boolean
          result = New List(Of IQuaneVelProjectNode)
          'we added the selected node as first project node
          _clipboardnodelist.Add(_clipboardnode)
          Me.AddToClipCol(_clipboardnodelist, _clipboardnode)

          newnodcreated = True 'used for first create
          ' Goes through the parent-first list, so each node's parent has already been created and
          ' is in idx.
          For Each newclipnode In _clipboardnodelist

            ' The top node goes under the requested parent. Every other node goes under the
            ' project node that was created for its first clipboard parent, found in idx by
            ' clipboard id. If that lookup fails, fres turns False and no further node is created.
            If newclipnode Is _clipboardnode Then
              ParentProjectNode = _parentprojectnode
            Else
              If idx.ContainsKey(newclipnode.Parents.Item(0).Id) Then
                ParentProjectNode = CType(idx.Item(newclipnode.Parents.Item(0).Id), IQuaneVelProjectNode)
              Else
                fres = False
              End If
            End If

            If fres Then
              'Projectnode new create and insert it as a child , then add the newclone to the temporaty list, idx
              asyncresult3 = CType(_cataloguenode.DeviceObject, IQuaneVelDeviceInt).BeginCreateNodeFromClipboard( _
                ParentProjectNode, newclipnode, newnodcreated, Nothing, Nothing)

              If asyncresult3 Is Nothing Then
                fres = False
              Else
                newpnode = CType(_cataloguenode.DeviceObject, IQuaneVelDeviceInt).EndCreateNodeFromClipboard(asyncresult3)
                ' A Nothing result records that node's catalogue name for the message and stops
                ' the loop.
                If (newpnode Is Nothing) Then
                  _devicetypename = newclipnode.CatalogueObject.Name
                  fres = False
                Else
                  ' result keeps the created nodes in creation order, so Item(0) is the top node.
                  ' idx maps each clipboard node id to its new project node for the children that
                  ' follow.
                  result.Add(newpnode)
                  idx.Add(newclipnode.Id, newpnode)
                End If
              End If
              If Not fres Then
                Exit For
              End If
            End If

            newnodcreated = False
          Next
          ' With nothing created, result becomes Nothing, which makes the completion "".
          If (result.Count = 0) Then
            result = Nothing
          End If
        End If

        ' The message appears only when a device type name was recorded, that is on a protocol
        ' mismatch or when the device returned no node. It is not shown for a missing parent, a
        ' missing clipboard node or a veto, and unlike the catalogue add it does not depend on a
        ' verbose flag.
        If Not fres AndAlso _devicetypename <> "" Then
          'error create node
          ShowMessage(MSG_ADD_NOTPOSSIBLE, PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical, 0, _devicetypename)
        End If

        Exit Do
      Loop

    Catch ex As Exception
      _exception = ex
      If result IsNot Nothing Then
        If result.Count = 0 Then
          result = Nothing
        End If
      End If
    End Try

    ' A non-empty result takes precedence over failures. If a later node fails or an exception is
    ' caught after some nodes were created, those nodes stay and the call still completes with the
    ' top node's id. The exception is passed on only when nothing was created.
    If result Is Nothing Then
      If _exception IsNot Nothing Then
        asyncres.SetAsCompleted(_exception, False)
      Else
        asyncres.SetAsCompleted("", False)
      End If
    Else
      asyncres.SetAsCompleted(result.Item(0).Id, False)
    End If
    PWDebug.TraceOut()
  End Sub

  ''' <summary>
  ''' Packs the parent id and clipboard node id as Result1 and Result2 for
  ''' ActionAddProjectNodeFromClipboard.
  ''' </summary>
  Private Function BeginAddProjectNodeFromClipboard(ByVal invokeid As String, _
                                                    ByVal parentid As String, _
                                                    ByVal clipboardnodeid As String, _
                                                    ByVal callback As AsyncCallback, _
                                                    ByVal state As Object) As IAsyncResult _
        Implements IQuaneVelProject.BeginAddProjectNodeFromClipboard
    Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of String, String)( _
                                          New AsyncResult(Of String)(callback, state), invokeid, parentid, _
                                          clipboardnodeid), AddressOf ActionAddProjectNodeFromClipboard)
  End Function

  ''' <summary>
  ''' Returns the id of the top pasted node, or "".
  ''' </summary>
  Private Function EndAddProjectNodeFromClipboard(ByVal asyncres As IAsyncResult) As String Implements IQuaneVelProject.EndAddProjectNodeFromClipboard
    Return AsyncResultFactory.EndActionString(asyncres)
  End Function

  Private ReadOnly Property Changed() As Boolean _
      Implements IQuaneVelProject.Changed
    Get
      Return m_Changed
    End Get
  End Property

  ''' <summary>
  ''' Returns a read-only wrapper over a fresh copy taken under the lock. Callers can enumerate it
  ''' without the lock, and later changes to the list do not show up in it. After Dispose it is
  ''' empty.
  ''' </summary>
  Private ReadOnly Property Collection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelProjectNode) _
      Implements IQuaneVelProject.Collection
    Get
      Dim result As List(Of IQuaneVelProjectNode) = Nothing

      SyncLock m_LockObject
        If m_ProjectCollection IsNot Nothing Then
          result = New List(Of IQuaneVelProjectNode)(m_ProjectCollection)
        Else
          result = New List(Of IQuaneVelProjectNode)
        End If
      End SyncLock
      Return result.AsReadOnly()
    End Get
  End Property

  ''' <summary>
  ''' Worker for BeginConnectNode. Result1 is the node id, Result2 the children flag and Result3
  ''' verbose. The AsyncResult is handed to clsProjectConnectHelper.Start; this method completes it
  ''' only when Start throws.
  ''' </summary>
  Private Sub ActionConnectNode(ByVal state As Object)
    Dim actionparam As ActionParameterResult3(Of String, Boolean, Boolean)
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()

      actionparam = CType(state, ActionParameterResult3(Of String, Boolean, Boolean))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      Dim ex As Exception = Nothing

      Try
        clsProjectConnectHelper.Start(Me, actionparam.InvokeId, actionparam.Result1, _
                                      actionparam.Result2, _
                                      actionparam.Result3, _
                                      asyncres)
      Catch exOuter As Exception
        ex = exOuter
      End Try
      If ex IsNot Nothing Then
        asyncres.SetAsCompleted(ex, False)
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Private Function BeginConnectNode(ByVal invokeid As String, _
                                    ByVal id As String, _
                                    ByVal childrenflag As Boolean, _
                                    ByVal verbose As Boolean, _
                                    ByVal callback As System.AsyncCallback, _
                                    ByVal state As Object) As IAsyncResult _
      Implements IQuaneVelProject.BeginConnectNode
    Dim asyncres As AsyncResult(Of Boolean)

    asyncres = New AsyncResult(Of Boolean)(callback, state)
    Return AsyncResultFactory.StartAction(New ActionParameterResult3(Of String, Boolean, Boolean)( _
                                          asyncres, invokeid, id, childrenflag, verbose), _
                                          AddressOf ActionConnectNode)
  End Function

  Private Function EndConnectNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndConnectNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  ''' <summary>
  ''' Returns True when CancelAction returned without throwing and False when it threw. It does not
  ''' tell whether the connect actually stopped.
  ''' </summary>
  Private Function CancelConnect(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.CancelConnect
    Dim result As Boolean

    Try
      PWDebug.TraceIn()
      clsProjectConnectHelper.CancelAction(asyncres)
      result = True
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Worker for BeginDisconnectNode. Result1 is the node id and Result2 verbose.
  ''' clsProjectDisconnectHelper.Start receives the AsyncResult, which is completed here only if
  ''' Start throws.
  ''' </summary>
  Private Sub ActionDisconnectNode(ByVal state As Object)
    Dim actionparam As ActionParameterResult2(Of String, Boolean)
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()
      actionparam = CType(state, ActionParameterResult2(Of String, Boolean))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      Dim ex As Exception = Nothing

      Try
        clsProjectDisconnectHelper.Start(Me, actionparam.InvokeId, _
                                         actionparam.Result1, _
                                         actionparam.Result2, _
                                         asyncres)
      Catch exOuter As Exception
        ex = exOuter
      End Try
      If ex IsNot Nothing Then
        asyncres.SetAsCompleted(ex, False)
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Private Function BeginDisconnectNode(ByVal invokeid As String, _
                                       ByVal id As String, _
                                       ByVal verbose As Boolean, _
                                       ByVal callback As System.AsyncCallback, _
                                       ByVal state As Object) As IAsyncResult _
      Implements IQuaneVelProject.BeginDisconnectNode
    Dim asyncres As AsyncResult(Of Boolean)

    asyncres = New AsyncResult(Of Boolean)(callback, state)
    Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of String, Boolean)( _
                                          asyncres, invokeid, id, verbose), _
                                          AddressOf ActionDisconnectNode)
  End Function

  Private Function EndDisconnectNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndDisconnectNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  ''' <summary>
  ''' True means only that CancelAction returned without throwing.
  ''' </summary>
  Private Function CancelDisconnect(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.CancelDisconnect
    Dim result As Boolean

    Try
      PWDebug.TraceIn()
      clsProjectDisconnectHelper.CancelAction(asyncres)
      result = True
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Worker for BeginDownloadNode, laid out like ActionConnectNode: node id, children flag and
  ''' verbose go to clsProjectDownloadHelper.Start, and the result is completed here only if Start
  ''' throws.
  ''' </summary>
  Private Sub ActionDownloadNode(ByVal state As Object)
    Dim actionparam As ActionParameterResult3(Of String, Boolean, Boolean)
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()
      actionparam = CType(state, ActionParameterResult3(Of String, Boolean, Boolean))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      Dim ex As Exception = Nothing

      Try
        clsProjectDownloadHelper.Start(Me, actionparam.InvokeId, _
                                       actionparam.Result1, _
                                       actionparam.Result2, _
                                       actionparam.Result3, _
                                       asyncres)
      Catch exOuter As Exception
        ex = exOuter
      End Try
      If ex IsNot Nothing Then
        asyncres.SetAsCompleted(ex, False)
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Private Function BeginDownloadNode(ByVal invokeid As String, _
                                     ByVal id As String, _
                                     ByVal childrenflag As Boolean, _
                                     ByVal verbose As Boolean, _
                                     ByVal callback As System.AsyncCallback, _
                                     ByVal state As Object) As IAsyncResult _
      Implements IQuaneVelProject.BeginDownloadNode
    Dim asyncres As AsyncResult(Of Boolean)

    asyncres = New AsyncResult(Of Boolean)(callback, state)
    Return AsyncResultFactory.StartAction(New ActionParameterResult3(Of String, Boolean, Boolean)( _
                                          asyncres, invokeid, id, childrenflag, verbose), _
                                          AddressOf ActionDownloadNode)
  End Function

  Private Function EndDownloadNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndDownloadNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  ''' <summary>
  ''' True means only that CancelAction returned without throwing.
  ''' </summary>
  Private Function CancelDownload(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.CancelDownload
    Dim result As Boolean

    Try
      PWDebug.TraceIn()
      clsProjectDownloadHelper.CancelAction(asyncres)
      result = True
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

  ''' <summary>
  ''' Worker for BeginExchangeProjectNode. Result1 is the id of the node to replace and Result2 the
  ''' catalogue id of the replacement. The node must exist and its catalogue object must support the
  ''' exchanging use case. It completes with the new node's id, with "", or with an exception.
  ''' </summary>
  Private Sub ActionExchangeProjectNode(ByVal state As Object)
    'data saving
    Dim CatalogueNode As IQuaneVelCatalogueNode
    Dim ProjectNode As IQuaneVelProjectNode = Nothing
    Dim ParentProjectNode As IQuaneVelProjectNode = Nothing
    Dim NewProjectNode As IQuaneVelProjectNode = Nothing
    Dim actionparam As ActionParameterResult2(Of String, String)
    Dim asyncres As AsyncResult(Of String)
    Dim result As Boolean = False 'used for state of run
    Dim exc As Exception = Nothing 'used for store the outer exception

    Try
      PWDebug.TraceIn()

      result = False
      actionparam = CType(state, ActionParameterResult2(Of String, String))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of String))
      exc = Nothing
      ProjectNode = Nothing
      NewProjectNode = Nothing

      Do
        CatalogueNode = Nothing
        ParentProjectNode = Nothing

        'ParentProjectNode is not valid if its the rootnode
        ProjectNode = GetProjectNode(actionparam.Result1)
        ' A missing node or an unsupported use case fails the exchange with "" and no exception.
        result = ProjectNode IsNot Nothing
        If result Then
          result = ProjectNode.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.device_ExchaningDevice)
        End If
        If result Then
          'lookup catalogue node
          For Each catalognode As IQuaneVelCatalogueNode In PWBO.Catalogue.Collection
            If catalognode.Id = actionparam.Result2 Then
              CatalogueNode = catalognode
              Exit For
            End If
          Next
          If CatalogueNode Is Nothing Then
            result = False
          End If
        End If

        ' A node without parents skips the protocol check, so any catalogue entry is accepted for
        ' a top-level node. Otherwise the replacement must fit the first parent according to
        ' IsValidParent.
        If result AndAlso ProjectNode.Parents.Count > 0 Then
          ParentProjectNode = ProjectNode.Parents.Item(0)
          result = Me.IsValidParent(CatalogueNode, ParentProjectNode)
        End If

        If result Then
          Dim validcancelargs As QuaneVelEventCancelProjectNodeArgs

          validcancelargs = New QuaneVelEventCancelProjectNodeArgs(actionparam.InvokeId, ProjectNode)
          RaiseEvent ExchangeProjectNodeValidEvent(Me, validcancelargs)
          ' A veto completes the call with QuaneVelExceptionValidCancel rather than with "", so
          ' the caller can tell a veto from a plain failure.
          If validcancelargs.Cancel Then
            exc = New QuaneVelExceptionValidCancel
            result = False
          End If
        End If

        If result Then
          Dim asyncresult2 As IAsyncResult
          Dim DeviceObject As IQuaneVelDeviceInt

          ' The exchange runs through the replacement catalogue entry's device object,
          ' synchronously, as with the create in ActionAddProjectNodeFromCatalogue.
          DeviceObject = CType(CatalogueNode.DeviceObject, IQuaneVelDeviceInt)
          asyncresult2 = DeviceObject.BeginExchangeProjectNode(ProjectNode, _
                                                               CatalogueNode, _
                                                               Nothing, _
                                                               Nothing)
          If asyncresult2 Is Nothing Then
            result = False
          Else
            NewProjectNode = DeviceObject.EndExchangeProjectNode(asyncresult2)
            If NewProjectNode Is Nothing Then
              result = False
            End If
          End If
        End If
        Exit Do
      Loop

    Catch ex As Exception
      exc = ex
    End Try
    ' ExchangeProjectNodeEvent is raised for every outcome, failures included, and before the
    ' AsyncResult completes. On failure it carries a Nothing node.
    RaiseEvent ExchangeProjectNodeEvent(Me, New QuaneVelEventActionProjectNodeArgs(actionparam.InvokeId, result, _
                                                                                   exc, _
                                                                                   NewProjectNode))
    ' A veto or a caught exception completes with the exception, a success with the new id, and
    ' anything else with "".
    If exc IsNot Nothing Then
      asyncres.SetAsCompleted(exc, False)
    Else
      If result Then
        asyncres.SetAsCompleted(NewProjectNode.Id, False)
      Else
        asyncres.SetAsCompleted("", False)
      End If
    End If
    PWDebug.TraceOut()
  End Sub

  Private Function BeginExchangeProjectNode(ByVal invokeid As String, _
                                            ByVal id As String, _
                                            ByVal catalogueid As String, _
                                            ByVal callback As System.AsyncCallback, _
                                            ByVal state As Object) As System.IAsyncResult _
      Implements IQuaneVelProject.BeginExchangeProjectNode
    Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of String, String)( _
                                          New AsyncResult(Of String)(callback, state), invokeid, id, catalogueid), _
                                          AddressOf ActionExchangeProjectNode)
  End Function

  Private Function EndExchangeProjectNode(ByVal asyncres As System.IAsyncResult) As String Implements IQuaneVelProject.EndExchangeProjectNode
    Return AsyncResultFactory.EndActionString(asyncres)
  End Function

  ''' <summary>
  ''' Linear search under the lock; returns the first node whose Id equals id, or Nothing. After
  ''' Dispose the list is Nothing, so the loop throws; the exception is logged and Nothing is
  ''' returned.
  ''' </summary>
  Private Function GetProjectNode(ByVal id As String) As IQuaneVelProjectNode _
      Implements IQuaneVelProject.GetProjectNode
    Dim result As IQuaneVelProjectNode = Nothing

    Try
      SyncLock m_LockObject
        For Each projectnode As IQuaneVelProjectNode In m_ProjectCollection
          If projectnode.Id = id Then
            result = projectnode
            Exit For
          End If
        Next
      End SyncLock

    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
    Return result
  End Function

  ''' <summary>
  ''' Returns every node whose Tagname equals tagname, or an empty collection. The result is a copy,
  ''' so later changes to the list do not affect it.
  ''' </summary>
  Private Function GetProjectNodeByTag(ByVal tagname As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelProjectNode) _
      Implements IQuaneVelProject.GetProjectNodeByTag
    Dim result As New List(Of IQuaneVelProjectNode)

    Try
      PWDebug.TraceIn()
      SyncLock m_LockObject
        For Each projectnode As IQuaneVelProjectNode In m_ProjectCollection
          If projectnode.Tagname = tagname Then
            result.Add(projectnode)
          End If
        Next
      End SyncLock
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
    Return result.AsReadOnly
  End Function

  ''' <summary>
  ''' Worker for BeginMoveProjectNode. Result1 is the node id and Result2 the new parent id. The
  ''' node must exist and must not be Online or Partial. The new parent must be found by
  ''' GetProjectNode and must pass IsValidParent. It completes with True or False, or with an
  ''' exception for a veto or an error.
  ''' </summary>
  Private Sub ActionMoveProjectNode(ByVal state As Object)
    Dim exc As Exception = Nothing
    Dim ProjectNode As IQuaneVelProjectNode
    Dim OldParentProjectNode As IQuaneVelProjectNode = Nothing
    Dim NewParentProjectNode As IQuaneVelProjectNode = Nothing
    Dim actionparam As ActionParameterResult2(Of String, String)
    Dim asyncres As AsyncResult(Of Boolean)
    Dim res As Boolean = False 'used for state of run
    Dim Catalogue As IQuaneVelCatalogueNode

    Try
      PWDebug.TraceIn()
      res = False
      actionparam = CType(state, ActionParameterResult2(Of String, String))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      exc = Nothing
      OldParentProjectNode = Nothing
      ProjectNode = Nothing
      NewParentProjectNode = Nothing

      Do
        Catalogue = Nothing
        ProjectNode = GetProjectNode(actionparam.Result1)
        If ProjectNode IsNot Nothing Then
          res = True
          ' The old parent is captured before the move so MoveProjectNodeEvent can report both
          ' ends.
          If ProjectNode.Parents.Count > 0 Then
            OldParentProjectNode = ProjectNode.Parents.Item(0)
          End If
        End If
        ' A node that is online or partially online cannot be moved; this completes with False and
        ' no exception.
        If res AndAlso _
           (ProjectNode.OnlineState = QuaneVelEnumNodeOnlineState.Online _
            Or ProjectNode.OnlineState = QuaneVelEnumNodeOnlineState.Partial) Then
          res = False
        End If

        If res Then
          NewParentProjectNode = GetProjectNode(actionparam.Result2)
          res = NewParentProjectNode IsNot Nothing
        End If
        If res Then
          Catalogue = ProjectNode.CatalogueObject
          res = IsValidParent(Catalogue, NewParentProjectNode)
        End If

        If res Then
          Dim validcancelargs As QuaneVelEventCancelProjectNodeArgs

          validcancelargs = New QuaneVelEventCancelProjectNodeArgs(actionparam.InvokeId, ProjectNode)
          RaiseEvent MoveProjectNodeValidEvent(Me, validcancelargs)
          ' A veto completes with QuaneVelExceptionValidCancel, not with False.
          If validcancelargs.Cancel Then
            exc = New QuaneVelExceptionValidCancel
            res = False
          End If
        End If


        If res Then
          Dim _resstring As String
          Dim asyncresult2 As IAsyncResult

          _resstring = ""
          ' The move runs inside a transaction, which is ended in Finally with the final res.
          ' Every path out of the move, thrown or not, therefore reports its outcome to
          ' DoTransactionEnd. If no transaction string came back, nothing is ended.
          _resstring = PWBOPriv.DoTransactionStart
          Try
            ' Uses the moved node's own catalogue device object and waits for the move
            ' synchronously.
            asyncresult2 = CType(Catalogue.DeviceObject, IQuaneVelDeviceInt).BeginMoveNode(ProjectNode, NewParentProjectNode, Nothing, Nothing)
            If asyncresult2 Is Nothing Then
              res = False
            Else
              res = CType(Catalogue.DeviceObject, IQuaneVelDeviceInt).EndMoveNode(asyncresult2)
            End If
            If res Then
              SetChangeFlag(True)
              m_ProjectChanged = True
            End If
          Catch ex As Exception
            res = False
            exc = ex
          Finally
            If _resstring <> "" Then
              PWBOPriv.DoTransactionEnd(_resstring, res)
            End If
          End Try
        End If
        Exit Do
      Loop
    Catch ex As Exception
      exc = ex
    End Try
    ' MoveProjectNodeEvent is raised for every outcome, before completion. The node and parent
    ' fields are those resolved so far and may be Nothing.
    RaiseEvent MoveProjectNodeEvent(Me, New QuaneVelEventActionMoveProjectNodeArgs(actionparam.InvokeId, res, _
                                                                                   exc, _
                                                                                   ProjectNode, _
                                                                                   OldParentProjectNode, _
                                                                                   NewParentProjectNode))
    If Not exc Is Nothing Then 'if we acquired not the create state , then return the reasone
      asyncres.SetAsCompleted(exc, False)
    Else
      asyncres.SetAsCompleted(res, False)
    End If
    PWDebug.TraceOut()
  End Sub

  Private Function BeginMoveProjectNode(ByVal invokeid As String, _
                                        ByVal id As String, _
                                        ByVal newparentid As String, _
                                        ByVal callback As System.AsyncCallback, _
                                        ByVal state As Object) As System.IAsyncResult _
      Implements IQuaneVelProject.BeginMoveProjectNode
    Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of String, String)( _
                                          New AsyncResult(Of Boolean)(callback, state), invokeid, _
                                          id, newparentid), AddressOf ActionMoveProjectNode)
  End Function

  Private Function EndMoveProjectNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndMoveProjectNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  Private ReadOnly Property Name() As String _
      Implements IQuaneVelProject.Name
    Get
      Return m_ProjectName
    End Get
  End Property

  ''' <summary>
  ''' Callback from clsProjectRemoveNodeHelper when a removal ends. The pending AsyncResult is taken
  ''' out of m_RemoveNodeList under the lock, so it is completed at most once; a repeated call for
  ''' the same invoke id finds nothing to complete. Failure shows the delete-not-possible message,
  ''' and success marks the project changed.
  ''' </summary>
  Private Sub RemoveNodeHelper_Finished(ByVal sender As Object, ByVal success As Boolean)
    Dim helper As clsProjectRemoveNodeHelper
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()
      helper = TryCast(sender, clsProjectRemoveNodeHelper)
      If helper IsNot Nothing Then
        asyncres = Nothing
        SyncLock m_LockObject
          If m_RemoveNodeList.ContainsKey(helper.InvokeId) Then
            asyncres = m_RemoveNodeList.Item(helper.InvokeId)
            m_RemoveNodeList.Remove(helper.InvokeId)
          End If
        End SyncLock
        If asyncres IsNot Nothing Then
          If Not success Then
            ShowMessage(MSG_DELETE_NOT_POSSIBLE, PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical, 0, "")
          Else
            SetChangeFlag(True)
            m_ProjectChanged = True
          End If
          asyncres.SetAsCompleted(success, False)
        End If
        ' Runs whether or not a pending entry was found, passing success through to
        ' DoTransactionEnd.
        If helper.TransactionInvokeId <> "" Then
          PWBOPriv.DoTransactionEnd(helper.TransactionInvokeId, success)
        End If
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

  End Sub

  ''' <summary>
  ''' Worker for BeginRemoveProjectNode; Result1 is the node id. On the normal path it only starts
  ''' the removal, and RemoveNodeHelper_Finished completes the AsyncResult later.
  ''' </summary>
  Private Sub ActionRemoveProjectNode(ByVal state As Object)
    Dim exc As Exception = Nothing
    Dim actionparam As ActionParameterResult1(Of String)
    Dim asyncres As AsyncResult(Of Boolean)
    Dim transactionstring As String = ""

    Try
      PWDebug.TraceIn()
      actionparam = CType(state, ActionParameterResult1(Of String))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      exc = Nothing
      transactionstring = ""

      Try
        Dim projectnode As IQuaneVelProjectNode = Nothing

        projectnode = GetProjectNode(actionparam.Result1)

        If projectnode Is Nothing Then
          ' An unknown id completes with a QuaneVelException rather than False. Exit Try jumps
          ' past the transaction start, so no transaction is left open.
          exc = New QuaneVelException("Invalid Parameter")
          Exit Try
        End If

        transactionstring = PWBOPriv.DoTransactionStart

        ' Both entries are recorded before the helper starts, so a Finished callback or a
        ' DeletedNodeEvent that arrives at once still finds them. m_DelRefIdCol lets NodeDestroyed
        ' report this invoke id.
        SyncLock m_LockObject
          m_DelRefIdCol.Add(actionparam.InvokeId, projectnode.Id)
          m_RemoveNodeList.Add(actionparam.InvokeId, asyncres)
        End SyncLock
        clsProjectRemoveNodeHelper.Start(projectnode, actionparam.InvokeId, transactionstring, AddressOf RemoveNodeHelper_Finished)
      Catch ex As Exception
        exc = ex
      End Try

      ' Covers failures up to and including Start. Any transaction already begun is ended with
      ' False, and the caller receives the exception.
      If exc IsNot Nothing Then
        If transactionstring <> "" Then
          PWBOPriv.DoTransactionEnd(transactionstring, False)
        End If
        asyncres.SetAsCompleted(exc, False)
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Packs the node id as Result1 for ActionRemoveProjectNode.
  ''' </summary>
  Private Function BeginRemoveProjectNode(ByVal invokeid As String, _
                                          ByVal id As String, _
                                          ByVal callback As System.AsyncCallback, _
                                          ByVal state As Object) As System.IAsyncResult _
      Implements IQuaneVelProject.BeginRemoveProjectNode
    Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of String)( _
                                          New AsyncResult(Of Boolean)(callback, state), invokeid, id), _
                                          AddressOf ActionRemoveProjectNode)
  End Function

  Private Function EndRemoveProjectNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndRemoveProjectNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  ''' <summary>
  ''' Returns a read-only copy of the list in its current order, built the same way as Collection.
  ''' </summary>
  Private ReadOnly Property SortedCollection() As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelProjectNode) _
      Implements IQuaneVelProject.SortedCollection
    Get
      Dim result As List(Of IQuaneVelProjectNode) = Nothing

      SyncLock m_LockObject
        If m_ProjectCollection IsNot Nothing Then
          result = New List(Of IQuaneVelProjectNode)(m_ProjectCollection)
        Else
          result = New List(Of IQuaneVelProjectNode)
        End If
      End SyncLock
      Return result.AsReadOnly()
    End Get
  End Property

  Private Function BeginSortProjectNodes(ByVal invokeid As String, _
                                         ByVal id As String, _
                                         ByVal sortascending As Boolean, _
                                         ByVal callback As AsyncCallback, _
                                         ByVal state As Object) As IAsyncResult _
           Implements PWID.Interfaces.IQuaneVelProject.BeginSortProjectNodes
    Return Nothing
  End Function

  Private Function EndSortProjectNodes(ByVal asyncres As IAsyncResult) As Boolean _
           Implements PWID.Interfaces.IQuaneVelProject.EndSortProjectNodes
    Return False
  End Function

  ''' <summary>
  ''' Worker for BeginTriggerProjectChange. It sets the changed flag and completes with True, or
  ''' with the exception if a ChangedEvent handler throws. m_ProjectChanged is left as it is.
  ''' </summary>
  Private Sub ActionTriggerProjectChange(ByVal state As Object)
    Dim res As Boolean = False
    Dim actionparam As ActionParameter
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()
      res = False
      actionparam = CType(state, ActionParameter)
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      Dim exc As Exception = Nothing

      Try
        SetChangeFlag(True)
        res = True
      Catch ex As Exception
        exc = ex
      End Try

      If exc IsNot Nothing Then
        asyncres.SetAsCompleted(exc, False)
      Else
        asyncres.SetAsCompleted(res, False)
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Private Function BeginTriggerProjectChange(ByVal invokeid As String, _
                                             ByVal callback As AsyncCallback, _
                                             ByVal state As Object) As IAsyncResult _
      Implements IQuaneVelProject.BeginTriggerProjectChange
    Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), _
                                                              invokeid), _
                                          AddressOf ActionTriggerProjectChange)
  End Function

  Private Function EndTriggerProjectChange(ByVal asyncres As IAsyncResult) As Boolean _
            Implements IQuaneVelProject.EndTriggerProjectChange
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function


  ''' <summary>
  ''' Worker for BeginUploadNode, laid out like ActionConnectNode: node id, children flag and
  ''' verbose go to clsProjectUploadHelper.Start, and the result is completed here only if Start
  ''' throws.
  ''' </summary>
  Private Sub ActionUploadProjectNode(ByVal state As Object)
    Dim actionparam As ActionParameterResult3(Of String, Boolean, Boolean)
    Dim asyncres As AsyncResult(Of Boolean)

    Try
      PWDebug.TraceIn()

      actionparam = CType(state, ActionParameterResult3(Of String, Boolean, Boolean))
      asyncres = CType(actionparam.AsyncResult, AsyncResult(Of Boolean))
      Dim ex As Exception = Nothing

      Try
        clsProjectUploadHelper.Start(Me, actionparam.InvokeId, actionparam.Result1, _
                                     actionparam.Result2, _
                                     actionparam.Result3, _
                                     asyncres)
      Catch exOuter As Exception
        ex = exOuter
      End Try
      If ex IsNot Nothing Then
        asyncres.SetAsCompleted(ex, False)
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  Private Function BeginUploadNode(ByVal invokeid As String, _
                                   ByVal id As String, _
                                   ByVal childrenflag As Boolean, _
                                   ByVal verbose As Boolean, _
                                   ByVal callback As System.AsyncCallback, _
                                   ByVal state As Object) As IAsyncResult _
      Implements IQuaneVelProject.BeginUploadNode
    Return AsyncResultFactory.StartAction(New ActionParameterResult3(Of String, Boolean, Boolean)( _
                                          New AsyncResult(Of Boolean)(callback, state), invokeid, id, _
                                          childrenflag, verbose), AddressOf ActionUploadProjectNode)
  End Function

  Private Function EndUploadNode(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.EndUploadNode
    Return AsyncResultFactory.EndActionBool(asyncres)
  End Function

  ''' <summary>
  ''' True means only that CancelAction returned without throwing.
  ''' </summary>
  Private Function CancelUpload(ByVal asyncres As System.IAsyncResult) As Boolean _
      Implements IQuaneVelProject.CancelUpload
    Dim result As Boolean

    Try
      PWDebug.TraceIn()
      clsProjectUploadHelper.CancelAction(asyncres)
      result = True
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

    Return result
  End Function

#Region " device object events "
  ''' <summary>
  ''' Re-raises a device object's move report as this project's MoveProjectNodeEvent with the same
  ''' args, then marks the project changed if the move succeeded.
  ''' </summary>
  Private Sub DeviceObject_MovedNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionMoveProjectNodeArgs)
    Try
      PWDebug.TraceIn()
      RaiseEvent MoveProjectNodeEvent(Me, e)

      If e.Success Then
        m_ProjectChanged = True
        SetChangeFlag(True)
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Treats every node a device object reports as created as a successful add with invoke id "",
  ''' because the device event carries none. During a project load the add event is queued like any
  ''' other.
  ''' </summary>
  Private Sub DeviceObject_CreatedNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventProjectNodeArgs)
    Try
      PWDebug.TraceIn()
      Me.DoOnAddProjectNodeCallback("", e.ProjectNode, True, Nothing)
      m_ProjectChanged = True
      SetChangeFlag(True)
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' A device deletion goes through NodeDestroyed. That method recovers the invoke id if the
  ''' removal was requested through ActionRemoveProjectNode.
  ''' </summary>
  Private Sub DeviceObject_DeletedNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventProjectNodeArgs)
    Try
      PWDebug.TraceIn()

      Me.NodeDestroyed(e.ProjectNode)

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Only ever sets the changed flag to True, when a node's state becomes CHANGED. Clearing is left
  ''' to the database events.
  ''' </summary>
  Private Sub ProjectNode_ChangeState(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs)
    Try
      PWDebug.TraceIn()

      Dim node As IQuaneVelProjectNode = TryCast(sender, IQuaneVelProjectNode)
      If node IsNot Nothing Then
        If node.ChangeState = QuaneVelEnumNodeChangeState.CHANGED Then
          Me.SetChangeFlag(True)
        End If
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Recomputes the changed flag after a database update. A project with no name but with nodes
  ''' counts as changed. Otherwise it is changed only if some node is in CHANGED state. For example,
  ''' an empty name with three nodes gives True, and a named project whose nodes are all unchanged
  ''' gives False.
  ''' </summary>
  Public Sub Database_UpdatedEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectArgs)
    Try
      PWDebug.TraceIn()
      Dim prjnodecoll As ReadOnlyCollection(Of IQuaneVelProjectNode)
      Dim anychanged As Boolean = False

      prjnodecoll = Collection
      ProjectName = e.Name

      ' VB treats a Nothing name as equal to "", so a Nothing name with nodes also takes this
      ' branch.
      If (e.Name = "" And prjnodecoll.Count > 0) Then
        anychanged = True
        m_ProjectChanged = True
      Else
        anychanged = False
        For Each node As IQuaneVelProjectNode In prjnodecoll
          anychanged = (node.ChangeState = QuaneVelEnumNodeChangeState.CHANGED)
          If anychanged Then
            Exit For
          End If
        Next
        m_ProjectChanged = False
      End If
      SetChangeFlag(anychanged)

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

  ''' <summary>
  ''' After a save, takes the saved name as the project name and, if the save succeeded, clears both
  ''' changed flags. The name is updated even when the save failed.
  ''' </summary>
  Public Sub Database_AfterSaveEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectArgs)
    Try
      PWDebug.TraceIn()
      Dim filename As String
      Dim proceedAsProperSave As Boolean

      ' test if its a temp. file from excel or word
      filename = IO.Path.GetFileName(e.Name)
      ' A file name such as "~$data" is ignored entirely, while "data" is handled as a real save.
      proceedAsProperSave = Not (filename.StartsWith("~$"))

      If proceedAsProperSave Then
        ProjectName = e.Name
        If e.Success Then
          SetChangeFlag(False)
          m_ProjectChanged = False
        End If
      End If

      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub
#End Region

#End Region

End Class
