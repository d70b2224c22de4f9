' Uploads a project node, or with an empty node id every root node, together with its subtree when
' childflag is set. Nodes go one at a time inside a progress window, and the outcome is reported
' through an AsyncResult(Of Boolean). Start registers each helper in a shared list, so
' CancelAction can find the run that owns a given result. Upload fills m_Col, and the window's
' START callback calls UploadNextNode, which connects an offline node if the user agrees and
' begins its upload. ProjectNode_Upload ends that upload, reports the node to the project and
' continues. A failure, a cancel or the end of the queue closes the window, completes the result,
' reports each node still queued as not uploaded and disposes the helper.
Imports System.Collections.ObjectModel
Imports PWUtil5
Imports System.Runtime.InteropServices
Imports PWUtil5.Resources
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces

Friend Class clsProjectUploadHelper

  Inherits clsPWBase

  ''' <summary>
  ''' Holds each helper from Start until Dispose and is locked on itself. CancelAction walks a copy,
  ''' because a cancel disposes the helper and so removes it from this list.
  ''' </summary>
  Private Shared m_UploadCol As New List(Of clsProjectUploadHelper)

  Private m_NodeId As String
  Private m_Verbose As Boolean
  Private m_Project As clsProject = Nothing
  Private m_ChildFlag As Boolean
  ''' <summary>
  ''' Each ending path takes the result out under m_LockObject and sets the field to Nothing before
  ''' completing it, so it is completed once only. After that, StartCancelAction no longer matches
  ''' this helper.
  ''' </summary>
  Private m_Result As AsyncResult(Of Boolean) = Nothing
  Private m_Progress As clsProgressAction
  Private m_Col As List(Of IQuaneVelProjectNode) = Nothing
  Private m_InvokeId As String = ""
  Private m_CurrentNode As IQuaneVelProjectNode = Nothing
  ''' <summary>
  ''' Pending upload of m_CurrentNode. Both are set and cleared together under m_LockObject, so a
  ''' cancel can call CancelUpload on the right node.
  ''' </summary>
  Private m_CurrentResult As IAsyncResult = Nothing
  Private m_LockObject As New Object

  Private Sub New(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))
    m_NodeId = nodeid
    m_ChildFlag = childflag
    m_Verbose = verbose
    m_InvokeId = invokeid
    m_Project = project
    m_Result = result
  End Sub

  ''' <summary>
  ''' Leaves the shared list first, so CancelAction no longer finds it. ret is True on every path,
  ''' so the fields are always cleared under the lock.
  ''' </summary>
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

    Dim ret As Boolean = False

    If disposing Then
      SyncLock m_UploadCol
        If m_UploadCol.Contains(Me) Then m_UploadCol.Remove(Me)
      End SyncLock
      Try
        If Not m_Progress Is Nothing Then m_Progress.Dispose()
        ret = True
      Catch ex As Exception
        PWDebug.ShowException(ex)
      End Try
    Else
      ret = True
    End If
    ret = True
    If ret Then
      SyncLock m_LockObject
        m_Col = Nothing
        m_Progress = Nothing
        m_CurrentNode = Nothing
        m_Project = Nothing
        m_Result = Nothing
      End SyncLock
    End If
    Return ret
  End Function

  '------------------------------------------------------------------------------------------
  '! <summary>starts the upload</summary>
  '------------------------------------------------------------------------------------------
  Friend Shared Sub Start(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))

    ' The helper is registered before Upload runs, so a CancelAction with its result can reach it
    ' while the window is open. If Upload throws, the helper is unregistered and the exception
    ' passed on.
    Dim item As clsProjectUploadHelper = Nothing

    item = New clsProjectUploadHelper(project, invokeid, nodeid, childflag, verbose, result)

    SyncLock m_UploadCol
      m_UploadCol.Add(item)
    End SyncLock

    Try
      item.Upload()
    Catch ex As Exception
      SyncLock m_UploadCol
        m_UploadCol.Remove(item)
      End SyncLock
      Throw ex
    End Try

  End Sub

  '------------------------------------------------------------------------------------------
  '! <summary>Funktion zum Abbruch einer Aktion
  '''          Diese Funktion muss static sein, da es für jede Instnz nur einen EndInvokeKey
  '''          gibt, dieser aber bei jeder Instanz denselben Namen aufweist. Daher kann der
  '''          statische Verteiler die einzelnen Punkte, an denen die Funktion abgebrochen
  '''          werden muss erst finden</summary>
  '------------------------------------------------------------------------------------------
  Friend Shared Sub CancelAction(ByVal ar As IAsyncResult)

    Dim UpCol As List(Of clsProjectUploadHelper) = Nothing

    SyncLock m_UploadCol
      UpCol = New List(Of clsProjectUploadHelper)(m_UploadCol)
    End SyncLock

    For Each ITem As clsProjectUploadHelper In UpCol
      If ITem.StartCancelAction(ar) Then Exit For
    Next

  End Sub

  ''' <summary>
  ''' Returns True only when ar is this helper's m_Result, which stops CancelAction's search; a
  ''' second call returns False because m_Result is then Nothing. The current node and its pending
  ''' upload are taken out under the lock, so a ProjectNode_Upload arriving later finds
  ''' m_CurrentNode empty and does nothing. The result completes with False, and the current node
  ''' and every queued node are reported as not uploaded. The helper then closes its window and
  ''' disposes itself.
  ''' </summary>
  Private Function StartCancelAction(ByVal ar As IAsyncResult) As Boolean

    Dim ret As Boolean = Nothing
    Dim UploadNode As IQuaneVelProjectNode = Nothing
    Dim UploadResult As IAsyncResult = Nothing
    Dim AsyncResult As AsyncResult(Of Boolean) = Nothing

    SyncLock m_LockObject
      If ar Is m_Result Then
        UploadNode = m_CurrentNode
        UploadResult = m_CurrentResult
        m_CurrentNode = Nothing
        m_CurrentResult = Nothing
        AsyncResult = m_Result
        m_Result = Nothing
        ret = True
      End If
    End SyncLock

    If Not UploadNode Is Nothing Then
      If Not UploadResult Is Nothing Then
        CType(UploadNode, IQuaneVelProjectNodeInt).CancelUpload(UploadResult)
      End If
    End If

    If Not AsyncResult Is Nothing Then
      Dim col As List(Of IQuaneVelProjectNode) = Nothing
      Dim Node As IQuaneVelProjectNode = Nothing

      AsyncResult.SetAsCompleted(False, False)
      If Not UploadNode Is Nothing Then
        m_Project.OnUploadNode(m_InvokeId, UploadNode, False, Nothing)
      End If
      SyncLock m_LockObject
        col = m_Col
        m_Col = Nothing
      End SyncLock

      If Not col Is Nothing Then
        For Each Node In col
          m_Project.OnUploadNode(m_InvokeId, Node, False, Nothing)
        Next
      End If

      If Not m_Progress Is Nothing Then
        m_Progress.UnloadWindow()
      End If
      Me.Dispose()
    End If

    Return ret

  End Function

  ''' <summary>
  ''' Builds the queue and opens the window; the uploads themselves begin in the START callback. A
  ''' node id the project does not know also completes the result with True at once. Without
  ''' childflag the single node is queued without checking its Upload use case.
  ''' </summary>
  Private Sub Upload()

    Dim retvalid As Boolean = False
    Dim ex As Exception = Nothing
    Dim i1 As Integer
    Dim nodeold As IQuaneVelProjectNode
    Dim node As IQuaneVelProjectNode
    Dim col As ReadOnlyCollection(Of IQuaneVelProjectNode)

    m_Col = New List(Of IQuaneVelProjectNode)()

    col = PWBO.Project.Collection

    ' An empty node id uploads every root node with its subtree, but only when childflag is set.
    ' Without childflag, with an empty project, or when no node of the subtree supports Upload,
    ' nothing is queued and the result completes with True at once.
    If m_NodeId = "" Then
      If m_ChildFlag Then
        If PWBO.Project.Collection.Count > 0 Then
          For i1 = 0 To col.Count - 1
            node = col(i1)
            If node.Parents.Count = 0 Then
              AddToUploadCol(node)
            End If
          Next
          retvalid = True
        End If
      End If
    Else
      nodeold = PWBO.Project.GetProjectNode(m_NodeId)
      If Not nodeold Is Nothing Then
        If m_ChildFlag Then
          AddToUploadCol(nodeold)
        Else
          m_Col.Add(nodeold)
        End If
        retvalid = True
      End If
    End If

    If retvalid And m_Col.Count > 0 Then

      m_Progress = New clsProgressAction(AddressOf UploadCallback, Me, MainLanguage.GetString(TypeName(Me), "Upload", "Upload"), False, m_Verbose)

      retvalid = m_Progress.Start()

      ' A user cancel in the window ends the run here: each queued node is reported as not
      ' uploaded and the result completes with False. The IsDisposed check skips this once an
      ' ending path has already disposed the helper.
      If retvalid And Not Me.IsDisposed Then
        If m_Progress.UserCancel Then
          Dim astermp As AsyncResult(Of Boolean) = Nothing

          SyncLock m_LockObject
            astermp = m_Result
            m_Result = Nothing
          End SyncLock

          For i1 = 0 To m_Col.Count - 1
            node = m_Col.Item(i1)
            m_Project.OnUploadNode(m_InvokeId, node, False, Nothing)
          Next
          If Not astermp Is Nothing Then astermp.SetAsCompleted(False, False)
          Me.Dispose()
          retvalid = False
        End If
      ElseIf Not Me.IsDisposed Then
        ' The window did not start: the run ends as a cancel does.
        StartCancelAction(m_Result)
      End If

    Else

      Dim asyres As AsyncResult(Of Boolean) = Nothing

      SyncLock m_LockObject
        asyres = m_Result
        m_Result = Nothing
      End SyncLock

      If Not asyres Is Nothing Then
        If ex Is Nothing Then
          asyres.SetAsCompleted(True, False)
        Else
          asyres.SetAsCompleted(ex, False)
        End If
      End If
      Me.Dispose()

    End If

  End Sub

  '------------------------------------------------------------------------------------------
  '! <summary>sets upload async result to enter "stop" state</summary>
  '------------------------------------------------------------------------------------------
  Private Function UploadCallbackStopValid() As Boolean

    ' Yes cancels through the shared CancelAction, which finds this helper by m_Result, and
    ' returns True. No returns False and keeps the run going, unless m_Result is already Nothing
    ' because the run ended meanwhile; then it returns True.
    Dim ret As Boolean = Nothing

    If ShowMessage(MSG_STOP_UPLOAD, QuaneVelEnumMessageTypes.YesNo, 0, "") = QuaneVelEnumMessageReturn.YES Then
      ret = True
    End If
    If ret Then
      CancelAction(m_Result)
    Else
      If m_Result Is Nothing Then ret = True
    End If

    Return ret
  End Function

  ''' <summary>
  ''' Pre-order depth first: a node is queued before its children. A node without the Upload use
  ''' case is left out, but its children are still visited. For a root A without Upload whose
  ''' children are B and C, where C has child D, the queue becomes B, C, D.
  ''' </summary>
  Private Sub AddToUploadCol(ByVal node As IQuaneVelProjectNode)
    Dim i1 As Integer

    If node.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Upload) Then
      m_Col.Add(node)
    End If
    For i1 = 0 To node.Children.Count - 1
      AddToUploadCol(node.Children.Item(i1))
    Next
  End Sub

  '------------------------------------------------------------------------------------------
  '! <summary>display connect dialog and start search for next device to be connected</summary>
  '------------------------------------------------------------------------------------------
  Private Function UploadCallbackStart() As Boolean

    Dim ret As Boolean = False

    If m_Col.Count > 0 Then
      ' With three queued nodes Max is 5 and the bar starts at 1, reaching 4 once the third node
      ' begins.
      m_Progress.Max = m_Col.Count + 2 ' +2 weil sonst nie 100 % erreicht werden können.
      m_Progress.SetState(1, "")
      UploadNextNode(True)
      ret = True
    Else
      ret = False
    End If

    Return ret
  End Function

  '------------------------------------------------------------------------------------------
  '! <summary>All functions to handle IProgressobserver interface</summary>
  '------------------------------------------------------------------------------------------
  Private Function UploadCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean

    Dim ret As Boolean = False

    Select Case state
      Case clsProgressAction.CALLBACK_TYPE.STOPVALID
        ret = UploadCallbackStopValid()
      Case clsProgressAction.CALLBACK_TYPE.START
        ret = UploadCallbackStart()
    End Select
    Return ret

  End Function

  '------------------------------------------------------------------------------------------
  '! <summary>search for uplaodable nodes and upload them</summary>
  '------------------------------------------------------------------------------------------
  Private Sub UploadNextNode(ByVal success As Boolean)

    ' Called with True to start a node and later with the previous node's result. A False result
    ' skips the queue and goes straight to the end, so one failed upload, a declined or failed
    ' connection or a failed BeginUpload ends the whole run with False. For example, with queue A,
    ' B, C, if A's EndUpload returns False, ProjectNode_Upload reports A, and this then reports B
    ' and C and completes with False. finish stays True unless an upload has begun.
    Dim finish As Boolean = True
    Dim node As IQuaneVelProjectNode = Nothing
    Dim res As IAsyncResult = Nothing

    If Not Me.IsDisposed Then
      If success Then
        If m_Col.Count > 0 Then
          node = m_Col.Item(0)
          m_Col.Remove(node)
          m_Progress.SetState(m_Progress.CurrentValue + 1, node.Caption)
          ' A node that is neither Online nor Partial is connected first, and only if the user
          ' agrees. EndConnectNode waits for the connection, and an exception from it counts as a
          ' failure.
          If Not node.OnlineState = QuaneVelEnumNodeOnlineState.Online And Not node.OnlineState = QuaneVelEnumNodeOnlineState.Partial Then
            If ShowMessage(MSG_NO_CONNECTION, QuaneVelEnumMessageTypes.YesNo Or QuaneVelEnumMessageTypes.Question, 0, node.Caption) = QuaneVelEnumMessageReturn.YES Then
              res = PWBO.Project.BeginConnectNode(clsGuid.GetGuid(False), node.Id, m_ChildFlag, True, Nothing, Nothing)
              If Not res Is Nothing Then
                Try
                  success = PWBO.Project.EndConnectNode(res)
                Catch ex As Exception
                  success = False
                End Try
              End If
            Else
              success = False
            End If
          End If

          ' If nicht verbunden, dann nicht upl.
          If success Then
            SyncLock m_LockObject
              m_CurrentNode = node
              m_CurrentResult = CType(node, IQuaneVelProjectNodeInt).BeginUpload(AddressOf ProjectNode_Upload, Nothing)
              If m_CurrentResult Is Nothing Then
                m_CurrentNode = Nothing
                success = False
              Else
                finish = False
              End If
            End SyncLock
          End If

          ' The node has left the list but is not uploaded, so it is reported here.
          If Not success Then
            m_Project.OnUploadNode(m_InvokeId, node, False, Nothing)
          End If

        End If
      End If

      '--------
      ' Abschluß 

      If finish Then
        Dim lUploadCol As List(Of IQuaneVelProjectNode) = Nothing
        Dim AsyncResult As AsyncResult(Of Boolean) = Nothing

        SyncLock m_LockObject
          lUploadCol = m_Col
          m_Col = Nothing
          AsyncResult = m_Result
          m_Result = Nothing
        End SyncLock

        ' The window is closed before the caller learns of the end, so its next modal window is not opened inside this one.
        If Not Me.IsDisposed Then m_Progress.UnloadWindow()
        If Not AsyncResult Is Nothing Then
          AsyncResult.SetAsCompleted(success, False)
        End If

        If Not lUploadCol Is Nothing Then
          For Each Node In lUploadCol
            m_Project.OnUploadNode(m_InvokeId, Node, False, Nothing)
          Next
        End If

        If Not Me.IsDisposed Then
          Me.Dispose()
        End If

      End If

    End If

  End Sub

  ''' <summary>
  ''' Completion routine of BeginUpload. An exception from EndUpload is caught and passed to
  ''' OnUploadNode with a False result, and UploadNextNode continues with that result. After a
  ''' cancel m_CurrentNode is Nothing, so a late completion is ignored.
  ''' </summary>
  Private Sub ProjectNode_Upload(ByVal result As IAsyncResult)

    Try
      PWDebug.TraceIn()
      If Not Me.IsDisposed Then

        If Not m_CurrentNode Is Nothing Then
          Dim retinvocktion As Boolean = False
          Dim exUpload As Exception = Nothing

          Try
            retinvocktion = CType(m_CurrentNode, IQuaneVelProjectNodeInt).EndUpload(result)
          Catch ex As Exception
            exUpload = ex
            retinvocktion = False
          End Try
          m_Project.OnUploadNode(m_InvokeId, m_CurrentNode, retinvocktion, exUpload)
          UploadNextNode(retinvocktion)
        End If
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

  End Sub

End Class
