' Keeps a flat copy of one project node tree as clipboard nodes, and lets callers fill or empty it
' through Begin/End asynchronous pairs. BeginAddProjectNode and BeginClear pass their arguments to
' AsyncResultFactory.StartAction, which runs ActionAddProjectNode or ActionClear. Those workers
' complete the AsyncResult that the matching End method reads. A copy replaces the whole previous
' content: the list is emptied, ClearEvent is raised, AddClipboardNode walks the tree and raises
' one AddClipboardNodeEvent per node, and the copied root becomes the selected clipboard node. The
' list object serves as the lock for each read and write, while m_CopyLock keeps two copies from
' interleaving.
Imports PWID
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5



Public Class clsProjectClipboard
	Inherits clsPWBase
       Implements IQuaneVelClipboard
       ''' <summary>
       ''' Every copied node, each parent stored ahead of its subtree. Dispose sets it to Nothing,
       ''' after which Collection returns an empty list.
       ''' </summary>
       Private m_ProjectCollection As List(Of IQuaneVelClipboardNode) = Nothing
       ''' <summary>
       ''' Held across the whole clear-and-fill in ActionAddProjectNode, so a second copy cannot
       ''' clear the list while the first is still adding nodes.
       ''' </summary>
       Private ReadOnly m_CopyLock As New Object()
       Public Event AddClipboardNodeEvent As EventHandler(Of PWID.EventArGs.QuaneVelEventActionClipboardNodeArgs) Implements IQuaneVelClipboard.AddClipboardNodeEvent
       Public Event ClearEvent As EventHandler(Of PWID.EventArGs.QuaneVelEventActionBaseArgs) Implements IQuaneVelClipboard.ClearEvent
       ''' <summary>
       ''' Wraps node in a clipboard node linked to parent, appends it, raises the event, then
       ''' recurses into the children, so the list is in depth-first order. Example: root A with
       ''' children B and C, and D under B, is stored as A, B, D, C. Only the root's event carries
       ''' the caller's invokeid, because the recursive calls pass an empty one. The returned
       ''' wrapper is the one for node itself.
       ''' </summary>
       Private Function AddClipboardNode(ByVal invokeid As String, ByVal node As IQuaneVelProjectNode, ByVal parent As clsProjectNodeClipboard) As IQuaneVelClipboardNode

           '********************************************************************************
           ' Create New Project
           '********************************************************************************
           Dim Clipboard_Node As New clsProjectNodeClipboard(node, parent)

           SyncLock m_ProjectCollection
               m_ProjectCollection.Add(Clipboard_Node)
           End SyncLock

           Dim Event_Args As New PWID.EventArGs.QuaneVelEventActionClipboardNodeArgs(invokeid, True, Nothing, Clipboard_Node)
           RaiseEvent AddClipboardNodeEvent(Me, Event_Args)
           For Each Child_Node As IQuaneVelProjectNode In node.Children
               AddClipboardNode("", Child_Node, Clipboard_Node)
           Next
           Return Clipboard_Node
       End Function
       ''' <summary>
       ''' Worker for BeginAddProjectNode. state is the ActionParameterResult1 built there, and its
       ''' AsyncResult(Of String) is completed either with the new root's Id or with the exception
       ''' raised while copying.
       ''' </summary>
       Private Sub ActionAddProjectNode(ByVal state As Object)
           Try
               PWDebug.TraceIn()
               Dim ResultString As String = ""
               Dim ActionParameters As ActionParameterResult1(Of IQuaneVelProjectNode) = CType(state, ActionParameterResult1(Of IQuaneVelProjectNode))
               Dim Aync_Result As AsyncResult(Of String) = CType(ActionParameters.AsyncResult, AsyncResult(Of String))
               Dim Exeception As Exception = Nothing
               Dim NewNode As IQuaneVelClipboardNode
               Dim Event_Args As PWID.EventArGs.QuaneVelEventActionBaseArgs
               Try
                   NewNode = Nothing
                   SyncLock m_CopyLock
                       SyncLock m_ProjectCollection
                           m_ProjectCollection.Clear()
                       End SyncLock
                       Event_Args = New PWID.EventArGs.QuaneVelEventActionBaseArgs(ActionParameters.InvokeId, True, Nothing)
                       RaiseEvent ClearEvent(Me, Event_Args)

                       ' A parent of Nothing makes the copied node a root.
                       NewNode = AddClipboardNode(ActionParameters.InvokeId, ActionParameters.Result1, Nothing)
                   End SyncLock
                   ' The selection request is started outside m_CopyLock and is not awaited; the
                   ' copy counts as finished once the nodes are in the list.
                   PWBO.BeginSetSelectedClipboardNode(clsGuid.GetGuid(False), NewNode, Nothing, Nothing)
                   ResultString = NewNode.Id
               Catch ex As Exception
                   Exeception = ex
               End Try

               If Exeception IsNot Nothing Then
                   Aync_Result.SetAsCompleted(Exeception, False)
               Else
                   Aync_Result.SetAsCompleted(ResultString, False)
               End If
               PWDebug.TraceOut()
           Catch ex As Exception
               PWDebug.ShowException(ex)
           End Try
       End Sub
	Public Function BeginAddProjectNode(ByVal invokeid As String, ByVal projectnode As IQuaneVelProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelClipboard.BeginAddProjectNode
		Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelProjectNode)(New AsyncResult(Of String)(callback, state), invokeid, projectnode), AddressOf ActionAddProjectNode)
	End Function
	Public Function EndAddProjectNode(ByVal asyncResult As IAsyncResult) As String Implements IQuaneVelClipboard.EndAddProjectNode
		Return AsyncResultFactory.EndActionString(asyncResult)
	End Function
	''' <summary>
	''' Worker for BeginClear: empties the list, resets the selected clipboard node to Nothing,
	''' raises ClearEvent with the outcome and completes the AsyncResult(Of Boolean). Unlike a copy,
	''' it does not take m_CopyLock.
	''' </summary>
	Private Sub ActionClear(ByVal state As Object)
		Try
               PWDebug.TraceIn()
               Dim Result As Boolean = False
               Dim ActionParameters As ActionParameter = CType(state, ActionParameter)
               Dim Aync_Result As AsyncResult(Of Boolean) = CType(ActionParameters.AsyncResult, AsyncResult(Of Boolean))
               Dim Exeception As Exception = Nothing

			Try
				SyncLock m_ProjectCollection
                       m_ProjectCollection.Clear()
                   End SyncLock

                   PWBO.BeginSetSelectedClipboardNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)

                   Result = True
               Catch ex As Exception
                   Exeception = ex
               End Try

               ' Raised even when clearing failed, in which case it carries Result False and the
               ' exception.
               Dim Event_Args As New PWID.EventArGs.QuaneVelEventActionBaseArgs(ActionParameters.InvokeId, Result, Exeception)
               RaiseEvent ClearEvent(Me, Event_Args)

               If Exeception IsNot Nothing Then
                   Aync_Result.SetAsCompleted(Exeception, False)
               Else
                   Aync_Result.SetAsCompleted(Result, False)
               End If
               PWDebug.TraceOut()
           Catch ex As Exception
               PWDebug.ShowException(ex)
           End Try
	End Sub
	Public Function BeginClear(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelClipboard.BeginClear
		Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionClear)
	End Function
	Public Function EndClear(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelClipboard.EndClear
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function
	''' <summary>
	''' Returns a copy made under the lock, so callers can enumerate it while other threads change
	''' the clipboard.
	''' </summary>
	Public ReadOnly Property Collection() As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IQuaneVelClipboardNode) Implements PWID.Interfaces.IQuaneVelClipboard.Collection
		Get
			Dim ToRet As List(Of IQuaneVelClipboardNode) = Nothing
			If m_ProjectCollection IsNot Nothing Then
				SyncLock m_ProjectCollection
					ToRet = New List(Of PWID.Interfaces.IQuaneVelClipboardNode)(m_ProjectCollection)
				End SyncLock
			Else
				ToRet = New List(Of IQuaneVelClipboardNode)
			End If

			Return ToRet.AsReadOnly
		End Get
	End Property
	''' <summary>
	''' Linear search for the first node whose Id equals Id. Returns Nothing when no node matches or
	''' the search fails, because errors are shown rather than thrown.
	''' </summary>
	Public Function GetClipboardNode(ByVal Id As String) As IQuaneVelClipboardNode Implements PWID.Interfaces.IQuaneVelClipboard.GetClipboardNode
		Dim ToRet As IQuaneVelClipboardNode = Nothing
		Try
			PWDebug.TraceIn()
			SyncLock m_ProjectCollection
				For Each CurrentNode As IQuaneVelClipboardNode In m_ProjectCollection
					If CurrentNode.Id = Id Then
						ToRet = CurrentNode
						Exit For
					End If
				Next
			End SyncLock
			PWDebug.TraceOut()
		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try

		Return ToRet
	End Function
	''' <summary>
	''' Gathers every node whose Tagname equals tagname, in list order. The result is empty when
	''' nothing matches, and may be partial if an error is shown part way.
	''' </summary>
	Public Function GetClipboardtNodeByTag(ByVal tagname As String) As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IQuaneVelClipboardNode) Implements PWID.Interfaces.IQuaneVelClipboard.GetClipboardtNodeByTag
		Dim ToRet As New List(Of IQuaneVelClipboardNode)
		Try
			PWDebug.TraceIn()
			SyncLock m_ProjectCollection
				For Each CurrentNode As IQuaneVelClipboardNode In m_ProjectCollection
					If CurrentNode.Tagname = tagname Then
						ToRet.Add(CurrentNode)
					End If
				Next
			End SyncLock
			PWDebug.TraceOut()
		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
		Return ToRet.AsReadOnly
	End Function
	Public Sub New()
		MyBase.New()
		m_ProjectCollection = New List(Of PWID.Interfaces.IQuaneVelClipboardNode)
	End Sub
	''' <summary>
	''' Always reports success; it drops the list reference without disposing the nodes it held.
	''' </summary>
	Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
		Dim ToRet As Boolean = False
		ToRet = True
		If ToRet = True Then
               m_ProjectCollection = Nothing
           End If
		Return ToRet
	End Function
End Class
