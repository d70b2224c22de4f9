' Disconnects online project nodes asynchronously, one at a time, for a caller that holds a
' PWUtil5.AsyncResult(Of Boolean). Start creates a helper and registers it in a shared list.
' Disconnect then collects the nodes, has the project validate each one and starts a progress
' action, whose START callback begins the chain. Each node's BeginDisconnect completes in
' ProjectNode_Disconnect, which reports to the project and calls DisconnectNextNode until the list
' is empty, then completes the caller's result and disposes. CancelAction finds a helper by its
' result and ends it early, and every path takes m_Result and clears it under m_LockObject before
' completing it.
Imports System.Collections.ObjectModel

Friend Class clsProjectDisconnectHelper
    Inherits PWUtil5.clsPWBase

    'Static containing all instantiated helpers
    Private Shared m_DisconnectCol As List(Of clsProjectDisconnectHelper) = Nothing

    Private m_NodeId As String
    Private m_Verbose As Boolean
    Private m_Project As clsProject = Nothing
    ''' <summary>
    ''' The caller's result. Whichever path completes it first takes it and sets the field to
    ''' Nothing under m_LockObject, so a later path finds Nothing.
    ''' </summary>
    Private m_Result As PWUtil5.AsyncResult(Of Boolean) = Nothing
    Private m_Progress As clsProgressAction = Nothing
    ''' <summary>
    ''' Nodes still waiting to be disconnected. They are consumed from index 0, and
    ''' AddToDisconnectCol inserts at the front, so the nodes added last are handled first.
    ''' </summary>
    Private m_Col As List(Of PWID.Interfaces.IQuaneVelProjectNode) = Nothing
    ''' <summary>
    ''' Node whose BeginDisconnect is outstanding. Cancel clears it, so the completion callback then
    ''' ignores that node.
    ''' </summary>
    Private m_CurrentNode As PWID.Interfaces.IQuaneVelProjectNode = Nothing
    Private m_CurrentResult As IAsyncResult
    Private m_InvokeId As String = ""
    ''' <summary>
    ''' Guards m_Result, m_Col, m_CurrentNode and m_CurrentResult between the cancel path and the
    ''' disconnect completion callback.
    ''' </summary>
    Private m_LockObject As Object = New Object

    Shared Sub New()
        m_DisconnectCol = New Global.System.Collections.Generic.List(Of clsProjectDisconnectHelper)()
    End Sub

    ''' <summary>
    ''' Private, so every instance comes from Start and is registered in m_DisconnectCol.
    ''' </summary>
    Private Sub New(project As clsProject, invokeid As String, nodeid As String, verbose As Boolean, result As PWUtil5.AsyncResult(Of Boolean))
        m_InvokeId = invokeid
        m_NodeId = nodeid
        m_Verbose = verbose
        m_Result = result
        m_Project = project
    End Sub

    ''' <summary>
    ''' Unregisters the helper, disposes the progress action and drops all references. The result is
    ''' always True.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim disposed As Boolean = False

        If disposing Then
            ' If the helper was already removed, for example by the exception path in Start,
            ' nothing is removed here.
            SyncLock m_DisconnectCol
                If (m_DisconnectCol.Contains(Me) = True) Then
                    m_DisconnectCol.Remove(Me)
                End If
            End SyncLock

            Try
                If Not m_Progress Is Nothing Then m_Progress.Dispose()
                disposed = True
            Catch ex As Exception
                PWUtil5.PWDebug.ShowException(ex)
            End Try
        Else
            disposed = True
        End If

        ' Forced to True whatever the branch did, so the references below are always cleared, even
        ' when disposing the progress action threw.
        disposed = True

        If disposed = True Then
            SyncLock m_LockObject
                m_Col = Nothing
                m_Progress = Nothing
                m_CurrentNode = Nothing

                m_Result = Nothing
                m_Project = Nothing
            End SyncLock
        End If

        Dispose = disposed
    End Function

