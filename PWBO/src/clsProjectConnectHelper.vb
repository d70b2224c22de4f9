' Connects a set of project nodes one after another and reports one Boolean result for the whole
' request. Start registers a helper in the shared m_ConnectCol, where CancelAction can find it by
' its AsyncResult, and calls Connect. Connect builds and validates the queue, then opens a
' progress window whose START callback begins the chain. ConnectNextNode and ProjectNode_Connect
' then alternate, one BeginConnect at a time, until the queue empties or a node fails. Each path
' that completes the request first swaps m_Result to Nothing under m_LockObject, so finishing,
' cancelling and a failed start complete it at most once.
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5


Friend Class clsProjectConnectHelper
    Inherits clsPWBase

    ''' <summary>
    ''' Helpers whose request is still running. The list keeps them reachable for CancelAction, and
    ''' each helper removes itself in Dispose.
    ''' </summary>
    Private Shared m_ConnectCol As List(Of clsProjectConnectHelper) = Nothing

    Private m_NodeId As String
    Private m_ChildFlag As Boolean
    Private m_Invokeid As String
    Private m_Project As clsProject = Nothing
    Private m_Verbose As Boolean
    Private m_Progress As clsProgressAction
    ''' <summary>
    ''' Nodes still to be connected, ancestors ahead of descendants. It becomes Nothing once the
    ''' request has finished or been cancelled.
    ''' </summary>
    Private m_Col As List(Of IQuaneVelProjectNode) = Nothing
    ''' <summary>
    ''' Node whose BeginConnect is outstanding. ProjectNode_Connect and StartCancelAction each take
    ''' it under m_LockObject, so only one of them reports that node.
    ''' </summary>
    Private m_CurrentNode As IQuaneVelProjectNode = Nothing
    Private m_CurrentResult As IAsyncResult = Nothing
    ''' <summary>
    ''' The caller's result. Whichever path sets this to Nothing under m_LockObject is the one that
    ''' completes it.
    ''' </summary>
    Private m_Result As AsyncResult(Of Boolean) = Nothing
    Private m_LockObject As New Object

    Shared Sub New()
        m_ConnectCol = New List(Of clsProjectConnectHelper)
    End Sub
    Private Sub New(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))
        MyBase.new()
        m_Invokeid = invokeid
        m_NodeId = nodeid
        m_ChildFlag = childflag
        m_Verbose = verbose
        m_Result = result
        m_Project = project
    End Sub
    ''' <summary>
    ''' The helper is unregistered and its progress window disposed only when disposing is True; in
    ''' both cases the references are cleared and True is returned.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim ToRet As Boolean = False
        If disposing Then
            SyncLock m_ConnectCol
                If m_ConnectCol.Contains(Me) Then
                    m_ConnectCol.Remove(Me)
                End If
            End SyncLock
            Try
                If m_Progress IsNot Nothing Then
                    m_Progress.Dispose()
                End If

                ToRet = True
            Catch ex As Exception
                PWDebug.ShowException(ex)
            End Try
        Else
            ToRet = True
        End If
        ToRet = True
        If ToRet = True Then
            SyncLock m_LockObject
                m_Col = Nothing
                m_Progress = Nothing
                m_CurrentNode = Nothing
                m_Result = Nothing
                m_Project = Nothing
            End SyncLock
        End If

        Return ToRet
    End Function
    ''' <summary>
    ''' If Connect throws, the helper is taken out of the registry again before the exception
    ''' reaches the caller.
    ''' </summary>
    Friend Shared Sub Start(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))
        Dim NewConnect As clsProjectConnectHelper = Nothing
        NewConnect = New clsProjectConnectHelper(project, invokeid, nodeid, childflag, verbose, result)
        SyncLock m_ConnectCol
            m_ConnectCol.Add(NewConnect)
        End SyncLock

        Try
            NewConnect.Connect()
        Catch ex As Exception
            SyncLock m_ConnectCol
                m_ConnectCol.Remove(NewConnect)
            End SyncLock
            Throw ex
        End Try

    End Sub
    ''' <summary>
    ''' Offers ar to each running helper and stops at the first one that owns it. The Exit For right
    ''' after a True return matters: that helper has already removed itself from m_ConnectCol
    ''' through Dispose on this same thread, where the reentrant SyncLock lets it in. Moving on
    ''' through the changed list would throw.
    ''' </summary>
    Friend Shared Sub CancelAction(ByVal ar As IAsyncResult)
        SyncLock m_ConnectCol
            For Each CurrentConnect As clsProjectConnectHelper In m_ConnectCol
                If CurrentConnect.StartCancelAction(ar) = True Then Exit For
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns False unless ar is this helper's result. Otherwise it completes that result with
    ''' False, reports the node in progress and every queued node to the project as not connected,
    ''' and disposes. A later ProjectNode_Connect then finds m_CurrentNode empty and reports
    ''' nothing.
    ''' </summary>
    Private Function StartCancelAction(ByVal ar As IAsyncResult) As Boolean
        Dim ToRet As Boolean = False
        Dim CancelResult As AsyncResult(Of Boolean) = Nothing
        Dim PendingNode As IQuaneVelProjectNode = Nothing
        SyncLock m_LockObject
            If ar Is m_Result Then
                PendingNode = m_CurrentNode
                m_CurrentNode = Nothing
                m_CurrentResult = Nothing
                CancelResult = m_Result
                m_Result = Nothing
                ToRet = True
            End If
        End SyncLock
        If CancelResult IsNot Nothing Then
            Dim NodeCol As List(Of IQuaneVelProjectNode) = Nothing
            CancelResult.SetAsCompleted(False, False)
            SyncLock m_LockObject
                NodeCol = m_Col
                m_Col = Nothing
            End SyncLock
            If PendingNode IsNot Nothing Then
                m_Project.OnConnectNode(m_Invokeid, PendingNode, False, Nothing)
            End If
            If NodeCol IsNot Nothing Then
                For Each CurrentNode As IQuaneVelProjectNode In NodeCol
                    m_Project.OnConnectNode(m_Invokeid, CurrentNode, False, Nothing)
                Next
            End If
            Dispose()
        End If
        Return ToRet
    End Function
    ''' <summary>
    ''' With an empty nodeid, queues every project node that is not Closing and supports the Connect
    ''' use case. Otherwise it queues the given node, then walks its first-parent chain up to a root
    ''' and inserts each ancestor at the front. Example: D under B under A gives A, B, D, so parents
    ''' connect first. An ancestor that fails the checks is left out, but the walk continues above
    ''' it. If D itself fails them, nothing is queued.
    ''' </summary>
    Private Sub Connect()
        Dim ErrorException As System.Exception = Nothing
        Dim NewNode As IQuaneVelProjectNode
        Dim col As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelProjectNode) = PWBO.Project.Collection
        m_Col = New List(Of IQuaneVelProjectNode)
        If m_NodeId = "" Then
            For Each CurrentNode As IQuaneVelProjectNode In col
                If CurrentNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing And CurrentNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing _
                    And CurrentNode.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Connect) = True Then
                    m_Col.Add(CurrentNode)
                End If
            Next
        Else
            NewNode = PWBO.Project.GetProjectNode(m_NodeId)
            If NewNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing And NewNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing _
                And NewNode.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Connect) = True Then
                m_Col.Add(NewNode)
                While NewNode.Parents.Count <> 0
                    NewNode = NewNode.Parents(0)
                    If NewNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing And NewNode.OnlineState <> QuaneVelEnumNodeOnlineState.Closing _
                        And NewNode.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Connect) = True Then
                        m_Col.Insert(0, NewNode)
                    End If
                End While
            End If
        End If
        ' If any node fails validation, nothing is connected and the request completes with
        ' QuaneVelExceptionValidCancel.
        For Each CheckerNode As IQuaneVelProjectNode In m_Col
            If m_Project.ConnectNodeValid(m_Invokeid, CheckerNode) = False Then
                m_Col.Clear()
                ErrorException = New PWid.Exceptions.QuaneVelExceptionValidCancel
                Exit For
            End If
        Next
        If m_Col.Count > 0 Then
            ' From here the progress action drives the chain through ConnectCallback; m_Progress
            ' is disposed in Dispose.
            m_Progress = New clsProgressAction(AddressOf ConnectCallback, Me, MainLanguage.GetString(TypeName(Me), "Connect", "Verbindung aufbauen"), True, m_Verbose)
            ' A progress action that does not start is treated as a cancel: the result completes
            ' with False and the nodes are reported as not connected.
            If m_Progress.Start = False Then
                ' ActionCancel
                Dim ToCancel As AsyncResult(Of Boolean) = Nothing
                Dim NodeCol As List(Of IQuaneVelProjectNode) = Nothing
                SyncLock m_LockObject
                    ToCancel = m_Result
                    m_Result = Nothing
                    NodeCol = m_Col
                    m_Col = Nothing
                End SyncLock
                If ToCancel IsNot Nothing Then
                    ToCancel.SetAsCompleted(False, False)
                End If
                If NodeCol IsNot Nothing Then
                    For Each CurrentNode As IQuaneVelProjectNode In NodeCol
                        m_Project.OnConnectNode(m_Invokeid, CurrentNode, False, Nothing)
                    Next
                End If
                Dispose()
            End If
        Else
            '***************************************************************************************************************
            ' Success
            '***************************************************************************************************************
            Dim ToSucess As AsyncResult(Of Boolean) = Nothing
            ' Reached with an empty queue. If no node qualified, the request completes with True;
            ' if validation cleared the queue, it completes with QuaneVelExceptionValidCancel.
            SyncLock m_LockObject
                ToSucess = m_Result
                m_Result = Nothing
            End SyncLock
            If ToSucess IsNot Nothing Then
                If ErrorException Is Nothing Then
                    ToSucess.SetAsCompleted(True, False)
                Else
                    ToSucess.SetAsCompleted(ErrorException, False)
                End If
            End If
            Dispose()
        End If
    End Sub
    ''' <summary>
    ''' STOPVALID handler, which asks the user whether to stop. Yes cancels through CancelAction and
    ''' allows the stop. No still allows it when m_Result is already Nothing, that is, when the
    ''' request has already been completed by another path.
    ''' </summary>
    Private Function ConnectCallbackStopValid() As Boolean
        Dim ToRet As Boolean = False
        If ShowMessage(MSG_STOP_CONNECT, QuaneVelEnumMessageTypes.Question Or QuaneVelEnumMessageTypes.YesNo Or QuaneVelEnumMessageTypes.Default2, 0, "") = QuaneVelEnumMessageReturn.Yes Then
            ToRet = True
        End If
        If ToRet = True Then
            CancelAction(m_Result)
        Else
            If m_Result Is Nothing Then
                ToRet = True
            End If
        End If
        Return ToRet
    End Function
    ''' <summary>
    ''' START handler. Example: with 3 queued nodes, Max becomes 5 and the bar starts at 1. It
    ''' returns False when the queue is empty.
    ''' </summary>
    Private Function ConnectCallbackStart() As Boolean
        Dim ToRet As Boolean = False
        If m_Col.Count > 0 Then
            m_Progress.Max = m_Col.Count + 2
            m_Progress.SetState(1, "")
            ConnectNextNode(True, Nothing)
            ToRet = True
        End If
        Return ToRet
    End Function
    ''' <summary>
    ''' Removes the head of the queue under the lock. It returns False once the queue is empty or
    ''' has been taken by a cancel or finish, which ends the loop in ConnectNextNode.
    ''' </summary>
    Private Function TakeNextNode(ByRef node As IQuaneVelProjectNode) As Boolean
        Dim ToRet As Boolean = False
        SyncLock m_LockObject
            If m_Col IsNot Nothing AndAlso m_Col.Count > 0 Then
                node = m_Col(0)
                m_Col.RemoveAt(0)
                ToRet = True
            End If
        End SyncLock
        Return ToRet
    End Function
    ''' <summary>
    ''' Any callback type other than STOPVALID and START returns False.
    ''' </summary>
    Private Function ConnectCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
        Dim ToRet As Boolean = False
        Select Case state
            Case clsProgressAction.CALLBACK_TYPE.STOPVALID
                ToRet = ConnectCallbackStopValid()
            Case clsProgressAction.CALLBACK_TYPE.START
                ToRet = ConnectCallbackStart()
        End Select

        Return ToRet
    End Function
    ''' <summary>
    ''' Continues after the previous node. When success is False, no further node is taken and the
    ''' request finishes with the exception or False. Otherwise, nodes that are not Offline are
    ''' reported as connected without a connect call, and the first Offline node is connected
    ''' asynchronously, so the chain then waits for ProjectNode_Connect. Example: for the queue A
    ''' (online), B (offline), C, node A is reported, CurrentCount is 2 at B, the bar moves from 1
    ''' to 3 with B's caption, and C stays queued.
    ''' </summary>
    Private Sub ConnectNextNode(ByVal success As Boolean, ByVal exception As System.Exception)
        If IsDisposed = False Then
            Dim Finished As Boolean = True
            If success = True Then
                Dim CurrentCount As Integer = 0
                Dim NewNode As IQuaneVelProjectNode = Nothing
                While TakeNextNode(NewNode)
                    CurrentCount += 1
                    If NewNode.OnlineState = QuaneVelEnumNodeOnlineState.Offline Or NewNode.OnlineState = QuaneVelEnumNodeOnlineState.Offline Then
                        Exit While
                    End If
                    m_Project.OnConnectNode(m_Invokeid, NewNode, True, Nothing)
                    NewNode = Nothing
                End While
                If NewNode IsNot Nothing Then
                    m_Progress.SetState(m_Progress.CurrentValue + CurrentCount, NewNode.Caption)
                    SyncLock m_LockObject
                        m_CurrentNode = NewNode
                        m_CurrentResult = CType(NewNode, IQuaneVelProjectNodeInt).BeginConnect(m_Verbose, AddressOf ProjectNode_Connect, Nothing)
                        ' A missing IAsyncResult turns into a failure for this node, so Finished
                        ' stays True and the request ends with that exception.
                        If m_CurrentResult Is Nothing Then
                            m_CurrentNode = Nothing
                            exception = New QuaneVelException("Unexpected error BeginConnect does not return a result")
                            success = False
                        Else
                            Finished = False
                        End If
                    End SyncLock
                    If success = False Then
                        m_Project.OnConnectNode(m_Invokeid, NewNode, False, exception)
                    End If
                End If
            End If
            ' Also reached when the queue ran out with success True, which completes the request
            ' with True. If a cancel has already taken m_Result, nothing is done here.
            If Finished = True Then
                Dim ColNodes As List(Of IQuaneVelProjectNode) = Nothing
                Dim ToComplete As AsyncResult(Of Boolean) = Nothing
                SyncLock m_LockObject
                    ColNodes = m_Col
                    m_Col = Nothing
                    ToComplete = m_Result
                    m_Result = Nothing
                End SyncLock
                If ToComplete IsNot Nothing Then
                    ' The window is closed before the caller learns of the end, so its next modal window is not opened inside this one.
                    If IsDisposed = False Then m_Progress.UnloadWindow()
                    If exception Is Nothing Then
                        ToComplete.SetAsCompleted(success, False)
                    Else
                        ' Only unexpected errors are shown, and only in verbose mode; user cancels
                        ' and user messages go to the caller without a dialog.
                        If m_Verbose = True And TypeOf exception Is QuaneVelExceptionUserCancel = False And TypeOf exception Is QuaneVelExceptionUserMessage = False Then
                            PWDebug.ShowException(exception)
                        End If
                        ToComplete.SetAsCompleted(exception, False)
                    End If
                    ' Nodes left unreached after a failure are reported as not connected.
                    If ColNodes IsNot Nothing Then
                        For Each CurrentNode As IQuaneVelProjectNode In ColNodes
                            m_Project.OnConnectNode(m_Invokeid, CurrentNode, False, Nothing)
                        Next
                    End If
                    If IsDisposed = False Then
                        Dispose()
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Completion callback for BeginConnect. If a cancel has already taken m_CurrentNode, nothing
    ''' is ended or reported. Otherwise the outcome of EndConnect, with a thrown exception counted
    ''' as failure, is reported for that node and passed to ConnectNextNode, so one failure stops
    ''' the chain.
    ''' </summary>
    Private Sub ProjectNode_Connect(ByVal result As IAsyncResult)
        Try
            PWDebug.TraceIn()
            If Me.IsDisposed = False Then
                Dim success As Boolean = False
                Dim exception As System.Exception = Nothing
                Dim ConnectNode As IQuaneVelProjectNodeInt = Nothing
                SyncLock m_LockObject
                    If m_CurrentNode IsNot Nothing Then
                        ConnectNode = CType(m_CurrentNode, IQuaneVelProjectNodeInt)
                        m_CurrentNode = Nothing
                        m_CurrentResult = Nothing
                    End If
                End SyncLock
                If ConnectNode IsNot Nothing Then
                    Try
                        success = ConnectNode.EndConnect(result)
                    Catch ex As Exception
                        exception = ex
                        success = False
                    End Try
                    m_Project.OnConnectNode(m_Invokeid, ConnectNode, success, exception)

                    ConnectNextNode(success, exception)
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

End Class
