Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.Intern.Interfaces
Imports PWID.Intern.Enumerations
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWBO.UpdateManager
Imports PWID.Intern

''' <summary>
''' One download run over a project node or the whole project. Each node's outcome is reported
''' through m_Project.OnDownloadNode, and the caller's AsyncResult is completed once with the
''' overall result.
''' </summary>
Friend Class clsProjectDownloadHelper
  Inherits clsPWBase

#Region "Private static Member Variables"
  ''' <summary>
  ''' Running helpers stay referenced here from Start until Dispose, so they are not collected while
  ''' waiting for download callbacks. CancelAction also searches this list. Access it only under
  ''' SyncLock on the list.
  ''' </summary>
  Private Shared m_DownloadCol As List(Of clsProjectDownloadHelper) = Nothing
#End Region

#Region "Constructor"
  Shared Sub New()
    m_DownloadCol = New List(Of clsProjectDownloadHelper)
  End Sub

  'Private constructor
  Private Sub New(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String, ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))
    MyBase.new()
    'Store the parameter
    m_NodeId = nodeid
    m_ChildFlag = childflag
    m_Verbose = verbose
    m_Result = result
    m_Project = project
    m_InvokeId = invokeid
  End Sub
#End Region

#Region "Destructor"
  'dispose managed and unmanaged ressouces
  Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
    Dim success As Boolean = False

    If disposing Then
      'Remove from anchor collection
      SyncLock m_DownloadCol
        ' Start's error path may already have removed this instance, so removal has to tolerate an
        ' absent entry.
        If m_DownloadCol.Contains(Me) Then
          m_DownloadCol.Remove(Me)
        End If
      End SyncLock

      Try
        If m_Progress IsNot Nothing Then
          m_Progress.Dispose()
        End If

        success = True

      Catch ex As Exception
        PWDebug.ShowException(ex)
      End Try
    Else
      success = True
    End If

    success = True


    'Release the references
    If success Then
      ' The references are cleared under m_LockObject so that StartCancelAction and
      ' DownloadNextNode see either the full state or Nothing.
      SyncLock m_LockObject
        m_Col = Nothing
        m_Progress = Nothing
        m_CurrentNode = Nothing
        m_Project = Nothing
        m_Result = Nothing
      End SyncLock
    End If

    Return success
  End Function
#End Region

#Region "Public static Methods"
  'Start the download process
  Friend Shared Sub Start(ByVal project As clsProject, ByVal invokeid As String, ByVal nodeid As String _
                         , ByVal childflag As Boolean, ByVal verbose As Boolean, ByVal result As AsyncResult(Of Boolean))

    ' The helper must be added to the anchor list before Download runs. Download can call Dispose
    ' synchronously, for example when there is nothing to download, and Dispose removes the entry;
    ' adding afterwards would leave it anchored for good.
    Dim helper As clsProjectDownloadHelper = Nothing

    'First we create the download helper object
    helper = New clsProjectDownloadHelper(project, invokeid, nodeid, childflag, verbose, result)

    'Now, add this object to the anchor collection to protect from premature termination
    SyncLock m_DownloadCol
      m_DownloadCol.Add(helper)
    End SyncLock

    Try
      'Now start the download process
      helper.Download()

    Catch ex As Exception
      'Remove from anchor collection
      SyncLock m_DownloadCol
        m_DownloadCol.Remove(helper)
      End SyncLock
      Throw ex

    End Try

  End Sub

  'Notification from framework that action must be canceled.
  Friend Shared Sub CancelAction(ByVal ar As IAsyncResult)
    Dim col As List(Of clsProjectDownloadHelper) = Nothing

    SyncLock m_DownloadCol
      ' Work on a copy because StartCancelAction disposes the matching helper, which removes it
      ' from m_DownloadCol. Enumerating the live list would then fail, and the lock would be held
      ' during the cancel work.
      col = New List(Of clsProjectDownloadHelper)(m_DownloadCol)
    End SyncLock

    For Each helper As clsProjectDownloadHelper In col
      ' Only the helper whose m_Result is ar handles the cancel, so the search stops at the first
      ' match.
      If helper.StartCancelAction(ar) Then
        Exit For
      End If
    Next

  End Sub

#End Region