#Region "Provide disconnecting nodes"
    ''' <summary>
    ''' The helper is registered before Disconnect runs, so it can be found by CancelAction. If
    ''' Disconnect throws, the helper is unregistered again and the exception goes to the caller of
    ''' Start.
    ''' </summary>
    Friend Shared Sub Start(project As clsProject, invokeid As String, nodeid As String, verbose As Boolean, result As PWUtil5.AsyncResult(Of Boolean))
        Dim helper As clsProjectDisconnectHelper = Nothing
        helper = New clsProjectDisconnectHelper(project, invokeid, nodeid, verbose, result)
        SyncLock m_DisconnectCol
            m_DisconnectCol.Add(helper)
        End SyncLock

        Try
            helper.Disconnect()
        Catch ex As Exception
            SyncLock m_DisconnectCol
                m_DisconnectCol.Remove(helper)
            End SyncLock
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Stops at the first helper whose result is ar. The exit right after a match matters: the
    ''' match disposes that helper and removes it from the list being enumerated here. The registry
    ''' lock is taken again in Dispose, on the same thread.
    ''' </summary>
    Friend Shared Sub CancelAction(ar As IAsyncResult)
        SyncLock m_DisconnectCol
            For Each helper As clsProjectDisconnectHelper In m_DisconnectCol
                If helper.StartCancelAction(ar) = True Then
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only matches when ar is this helper's current result. The caller's result then completes
    ''' with False. The pending node and the remaining queued nodes are reported to the project as
    ''' not disconnected, and the helper is disposed.
    ''' </summary>
    Private Function StartCancelAction(ar As IAsyncResult) As Boolean
        Dim found As Boolean = False
        Dim result As PWUtil5.AsyncResult(Of Boolean) = Nothing
        Dim currentnode As PWID.Interfaces.IQuaneVelProjectNode = Nothing
        SyncLock m_LockObject
            If ar Is m_Result Then
                'Set CurrentNode and result to nothing, because of Cancel. We do not started anymore
                currentnode = m_CurrentNode
                m_CurrentNode = Nothing
                ' Clearing these makes ProjectNode_Disconnect ignore the completion of the
                ' BeginDisconnect that is still pending.
                m_CurrentResult = Nothing

                result = m_Result
                m_Result = Nothing

                found = True
            End If
        End SyncLock

        If Not result Is Nothing Then
            Dim col As List(Of PWID.Interfaces.IQuaneVelProjectNode) = Nothing

            result.SetAsCompleted(False, False)

            If Not currentnode Is Nothing Then
                m_Project.OnDisconnectNode(m_InvokeId, currentnode, False, Nothing)
            End If

            SyncLock m_LockObject
                col = m_Col
                m_Col = Nothing
            End SyncLock

            If Not col Is Nothing Then
                For Each node As PWID.Interfaces.IQuaneVelProjectNode In col
                    m_Project.OnDisconnectNode(m_InvokeId, node, False, Nothing)
                Next
            End If
            Dispose()
        End If

        Return found
    End Function

#End Region

#Region "Disconnect function"
    Private Sub Disconnect()
        Dim ex As Exception = Nothing

        'Do not include detached devices; otherwise they have to be attached before disconnect can be done
        Dim sourcecol As ReadOnlyCollection(Of PWID.Interfaces.IQuaneVelProjectNode) = PWBO.Project.Collection
        m_Col = New List(Of PWID.Interfaces.IQuaneVelProjectNode)

        ' An empty id means the whole project; otherwise it means the single node with that id and
        ' its subtree.
        If m_NodeId = "" Then
            Dim connecteddevice As Boolean = False
            ' Nodes are collected only if at least one node in the collection is Online or Partial
            ' and supports ParameterOnline. Otherwise m_Col stays empty and the result completes
            ' with True.
            For Each rootnode As PWID.Interfaces.IQuaneVelProjectNode In sourcecol
                If (rootnode.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online _
                    Or rootnode.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Partial) _
                    And rootnode.CatalogueObject.UseCaseSupported(PWID.Enumerations.QuaneVelEnumDeviceUseCase.ParameterOnline) Then

                    connecteddevice = True
                    Exit For
                End If
            Next

            If connecteddevice = True Then
                For Each rootnode As PWID.Interfaces.IQuaneVelProjectNode In sourcecol
                    ' Only parentless nodes start the recursion; AddToDisconnectCol walks down to
                    ' their children.
                    If rootnode.Parents.Count = 0 Then
                        AddToDisconnectCol(rootnode)
                    End If
                Next
            End If
        Else
            Dim node As PWID.Interfaces.IQuaneVelProjectNode = PWBO.Project.GetProjectNode(m_NodeId)
            If (node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online _
                Or node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Partial) _
                And node.CatalogueObject.UseCaseSupported(PWID.Enumerations.QuaneVelEnumDeviceUseCase.ParameterOnline) Then

                AddToDisconnectCol(node)
            End If
        End If

        'Check for exclusiv action
        For Each node As PWID.Interfaces.IQuaneVelProjectNode In m_Col
            ' A single rejected node cancels the whole action. The list is cleared and the caller
            ' gets QuaneVelExceptionValidCancel.
            If m_Project.DisconnectNodeValid(m_InvokeId, node) = False Then
                m_Col.Clear()
                ex = New PWID.Exceptions.QuaneVelExceptionValidCancel
                Exit For
            End If
        Next

        ' From here each outcome settles the result: queued nodes run through the progress action,
        ' and an empty list completes at once.
        If m_Col.Count > 0 Then
            m_Progress = New clsProgressAction(AddressOf DisconnectCallback, Me, MainLanguage.GetString(TypeName(Me), "Disconnect", "Verbindung trennen"), True, m_Verbose)
            ' If the progress action does not start, the caller's result completes with False, the
            ' nodes are reported as not disconnected and the helper is released.
            If (Not m_Progress.Start()) Then
                Dim result As PWUtil5.AsyncResult(Of Boolean) = Nothing
                Dim col As List(Of PWID.Interfaces.IQuaneVelProjectNode) = Nothing
                SyncLock m_LockObject
                    result = m_Result
                    m_Result = Nothing
                    col = m_Col
                    m_Col = Nothing
                End SyncLock
                If Not result Is Nothing Then result.SetAsCompleted(False, False)
                If Not col Is Nothing Then
                    For Each node As PWID.Interfaces.IQuaneVelProjectNode In col
                        m_Project.OnDisconnectNode(m_InvokeId, node, False, Nothing)
                    Next
                End If
                Dispose()
            End If
        Else
            'Complete async result with error
            Dim result As PWUtil5.AsyncResult(Of Boolean) = Nothing
            SyncLock m_LockObject
                result = m_Result
                m_Result = Nothing
            End SyncLock
            If Not result Is Nothing Then
                ' An empty list with no rejection counts as success (True). A validation rejection
                ' completes the result with the exception.
                If ex Is Nothing Then
                    result.SetAsCompleted(True, False)
                Else
                    result.SetAsCompleted(ex, False)
                End If
            End If
            Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Walks only through Online or Partial nodes, so an offline node cuts off its whole subtree. A
    ''' node that doesn't support ParameterOnline is not queued, but its children are still visited.
    ''' Because each queued node goes to the front, descendants come before their ancestors.
    ''' Example: online R with child A with child B gives [R], then [A,R], then [B,A,R], so the
    ''' order of disconnection is B, A, R.
    ''' </summary>
    Private Sub AddToDisconnectCol(ByVal node As PWID.Interfaces.IQuaneVelProjectNode)

        If (node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online _
            Or node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Partial) _
            Then

            If node.CatalogueObject.UseCaseSupported(PWID.Enumerations.QuaneVelEnumDeviceUseCase.ParameterOnline) Then
                If m_Col.Count = 0 Then
                    m_Col.Add(node)
                Else
                    m_Col.Insert(0, node)
                End If
            End If
            For i As Integer = 0 To node.Children.Count - 1
                AddToDisconnectCol(node.Children(i))
            Next
        End If
    End Sub

