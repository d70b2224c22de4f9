' Deletes a project node together with the device nodes below it, one node at a time, inside a
' progress window. The constructor fills m_Col with the root node and its device descendants.
' RemoveNode opens the window, and the window's start callback takes the first entry. Each
' asynchronous delete ends in Device_DeleteNode and then NodeDestroyed, which take the next entry
' until m_Col is empty, a step fails or the user stops. The end is reported through the finish
' callback, which gets the helper itself as sender, so the receiver can read its two id
' properties.
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces

Friend Class clsProjectRemoveNodeHelper

  Inherits clsPWBase

  Private m_Progress As clsProgressAction
  ''' <summary>
  ''' Set when the run starts; a stop request asks the user only while it is True.
  ''' </summary>
  Private m_Active As Boolean = False
  Private m_Col As clsCollection
  Private m_InvokeId As String
  Private m_TransactionInvokeId As String
  Private m_PreviousNode As IQuaneVelProjectNode = Nothing
  Private m_CurrentNode As IQuaneVelProjectNode
  ''' <summary>
  ''' Kept so Device_DeleteNode ends the delete on the same object whose BeginDeleteNode began it.
  ''' </summary>
  Private m_CurrentDeviceObject As IQuaneVelDeviceInt
  Private m_FinishCallback As Action(Of Object, Boolean) = Nothing
  ''' <summary>
  ''' Set by a No answer to the stop question. The current delete still finishes, and NodeDestroyed
  ''' then ends the run instead of taking the next node.
  ''' </summary>
  Private m_Cancel As Boolean = False

  Friend Shared Sub Start(ByVal prjnode As IQuaneVelProjectNode, ByVal invokeid As String, ByVal transactioninvokeId As String, ByVal finishcallback As Action(Of Object, Boolean))

    Dim Remove As clsProjectRemoveNodeHelper = Nothing

    Remove = New clsProjectRemoveNodeHelper(prjnode, invokeid, transactioninvokeId, finishcallback)
    Remove.RemoveNode()
  End Sub

  Private Sub New(ByVal prjnode As IQuaneVelProjectNode, ByVal invokeid As String, ByVal transactioninvokeId As String, ByVal finishcallback As Action(Of Object, Boolean))

    m_InvokeId = invokeid
    m_Col = New clsCollection()
    m_FinishCallback = finishcallback
    m_TransactionInvokeId = transactioninvokeId

    If m_Col.Item(prjnode.Id, Nothing) Is Nothing Then
      m_Col.Add(prjnode, prjnode.Id, Nothing, Nothing)
      AddChildrenToDeleteCol(prjnode)
    End If
  End Sub

  ''' <summary>
  ''' ret is True on every path, so the fields are always released; the progress window is disposed
  ''' only when disposing is True.
  ''' </summary>
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean

    Dim ret As Boolean = False

    If disposing Then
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
      m_Col = Nothing
      m_Progress = Nothing
      m_CurrentNode = Nothing
    End If
    Return ret
  End Function

  Private Sub RemoveNode()

    Dim success As Boolean = False

    m_Progress = New clsProgressAction(AddressOf RemoveNodeCallback, Nothing, MainLanguage.GetString(TypeName(Me), "RemoveNode", "Gerätetreiber löschen"), True, True)
    If Not m_Progress.Start() Then
      m_FinishCallback.Invoke(Me, False)
    End If
  End Sub

  ''' <summary>
  ''' Walks the subtree depth first. A child whose Id the project no longer resolves is skipped
  ''' together with everything below it. Only device nodes are stored; other nodes are passed over,
  ''' but their children are still visited. When Add returns False for a device, its children are
  ''' not visited.
  ''' </summary>
  Private Sub AddChildrenToDeleteCol(ByVal node As IQuaneVelProjectNode)

    Dim childnode As IQuaneVelProjectNode
    Dim retadd As Boolean

    For Each childnode In node.Children
      If Not PWBO.Project.GetProjectNode(childnode.Id) Is Nothing Then
        If childnode.NodeTyp = QuaneVelEnumProjectNodeTyp.Device Then
          retadd = m_Col.Add(childnode, childnode.Id, 1, Nothing)
        Else
          retadd = True
        End If
        If retadd Then AddChildrenToDeleteCol(childnode)
      End If
    Next

  End Sub

  ''' <summary>
  ''' If the device reports a failure (verbose), the user may ignore it and go on. The run continues
  ''' only while entries remain, the step succeeded and no stop was requested. Every other case
  ''' clears the state, closes the window and reports True to the finish callback, also after a
  ''' failed or cancelled step.
  ''' </summary>
  Private Sub NodeDestroyed(ByVal success As Boolean, ByVal verbose As Boolean)

    If Not Me.IsDisposed And Not m_CurrentNode Is Nothing Then
      Dim remove As Boolean = True

      If verbose And Not success Then
        If ShowMessage(MSG_IGNORE_CLOSE_DTM_ERR, QuaneVelEnumMessageTypes.YesNo + QuaneVelEnumMessageTypes.Question, 0, m_CurrentNode.Caption) = QuaneVelEnumMessageReturn.YES Then
          success = True
        End If
      End If
      If success And m_CurrentNode Is PWBO.SelectedProjectNode Then
        Dim res As IAsyncResult = PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(), Nothing, Nothing, Nothing)

        If Not res Is Nothing Then PWBO.EndSetSelectedProjectNode(res)
      End If

      If m_Col.Count = 0 Then remove = False

      If remove And success And m_Cancel = False Then
        RemoveNextNode()
      Else
        m_CurrentNode = Nothing
        m_CurrentDeviceObject = Nothing
        m_Active = False
        m_Progress.UnloadWindow()
        m_FinishCallback.Invoke(Me, True)
      End If
    End If

  End Sub

  '------------------------------------------------------------------------------------------
  '! <param name="dataobject">Wird vom Fenster als Parameter dem Ereigniss mitgegeben</param>
  '------------------------------------------------------------------------------------------
  Private Function RemoveNodeCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean

    removenodecallback = False

    Try
      PWDebug.TraceIn()
      If state = clsProgressAction.CALLBACK_TYPE.STOPVALID Then

        If m_Active Then
          ' No returns True and sets m_Cancel, so the run ends after the current delete. Cancel
          ' tells the project the current node is destroyed and ends the run without waiting.
          ' Every other answer returns False.
          Select Case ShowMessage(MSG_KILL_NODE, QuaneVelEnumMessageTypes.YesNoCancel + QuaneVelEnumMessageTypes.Default2 + QuaneVelEnumMessageTypes.Question, 0, "")
            Case QuaneVelEnumMessageReturn.NO
              removenodecallback = True
              m_Cancel = True
            Case QuaneVelEnumMessageReturn.ABORT, QuaneVelEnumMessageReturn.RETRY, QuaneVelEnumMessageReturn.IGNORE, QuaneVelEnumMessageReturn.YES
              Exit Function
            Case QuaneVelEnumMessageReturn.CANCEL
              If Not m_CurrentNode Is Nothing Then
                CType(PWBO.Project, clsProject).NodeDestroyed(m_CurrentNode)
                NodeDestroyed(False, False)
              End If

          End Select
        Else
          removenodecallback = True
        End If
        Exit Function
      End If

      m_Active = True

      m_Progress.Max = m_Col.Count + 2 ' +2 weil sonst nie 100 % erreicht werden können.
      m_Progress.SetState(1, "")

      removenodecallback = RemoveNextNode()
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try

  End Function

  ''' <summary>
  ''' Takes entry 1 out of m_Col before checking it, so a refused node is never retried. Returns
  ''' True only once a delete has begun. If the project refuses the node or BeginDeleteNode returns
  ''' Nothing, the window is closed and the finish callback gets False.
  ''' </summary>
  Private Function RemoveNextNode() As Boolean

    removenextnode = False

    If m_Col.Count > 0 Then

      m_CurrentNode = m_Col.Item(1, Nothing)
      m_Col.Remove(1)

      If Not m_CurrentNode Is Nothing Then
        removenextnode = CType(PWBO.Project, clsProject).RemoveProjectNodeValid(m_InvokeId, m_CurrentNode)
        If removenextnode Then
          With m_Progress
            ' With three entries Max is 5 and the bar starts at 1, so the three nodes show 2, 3
            ' and 4.
            .SetState(m_Progress.CurrentValue + 1, m_CurrentNode.Caption)
          End With
          m_CurrentDeviceObject = m_CurrentNode.CatalogueObject.DeviceObject
          If m_CurrentDeviceObject.BeginDeleteNode(m_CurrentNode, True, AddressOf Device_DeleteNode, Nothing) Is Nothing Then
            removenextnode = False
          End If
        End If
      End If

    End If

    If Not removenextnode Then
      m_CurrentNode = Nothing
      m_CurrentDeviceObject = Nothing
      m_Active = False
      m_Progress.UnloadWindow()
      m_FinishCallback.Invoke(Me, False)
    End If

  End Function

  Public ReadOnly Property TransactionInvokeId() As String
    Get
      Return m_TransactionInvokeId
    End Get

  End Property

  Public ReadOnly Property InvokeId() As String
    Get
      Return m_InvokeId
    End Get

  End Property

  '------------------------------------------------------------------------------------------
  '! <summary>RemoveNode des aktuellen Device objektes melden</summary>
  '------------------------------------------------------------------------------------------
  Private Sub Device_DeleteNode(ByVal result As IAsyncResult)


    ' Ends the delete and passes its result to NodeDestroyed with verbose True. It does nothing on
    ' a disposed helper or once the device object has been cleared.
    Try
      PWDebug.TraceIn()
      If Not Me.IsDisposed And Not m_CurrentDeviceObject Is Nothing Then
        Dim success As Boolean

        success = m_CurrentDeviceObject.EndDeleteNode(result)
        NodeDestroyed(success, True)
      End If
      PWDebug.TraceOut()
    Catch ex As Exception
      PWDebug.ShowException(ex)
    End Try
  End Sub

End Class