#Region "Private Methods"
  'Cancel the AsynCall, if active
  Private Function StartCancelAction(ByVal ar As IAsyncResult) As Boolean
    Dim success As Boolean = False
    Dim node As IQuaneVelProjectNode = Nothing
    Dim result As IAsyncResult = Nothing
    Dim myresult As AsyncResult(Of Boolean) = Nothing

    'Check if we are waiting for an open action
    SyncLock m_LockObject

      'Check ar and stored private result
      If ar Is m_Result Then
        'We have a match
        node = m_CurrentNode
        ' The current node, its pending result and m_Result are taken and cleared in one step.
        ' ProjectNode_Download and DownloadNextNode then find nothing to continue, and the
        ' caller's result is completed only here.
        result = m_CurrentResult
        m_CurrentNode = Nothing
        m_CurrentResult = Nothing
        myresult = m_Result
        m_Result = Nothing
        success = True

      End If

    End SyncLock

    ' A download is cancelled only while a BeginDownload is pending.
    If node IsNot Nothing AndAlso result IsNot Nothing Then
      'Lets cancel
      CType(node, IQuaneVelProjectNodeInt).CancelDownload(result)
    End If

    If myresult IsNot Nothing Then
      Dim col As List(Of IQuaneVelProjectNode) = Nothing

      'We want to return with a cancel reason
      myresult.SetAsCompleted(False, False)

      ' The node whose download was pending is reported as not downloaded.
      If node IsNot Nothing Then
        m_Project.OnDownloadNode(m_InvokeId, node, False, Nothing)
      End If

      'Add all objects still undefined to the project column
      'Release the references
      SyncLock m_LockObject
        ' Nodes not yet processed are reported as not downloaded.
        col = m_Col
        m_Col = Nothing

      End SyncLock

      If col IsNot Nothing Then
        For Each node1 As IQuaneVelProjectNode In col
          m_Project.OnDownloadNode(m_InvokeId, node1, False, Nothing)
        Next
      End If


      'Release the ressources
      If m_Progress IsNot Nothing Then
        m_Progress.UnloadWindow()
      End If

      Dispose()

    End If

    Return success

  End Function

  ''' <summary>
  ''' Builds the work list. An empty node id with the child flag set gives every root node and all
  ''' descendants that support Download. An empty node id without the flag gives nothing. A node id
  ''' with the flag gives that subtree, filtered the same way; without the flag it gives just that
  ''' node, unfiltered. An unknown id gives an empty list.
  ''' </summary>
  Private Sub Download()
    Dim ex As Exception = Nothing

    'Create a node Column
    m_Col = New List(Of IQuaneVelProjectNode)

    Dim col As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelProjectNode) = modGlobalVariables.PWBO.Project.Collection

    If m_NodeId = "" Then
      'Setze download fuer alle Knoten an
      If m_ChildFlag Then
        If modGlobalVariables.PWBO.Project.Collection.Count > 0 Then
          For i As Integer = 0 To col.Count - 1
            Dim node As IQuaneVelProjectNode = col(i)
            If node.Parents.Count = 0 Then
              'The node is a root node -> Add
              AddToDownloadCol(node)
            End If
          Next
        End If
      End If

    Else
      'Get the node
      Dim node As IQuaneVelProjectNode = modGlobalVariables.PWBO.Project.GetProjectNode(m_NodeId)
      If node IsNot Nothing Then
        If m_ChildFlag Then
          'Add all nodes down from this node
          AddToDownloadCol(node)
        Else
          'Add only this node
          m_Col.Add(node)
        End If
      End If
    End If

    'Lets see if there is any object to download
    If m_Col.Count > 0 Then
      'Creeate a progress window
      m_Progress = New clsProgressAction(New clsProgressAction.ActionCallback(AddressOf DownloadCallback) _
                        , Me, MainLanguage.GetString(TypeName(Me), "Download", "Download"), False, m_Verbose)
      'Start the download
      If Not m_Progress.Start Then

        ' The progress window did not start, so the run fails at once and releases itself.
        Dim result As AsyncResult(Of Boolean) = Nothing
        Dim objectcol As List(Of IQuaneVelProjectNode) = Nothing
        SyncLock m_LockObject
          result = m_Result
          m_Result = Nothing
          objectcol = m_Col
          m_Col = Nothing
        End SyncLock

        If result IsNot Nothing Then
          'We arn't successful
          result.SetAsCompleted(False, False)
        End If

        'Report all nodes as not downloaded
        If objectcol IsNot Nothing Then
          For Each node1 As IQuaneVelProjectNode In objectcol
            m_Project.OnDownloadNode(m_InvokeId, node1, False, Nothing)
          Next
        End If

        'Dispose
        Dispose()

      End If

    Else
      ' With an empty work list no node is touched and the run completes here.
      Dim result As AsyncResult(Of Boolean) = Nothing
      SyncLock m_LockObject
        result = m_Result
        m_Result = Nothing
      End SyncLock

      If result IsNot Nothing Then
        If ex Is Nothing Then
          'Success
          result.SetAsCompleted(True, False)
        Else
          result.SetAsCompleted(ex, False)
        End If
      End If

      Dispose()
    End If


  End Sub

  'Returns true to be found in Collection
  Private Function DownloadCallbackStopValid() As Boolean
    ' Asks whether to stop; the default button is No. On Yes the run is cancelled through the
    ' shared path. On No, True is returned only when the run has already finished, with m_Result
    ' cleared.
    Dim ret As Boolean = False

    If ShowMessage(MSG_STOP_DOWNLOAD, QuaneVelEnumMessageTypes.YESNO Or QuaneVelEnumMessageTypes.QUESTION Or QuaneVelEnumMessageTypes.Default2, 0, "") = QuaneVelEnumMessageReturn.Yes Then
      ret = True
    End If

    If ret Then
      'We will stop
      CancelAction(m_Result)

    Else
      If m_Result Is Nothing Then
        ret = True
      End If

    End If

    Return ret
  End Function

  ''' <summary>
  ''' Walks the tree depth-first, parent before children. Children are visited even when their
  ''' parent does not support Download.
  ''' </summary>
  Private Sub AddToDownloadCol(ByVal node As IQuaneVelProjectNode)
    'Add to col if supported
    If node.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Download) Then
      m_Col.Add(node)
    End If

    For i As Integer = 0 To node.Children.Count - 1
      AddToDownloadCol(node.Children(i))
    Next
  End Sub

  Private Function DownloadCallbackStart() As Boolean
    Dim ret As Boolean = False

    If m_Col.Count > 0 Then
      ' Example with 3 nodes: Max is 5 and the bar starts at 1. Each node adds one, so after the
      ' last node the bar stands at 4.
      m_Progress.Max = m_Col.Count + 2
      m_Progress.SetState(1, "")

      'Start the download process
      DownloadNextNode(True)

      ret = True
    Else
      ret = False
    End If

    Return ret
  End Function

  'Read the next object and download
  Private Function DownloadCallback(ByVal state As clsProgressAction.CALLBACK_TYPE, ByVal dataobject As Object) As Boolean
    Dim ret As Boolean = False

    Select Case state
      Case clsProgressAction.CALLBACK_TYPE.STOPVALID
        ret = DownloadCallbackStopValid()

      Case clsProgressAction.CALLBACK_TYPE.START
        ret = DownloadCallbackStart()

    End Select

    Return ret

  End Function


  'Download next node
  Private Sub DownloadNextNode(ByVal success As Boolean)
    ' Called with True for the first node, then from ProjectNode_Download with the previous node's
    ' outcome. Any False ends the whole run, and the remaining nodes are reported as not
    ' downloaded.
    If Not IsDisposed Then
      Dim EndWork As Boolean = True

      If success AndAlso m_Col.Count > 0 Then
        Dim node As IQuaneVelProjectNode = m_Col(0)
        ' The node leaves m_Col before it is processed, so m_Col always holds only unprocessed
        ' nodes.
        m_Col.Remove(node)
        m_Progress.SetState(m_Progress.CurrentValue + 1, node.Caption)

        ' A node that is neither Open nor OpenError is connected first. The connect runs
        ' synchronously through Begin/EndConnectNode. If the user answers No, the run ends as
        ' failed.
        If node.OnlineState <> QuaneVelEnumNodeOnlineState.Online _
          And node.OnlineState <> QuaneVelEnumNodeOnlineState.Partial Then
          'We must open the object
          If ShowMessage(MSG_NO_CONNECTION, QuaneVelEnumMessageTypes.YESNO Or QuaneVelEnumMessageTypes.QUESTION, 0, node.Caption) = QuaneVelEnumMessageReturn.Yes Then
            'Open the node
            Dim result As IAsyncResult = modGlobalVariables.PWBO.Project.BeginConnectNode(clsGuid.GetGuid(False), node.Id, m_ChildFlag, True, Nothing, Nothing)
            ' If BeginConnectNode returns Nothing, success stays True and the download is still
            ' attempted.
            If result IsNot Nothing Then
              Try
                success = modGlobalVariables.PWBO.Project.EndConnectNode(result)

              Catch ex As Exception
                success = False

              End Try
            End If

          Else
            success = False
          End If
        End If

        If success Then

          'We must async start download
          SyncLock m_LockObject
            'We set the current objects until we will return from end connect
            m_CurrentNode = node

            'Now try to download
            m_CurrentResult = CType(node, IQuaneVelProjectNodeInt).BeginDownload(AddressOf ProjectNode_Download, Nothing) 'callback wrapper
            ' BeginDownload gave no result, so no callback will come. The node is cleared here so
            ' that a cancel does not try to cancel it.
            If m_CurrentResult Is Nothing Then
              'Download failed, clear the current node
              m_CurrentNode = Nothing
              success = False
            Else
              'We are waiting for our callback, so donot set EndWork here
              EndWork = False

            End If

          End SyncLock
        End If

        'The node was taken off the list but not downloaded, so report it
        If Not success Then
          m_Project.OnDownloadNode(m_InvokeId, node, False, Nothing)
        End If

      End If

      ' Reached when the run ends by failure, by an empty list or by a download that could not
      ' start. The result takes the last step's success.
      If EndWork Then
        'Save Current async result to local var to avoid the
        'call to Result.AsyncState
        Dim result1 As AsyncResult(Of Boolean) = Nothing
        Dim objectcol As List(Of IQuaneVelProjectNode) = Nothing

        'Release the ressources
        SyncLock m_LockObject
          objectcol = m_Col
          m_Col = Nothing

          result1 = m_Result
          m_Result = Nothing
        End SyncLock

        ' The window is closed before the caller learns of the end, so its next modal window is not opened inside this one.
        If Not IsDisposed Then m_Progress.UnloadWindow()
        'Send the result
        If result1 IsNot Nothing Then
          result1.SetAsCompleted(success, False)
        End If

        'Add all objects still undefined to the project column
        If objectcol IsNot Nothing Then
          For Each node As IQuaneVelProjectNode In objectcol
            m_Project.OnDownloadNode(m_InvokeId, node, False, Nothing)
          Next
        End If


        'Release the ressources
        If Not IsDisposed Then
          Dispose()
        End If
      End If

    End If

  End Sub

  'Callback for BeginDownload
  Private Sub ProjectNode_Download(ByVal result As IAsyncResult)
    ' Exceptions are caught here so that none propagates back out of the download callback.
    Try
      PWDebug.TraceIn()

      ' This check runs without the lock and is repeated under the lock below. A concurrent cancel
      ' may take the node in between.
      If Not IsDisposed AndAlso m_CurrentNode IsNot Nothing Then
        Dim success As Boolean = False
        Dim ex As Exception = Nothing
        Dim node As IQuaneVelProjectNodeInt = Nothing

        'First we must end connect
        'We don't call end connect if we are disposed, FYI
        SyncLock m_LockObject
          If m_CurrentNode IsNot Nothing Then
            node = CType(m_CurrentNode, IQuaneVelProjectNodeInt)
            m_CurrentNode = Nothing
            m_CurrentResult = Nothing
          End If

        End SyncLock

        If node IsNot Nothing Then
          'Now end connect
          Try
            ' EndConnect on the download result yields the node's outcome; an exception counts as
            ' failure and is passed on to OnDownloadNode.
            success = node.EndConnect(result)
          Catch ex1 As Exception
            ex = ex1
            success = False

          End Try

          m_Project.OnDownloadNode(m_InvokeId, CType(node, IQuaneVelDescriptor), success, ex)

          'Now lets download the next node
          DownloadNextNode(success)

        End If
      End If

      PWDebug.TraceOut(Nothing)

    Catch ex As Exception
      PWDebug.ShowException(ex)

    End Try
  End Sub
#End Region

#Region "Member Variables - Download"
  Private m_NodeId As String
  Private m_Verbose As Boolean
  Private m_Project As clsProject = Nothing
  Private m_ChildFlag As Boolean
  Private m_Result As AsyncResult(Of Boolean) = Nothing
  Private m_Progress As clsProgressAction

  Private m_Col As List(Of IQuaneVelProjectNode) = Nothing
  Private m_InvokeId As String = ""

  Private m_CurrentNode As IQuaneVelProjectNode = Nothing
  Private m_CurrentResult As IAsyncResult = Nothing

#End Region

#Region "Member Variables"
  Private m_LockObject As New Object
#End Region

End Class