#End Region

#Region "Callback"
    ''' <summary>
    ''' STOPVALID: if the user confirms, CancelAction completes and disposes this helper, and True
    ''' lets the progress stop. If the user declines, True is returned only when m_Result is already
    ''' Nothing, that is, the action has already ended.
    ''' </summary>
    Private Function DisConnectCallbackStopValid() As Boolean
        Dim ret As Boolean = False

        If (ShowMessage(MSG_STOP_DISCONNECT, PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo Or PWID.Enumerations.QuaneVelEnumMessageTypes.Question, 0, "") = PWID.Enumerations.QuaneVelEnumMessageReturn.Yes) Then
            ret = True
        End If
        If ret = True Then
            CancelAction(m_Result)
        Else
            'Do not stop if m_Result is already set to nothing --> Stop Function
            If m_Result Is Nothing Then
                ret = True
            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' START: Max is the node count plus 2, and the state starts at 1. Each node that is actually
    ''' started advances it by one. Example: 3 nodes give Max 5 and the values 2, 3 and 4. An empty
    ''' list returns False.
    ''' </summary>
    Private Function DisConnectCallbackStart() As Boolean
        Dim ret As Boolean = False

        If m_Col.Count > 0 Then
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            DisconnectNextNode(True, False, Nothing)
            ret = True
        Else
            ret = False
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Only STOPVALID and START do any work; every other callback type returns False.
    ''' </summary>
    Private Function DisconnectCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim ret As Boolean = False

        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                ret = DisConnectCallbackStopValid()
            Case clsProgressAction.CALLBACK_TYPE.START
                ret = DisConnectCallbackStart()
            Case Else
                'call in mode CALLBACK_TYPE_CANCEL and NO_ doesn't need to do anything
        End Select

        Return ret
    End Function
#End Region

#Region "Disconnect next node"
    ''' <summary>
    ''' Called first from START and then after each node completes. With success False, it skips
    ''' straight to completion. With retry, it restarts m_CurrentNode without advancing the
    ''' progress.
    ''' </summary>
    Private Sub DisconnectNextNode(ByVal success As Boolean, ByVal retry As Boolean, ByVal [exception] As Exception)
        If Not IsDisposed Then
            Dim finished As Boolean = True
            'Next Node
            If success = True Then
                'OK Next node can be disconnected
                Dim node As PWID.Interfaces.IQuaneVelProjectNode = Nothing
                If retry = True Then
                    node = m_CurrentNode
                Else
                    ' A node that is no longer Online or Partial when its turn comes is reported
                    ' as disconnected (True) and skipped.
                    Do While m_Col.Count > 0
                        'Next node prepared
                        node = m_Col(0)
                        m_Col.RemoveAt(0)
                        If (node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Online _
                            Or node.OnlineState = PWID.Enumerations.QuaneVelEnumNodeOnlineState.Partial) Then
                            'current node is online --> exit loop
                            Exit Do
                        Else
                            'The node is already offline
                            m_Project.OnDisconnectNode(m_InvokeId, node, True, Nothing)
                        End If

                        ' If the list runs out, node stays Nothing, finished stays True, and the
                        ' action completes.
                        node = Nothing
                    Loop
                End If

                If Not node Is Nothing Then
                    'Next node should be disconnected or async call repeats
                    m_Progress.SetState(m_Progress.CurrentValue + If(retry, 0, 1), node.Caption)

                    SyncLock m_LockObject
                        m_CurrentNode = node
                        ' Started under the lock so that a cancel sees either the new node with
                        ' its result or neither.
                        m_CurrentResult = CType(node, PWID.Intern.Interfaces.IQuaneVelProjectNodeInt).BeginDisconnect(retry, m_Verbose, AddressOf Me.ProjectNode_Disconnect, Nothing)
                        ' With no async result, the node is reported as failed and the jump goes
                        ' to completion with finished still True. Leaving the SyncLock block this
                        ' way releases the lock.
                        If m_CurrentResult Is Nothing Then
                            m_CurrentNode = Nothing
                            [exception] = New PWID.Exceptions.QuaneVelException("Unexpected error BeginDisconnect does not return a result")
                            success = False
                            m_Project.OnDisconnectNode(m_InvokeId, node, False, [exception])
                            GoTo CompleteAction
                        End If
                        ' The action now continues in ProjectNode_Disconnect when BeginDisconnect
                        ' completes.
                        finished = False
                    End SyncLock
                End If
            End If
CompleteAction:
            ' Reached when the list is exhausted, when a node failed, or when BeginDisconnect
            ' returned Nothing.
            If finished = True Then
                'Not started or completed without error
                Dim col As List(Of PWID.Interfaces.IQuaneVelProjectNode) = Nothing
                Dim result As PWUtil5.AsyncResult(Of Boolean) = Nothing
                SyncLock m_LockObject
                    col = m_Col
                    m_Col = Nothing
                    result = m_Result
                    m_Result = Nothing
                End SyncLock

                ' The window is closed before the caller learns of the end, so its next modal window is not opened inside this one.
                If Not IsDisposed Then m_Progress.UnloadWindow()
                If [exception] Is Nothing Then
                    result.SetAsCompleted(success, False)
                Else
                    ' In verbose mode the exception is shown, except for the user-cancel and
                    ' user-message exception types.
                    If (m_Verbose = True) Then
                        If (TypeOf [exception] Is PWID.Exceptions.QuaneVelExceptionUserCancel) = False _
                            And (TypeOf [exception] Is PWID.Exceptions.QuaneVelExceptionUserMessage) = False Then

                            PWUtil5.PWDebug.ShowException([exception])
                        End If
                    End If

                    result.SetAsCompleted([exception], False)
                End If

                ' The list is non-empty only when a failure stopped the chain. The nodes never
                ' attempted are reported with success False.
                If Not col Is Nothing Then
                    'complete all disconnected nodes
                    For Each node As PWID.Interfaces.IQuaneVelProjectNode In col
                        m_Project.OnDisconnectNode(m_InvokeId, node, False, Nothing)
                    Next
                End If

                If Not IsDisposed Then
                    Dispose()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Completion callback of BeginDisconnect. It does nothing after Dispose, or after a cancel has
    ''' cleared m_CurrentNode.
    ''' </summary>
    Public Sub ProjectNode_Disconnect(ByVal result As IAsyncResult)
        Try
            PWUtil5.PWDebug.TraceIn()
            If Not IsDisposed AndAlso (Not m_CurrentNode Is Nothing) Then
                'Node could be deleted, because canceled
                Dim success As Boolean = False
                Dim [exception] As Exception = Nothing
                Dim node As PWID.Intern.Interfaces.IQuaneVelProjectNodeInt = Nothing
                Dim retry As Boolean = False
                Dim project As clsProject = Nothing
                SyncLock m_LockObject
                    If (Not m_CurrentNode Is Nothing) Then
                        ' Taking the node and clearing it under the lock means a cancel arriving
                        ' now won't report the node a second time.
                        node = CType(m_CurrentNode, PWID.Intern.Interfaces.IQuaneVelProjectNodeInt)
                        m_CurrentNode = Nothing
                        ' A local copy is kept because a concurrent cancel can dispose the helper
                        ' and set m_Project to Nothing.
                        project = m_Project
                    End If
                End SyncLock

                If node IsNot Nothing Then
                    Try
                        ' An exception from EndDisconnect is kept and treated as failure; it is
                        ' not thrown.
                        success = node.EndDisconnect(result)
                    Catch ex As Exception
                        [exception] = ex
                        success = False
                    End Try

                    If Not success Then
                        'We have a problem set message
                        Dim message As String = ""
                        If [exception] Is Nothing Then
                            ' Fallback text for when EndDisconnect returned False without
                            ' throwing.
                            message = "Function Disconnect failed"
                        Else
                            message = [exception].Message
                        End If

                        If (ShowMessage(MSG_DISCONNECT_NOT_POSSIBLE, PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo Or PWID.Enumerations.QuaneVelEnumMessageTypes.Question, 0, message) = PWID.Enumerations.QuaneVelEnumMessageReturn.Yes) Then
                            ' If the user chooses to retry, the failure is turned into success
                            ' with retry set. The project is not notified, and DisconnectNextNode
                            ' starts the same node again.
                            retry = True
                            success = True

                            SyncLock m_LockObject
                                m_CurrentNode = node
                            End SyncLock
                        End If
                    End If

                    ' On a retry the project is not notified, because the same node is started
                    ' again.
                    If retry = False Then
                        'Complete nodeaction which started this action
                        project.OnDisconnectNode(m_InvokeId, node, success, [exception])
                    End If

                    'Next device
                    DisconnectNextNode(success, retry, [exception])
                End If
            End If
            PWUtil5.PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region
End Class
