Imports System.Collections.ObjectModel
Imports System.Drawing

Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Exceptions

Imports PWUtil5

''' <summary>
''' Holds every plant node, roots and children alike, in one flat list; the tree shape itself lives
''' in each node's Parent and Children. Add, move and remove run as background actions that report
''' through events and an AsyncResult. The list is put into tree order before each database save.
''' </summary>
Public Class clsPlant
    Inherits clsPWBase
    Implements IQuaneVelPlant

#Region "MemberVariables"
    ''' <summary>
    ''' Flat list of all nodes, not just roots. It is also the lock object for every SyncLock in
    ''' this class, and Collection hands out copies of it rather than the list itself.
    ''' </summary>
    Private m_PlantCollection As New List(Of IQuaneVelPlantNode)
    ''' <summary>
    ''' Changed only through SetChangeFlag; a completed save clears it.
    ''' </summary>
    Private m_Changed As Boolean
#End Region

#Region "Constructor&Destructor"

    Public Sub New()

        m_Changed = False

        ' These handlers keep this instance reachable from PWDB until Dispose(True) removes them.
        AddHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
        AddHandler PWDB.BeforeSaveEvent, AddressOf Database_BeforeSaveEvent

    End Sub

    ''' <summary>
    ''' dispose method
    ''' </summary>
    ''' <param name="disposing">indicates, if dispose was called from dispose or destructor</param>
    ''' <returns>true if everything was ok, false if not</returns>
    ''' <remarks></remarks>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim result As Boolean


        ' Stays False if removing the handlers throws; then the list is kept and False is
        ' returned.
        Dim done As Boolean = False

        If disposing Then
            'clear collections of managed objects and dispose those objects that implement disposable interface
            'parentcollections will keep TransactionId, so dispose method will
            'not undo possible opened transactions
            Try
                'decouple events
                RemoveHandler PWDB.AfterSaveEvent, AddressOf Database_AfterSaveEvent
                RemoveHandler PWDB.BeforeSaveEvent, AddressOf Database_BeforeSaveEvent
                done = True
            Catch ex As Exception
                PWDebug.ShowException(ex)
            End Try
        Else
            'dispose call from destructor
            'base class will dispose
            '- all parentcollections and private collections that use collection itself
            'as parent
            '- all private collections that use collection itself as objectlist
            done = True
        End If

        If done Then
            ' From here on, Collection returns an empty list.
            m_PlantCollection = Nothing
        End If

        result = done

        Return result
    End Function

#End Region

#Region "Private/Internal NodeHandling-Methods"
    ''' <summary>
    ''' Removes the projectnode from the collection of the given refid
    ''' </summary>
    ''' <param name="refid">reference</param>
    ''' <param name="projnode">object</param>
    ''' <remarks>
    ''' assumes that plantnodes module did the logic (i.e. trigger from project collection remove event)
    ''' which means that we can irectly call the underlying method of the node
    ''' </remarks>
    Friend Sub RemoveProjectNode(ByVal refid As String, _
                                ByVal projnode As IQuaneVelProjectNode)

        Dim i As Integer
        Dim node As IQuaneVelPlantNode
        Dim remove As Boolean

        ' Walks backwards because removing a leaf match from m_PlantCollection shifts only the
        ' entries after it. Several plant nodes may point at the same project node, and all of
        ' them are handled. A Nothing entry ends the scan for all remaining lower indices.
        For i = m_PlantCollection.Count - 1 To 0 Step -1

            node = m_PlantCollection.Item(i)

            If node Is Nothing Then
                'item is missing
                Exit For
            ElseIf node.ProjectNode Is projnode Then
                'reference found

                'check if chain remove is allowed
                remove = True
                ' A node that still has children is kept so its subtree is not lost; below, only
                ' its project link is dropped.
                If node.Children IsNot Nothing Then
                    If node.Children.Count > 0 Then
                        remove = False
                    End If
                End If

                'if we have a collapse, then start a system trigger remove
                If remove Then
                    ' A False literal passed ByRef is copied into a temporary, so a cancel
                    ' reported by a listener is not seen here; a refused removal just returns
                    ' False and falls through to dropping the project link.
                    remove = RemoveSinglePlantNode(refid, _
                                                   CType(node, clsPlantNode), _
                                                   False)
                End If

                ' Reached for nodes that have children and for leaves whose removal was refused.
                If Not remove Then
                    'now remove the actual reference
                    CType(node, clsPlantNode).RemoveProjectNode()
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' called when database gets disconnected to remove all nodes silently
    ''' </summary>
    ''' <returns>true if everything worked, false if something went wrong</returns>
    ''' <remarks></remarks>
    Friend Function RemoveAllNodes() As Boolean
        Dim result As Boolean
        Dim i As Integer
        Dim usercancel As Boolean

        result = False
        usercancel = False


        ' Children are in the list too, so every node is visited. In the tree order set before a
        ' save, children come after their parent, so walking backwards removes them first. Each
        ' node gets its own fresh invoke id. The loop stops at the first node that could not be
        ' removed, which leaves that node and all earlier entries in place. With an empty list the
        ' loop never runs and False is returned.
        For i = m_PlantCollection.Count - 1 To 0 Step -1
            result = RemoveSinglePlantNode(clsGuid.GetGuid(False), CType(m_PlantCollection.Item(i), clsPlantNode), usercancel)
            If Not result Then
                Exit For
            End If
        Next

        RemoveAllNodes = result
    End Function
    ''' <summary>
    ''' Handles the addition of a plantnode to the collection
    ''' </summary>
    ''' <param name="invokeid">reference</param>
    ''' <param name="node">object</param>
    ''' <remarks>
    ''' assumes that the method is called as last step when all adding logic was done from AddPlantNode-method
    ''' assumes that calling method checked for validity
    ''' </remarks>
    Friend Sub AddNode(ByVal invokeid As String, _
                       ByVal node As IQuaneVelPlantNode)
        ' This method does no checks, opens no transaction and sets no change flag; the caller is
        ' expected to have done that work.
        SyncLock m_PlantCollection
            m_PlantCollection.Add(node)
        End SyncLock

        RaiseEvent AddPlantNodeEvent(Me, New QuaneVelEventActionPlantNodeArgs(invokeid, True, Nothing, node))
    End Sub
    ''' <summary>
    ''' checks if the node has children and will remove first the children until no more
    ''' children exist. Then the node itself is removed from its parent and collection
    ''' </summary>
    ''' <param name="invokeid">referemce</param>
    ''' <param name="node">object</param>
    ''' <param name="usercancel">flag, if user has cancelled the action (message)</param>
    ''' <returns>bool, true if node was successfully removed</returns>
    ''' <remarks></remarks>
    Private Function RemovePlantNodeWithChildren(ByVal invokeid As String, _
                                                ByVal node As clsPlantNode, _
                                                ByRef usercancel As Boolean) As Boolean


        Dim result As Boolean = False

        Try
            PWDebug.TraceIn()


            result = True
            ' Counts down because each removal calls RemoveChild on this node, which shrinks
            ' Children. Example: children [A, B, C] are removed as C, B, A, each after its own
            ' subtree. On the first failure the loop stops: children already removed stay removed,
            ' and this node is kept.
            For i As Integer = node.Children.Count - 1 To 0 Step -1
                result = RemovePlantNodeWithChildren(invokeid, CType(node.Children.Item(i), clsPlantNode), usercancel)
                If Not result Then
                    Exit For
                End If
            Next

            ' Only a node with no children left reaches RemoveSinglePlantNode, which does not look
            ' at children itself.
            If result Then
                'after children have been removed, we can remove
                'the current node
                result = RemoveSinglePlantNode(invokeid, node, usercancel)
            End If


            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return result
    End Function
    ''' <summary>
    ''' removes a node from collection (without childrens)
    ''' </summary>
    ''' <param name="invokeid">reference</param>
    ''' <param name="node">object</param>
    ''' <param name="usercancel">flag, if user cancelled or not via message</param>
    ''' <returns>true if everything worked, else false</returns>
    ''' <remarks>called from nodehandler (node loop) or handler of project node deletion for
    ''' plant node collapse action</remarks>
    Private Function RemoveSinglePlantNode(ByVal invokeid As String, _
                                        ByVal node As clsPlantNode, _
                                        ByRef usercancel As Boolean) As Boolean

        Dim result As Boolean = False

        Try
            PWDebug.TraceIn()

            Dim id As String
            Dim cancelargs As QuaneVelEventRemovePlantNodeValidArgs

            id = node.Id

            result = True


            cancelargs = New QuaneVelEventRemovePlantNodeValidArgs(invokeid, node)
            ' Any listener may set Cancel. usercancel is set only on this path, so callers can
            ' tell a refused removal from one that threw. A thrown exception is traced, and the
            ' function returns False with usercancel unchanged.
            RaiseEvent RemovePlantNodeValidEvent(Me, cancelargs)
            If cancelargs.Cancel Then
                'cancel delete action
                result = False
                usercancel = True
            End If

            If result Then
                ' The node is unlinked from its parent before it leaves the flat list, so no
                ' parent keeps a child that is no longer listed.
                If node.Parent IsNot Nothing Then
                    CType(node.Parent, clsPlantNode).RemoveChild(node)
                End If
                SyncLock m_PlantCollection
                    'remove node from list
                    m_PlantCollection.Remove(node)
                End SyncLock

                'set changed flag
                SetChangeFlag(True)
            Else
                'should never happen in old actions (since checked by SignaleBO)
                ShowMessage(MSG_DELETE_PLANTNODE_NOT_POSSIBLE, _
                            QuaneVelEnumMessageTypes.vbCritical, _
                            0, _
                            node.Caption)
            End If

            ' Also raised for refused removals, with result False, so listeners see every attempt
            ' once per node.
            RaiseEvent RemovePlantNodeEvent(Me, New QuaneVelEventActionPlantNodeArgs(invokeid, result, Nothing, node))

            'finally relase the object
            If result Then
                node.Dispose()
            End If


            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
            result = False
        End Try

        Return result
    End Function
#End Region

#Region "Private/Internal ChangeFlag-Method"
    ''' <summary>
    ''' sets flag, that there was a change (i.e. add/remove of objects)
    ''' </summary>
    ''' <param name="flag"></param>
    ''' <remarks></remarks>
    Friend Sub SetChangeFlag(ByVal flag As Boolean)
        ' ChangedEvent fires only when the flag actually changes, so a run of edits raises it
        ' once, and a save that finds the flag already False raises nothing.
        If flag <> m_Changed Then
            m_Changed = flag
            RaiseEvent ChangedEvent(Me, New QuaneVelEventBaseArgs)
        End If
    End Sub

#End Region

#Region "Action AddPlantNode Event declaration and method"
    ''' <summary>
    ''' event after try to add a plant node to the collection
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameter</param>
    ''' <remarks></remarks>
    Public Event AddPlantNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionPlantNodeArgs) Implements IQuaneVelPlant.AddPlantNodeEvent
    ''' <summary>
    ''' event before adding a plant node, so that actions can be restricted
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameter</param>
    ''' <remarks></remarks>
    Public Event AddPlantNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventAddPlantNodeValidArgs) Implements IQuaneVelPlant.AddPlantNodeValidEvent
    ''' <summary>
    ''' starts action in background thread to add a new plant node
    ''' </summary>
    ''' <param name="state">object with necessary parameters</param>
    ''' <remarks></remarks>
    Private Sub ActionAddPlantNode(ByVal state As Object)
        ' Runs on the worker started by BeginAddPlantNode. Every path inside the inner Try ends in
        ' SetAsCompleted, so a caller blocked in EndAddPlantNode is released whether the add
        ' succeeds, is rejected or throws.
        Try
            PWDebug.TraceIn()

            Dim valid As Boolean
            Dim arg As ActionParameterResult5(Of IQuaneVelPlantNode, IQuaneVelPlantNode, String, Icon, IQuaneVelProjectNode)
            Dim result As AsyncResult(Of IQuaneVelPlantNode)
            Dim ex As Exception
            Dim node As clsPlantNode
            Dim parent As IQuaneVelPlantNode
            Dim previous As IQuaneVelPlantNode
            Dim transid As String
            Dim argvalid As QuaneVelEventAddPlantNodeValidArgs

            valid = False

            ' Result1 is the parent, Result2 the previous sibling, Result3 the caption, Result4
            ' the icon and Result5 the project node, in the order BeginAddPlantNode packs them.
            arg = CType(state, ActionParameterResult5(Of IQuaneVelPlantNode, IQuaneVelPlantNode, String, Icon, IQuaneVelProjectNode))
            result = CType(arg.AsyncResult, AsyncResult(Of IQuaneVelPlantNode))

            ex = Nothing
            node = Nothing

            'start action
            Try
                'check input
                parent = arg.Result1
                previous = arg.Result2

                'check parent and previous first, clsDatabase also checks project node
                'but if project node is already attached to another plant node, then 
                'these checks would not work
                If parent IsNot Nothing Then
                    ' A given parent must already be a node of this plant.
                    valid = m_PlantCollection.Contains(arg.Result1)
                Else
                    valid = True
                End If
                If previous IsNot Nothing Then
                    valid = valid And m_PlantCollection.Contains(arg.Result2)
                    If valid And parent IsNot Nothing Then
                        ' When the parent is also given as previous, the new node becomes the
                        ' first child of that parent.
                        If parent Is previous Then
                            'we assume that user has doubleclicked on an object in order
                            'to create a new object
                            previous = Nothing
                        Else
                            'to prevent a dead branch in the tree which cannot be removed anymore
                            'we need to check now if previous belongs to parent
                            valid = parent.Children.Contains(arg.Result2)
                        End If
                    End If
                End If


                If valid And (arg.Result5 IsNot Nothing) Then
                    ' A given project node must belong to the current project's collection.
                    valid = modGlobalVariables.PWBO.Project.Collection.Contains(arg.Result5)
                End If

                If valid Then
                    ' The transaction is opened only after the inputs have passed. The Finally
                    ' below always ends it and passes valid as the outcome, including when a
                    ' listener cancels or the node constructor throws.
                    transid = PWBOPriv.DoTransactionStart()
                    'start transaction
                    Try
                        'check valid for adding item
                        argvalid = New QuaneVelEventAddPlantNodeValidArgs(arg.InvokeId, arg.Result1, arg.Result2, arg.Result3, arg.Result4, arg.Result5)
                        RaiseEvent AddPlantNodeValidEvent(Me, argvalid)
                        ' A cancel is reported through the async result as
                        ' QuaneVelExceptionValidCancel, not as a plain Nothing.
                        If argvalid.Cancel Then
                            valid = False
                            ex = New QuaneVelExceptionValidCancel
                        End If

                        'add item
                        If valid Then
                            node = New clsPlantNode(parent, _
                                                    arg.Result3, _
                                                    arg.Result4, _
                                                    arg.Result5)

                            SyncLock m_PlantCollection
                                If parent Is Nothing Then
                                    'add root node
                                    Dim pos As Integer = -1
                                    Dim i As Integer

                                    'find the position of the previous node
                                    For i = 0 To m_PlantCollection.Count - 1
                                        If m_PlantCollection(i) Is previous Then
                                            pos = i
                                            Exit For
                                        End If
                                    Next

                                    'if it is the first node then just add it, otherwise
                                    'add it after the previous node
                                    If m_PlantCollection.Count > 0 Then
                                        m_PlantCollection.Insert(pos + 1, node)
                                    Else
                                        m_PlantCollection.Add(node)
                                    End If

                                Else
                                    'add child plant node
                                    m_PlantCollection.Add(node)
                                    CType(parent, clsPlantNode).AddChild(node, previous)
                                End If

                            End SyncLock

                            'set changed flag
                            SetChangeFlag(True)
                        End If
                    Catch ex1 As Exception
                        'exception from validate
                        ex = ex1
                        valid = False
                    Finally
                        PWBOPriv.DoTransactionEnd(transid, valid)
                    End Try
                End If
            Catch ex2 As Exception
                'exception from setting
                ex = ex2
            End Try


            ' Raised before the async result completes, so listeners see the outcome before
            ' EndAddPlantNode returns. node is Nothing when nothing was added.
            RaiseEvent AddPlantNodeEvent(Me, New QuaneVelEventActionPlantNodeArgs(arg.InvokeId, valid, ex, node))

            'set async result so that blocked requests can continue
            If ex IsNot Nothing Then
                'exception
                result.SetAsCompleted(ex, False)
            Else
                'no exception set result
                If valid Then
                    result.SetAsCompleted(node, False)
                Else
                    ' Input that is rejected without an exception ends as a Nothing result.
                    result.SetAsCompleted(CType(Nothing, IQuaneVelPlantNode), False)
                End If
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' start add plantnode async
    ''' </summary>
    ''' <param name="invokeid">reference</param>
    ''' <param name="parent">parent</param>
    ''' <param name="previous">previous (to define position)</param>
    ''' <param name="caption">caption (name)</param>
    ''' <param name="icon">icon (unused so far)</param>
    ''' <param name="projnode">projectnode</param>
    ''' <param name="callback">callback method when finished</param>
    ''' <param name="state">state object, that should be available in the async result</param>
    ''' <returns>async result object</returns>
    ''' <remarks></remarks>
    Public Function BeginAddPlantNode(ByVal invokeid As String, _
                                      ByVal parent As IQuaneVelPlantNode, _
                                      ByVal previous As IQuaneVelPlantNode, _
                                      ByVal caption As String, _
                                      ByVal icon As Icon, _
                                      ByVal projnode As IQuaneVelProjectNode, _
                                      ByVal callback As AsyncCallback, _
                                      ByVal state As Object) As IAsyncResult Implements IQuaneVelPlant.BeginAddPlantNode

        'if result is nothing then callback has to do something
        Dim result As AsyncResult(Of IQuaneVelPlantNode)
        Dim arg As ActionParameterResult5(Of IQuaneVelPlantNode, IQuaneVelPlantNode, String, Icon, IQuaneVelProjectNode)

        'start thread
        result = New AsyncResult(Of IQuaneVelPlantNode)(callback, state)

        arg = New ActionParameterResult5(Of IQuaneVelPlantNode, IQuaneVelPlantNode, String, Icon, IQuaneVelProjectNode)(result, invokeid, parent, previous, caption, icon, projnode)
        ' The returned IAsyncResult completes only when ActionAddPlantNode calls SetAsCompleted.
        Return AsyncResultFactory.StartAction(arg, AddressOf Me.ActionAddPlantNode)
    End Function
    ''' <summary>
    ''' end add plantnode async
    ''' </summary>
    ''' <param name="asyncResult">async result object which holds the thread status</param>
    ''' <returns>new plantnode</returns>
    ''' <remarks></remarks>
    Public Function EndAddPlantNode(ByVal asyncResult As System.IAsyncResult) As IQuaneVelPlantNode Implements IQuaneVelPlant.EndAddPlantNode
        Return AsyncResultFactory.EndAction(Of IQuaneVelPlantNode)(asyncResult)
    End Function
#End Region

#Region "Action MovePlantNode Event declaration and method"
    ''' <summary>
    ''' event after try to move a plantnode
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameters</param>
    ''' <remarks></remarks>
    Public Event MovePlantNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionPlantNodeArgs) Implements IQuaneVelPlant.MovePlantNodeEvent
    ''' <summary>
    ''' start move plantnode async
    ''' </summary>
    ''' <param name="state">object with parameters</param>
    ''' <remarks></remarks>
    Private Sub ActionMovePlantNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()


            Dim valid As Boolean
            Dim arg As ActionParameterResult3(Of IQuaneVelPlantNode, IQuaneVelPlantNode, IQuaneVelPlantNode)
            Dim result As AsyncResult(Of Boolean)
            Dim ex As Exception
            Dim newparent As IQuaneVelPlantNode
            Dim newprevious As IQuaneVelPlantNode
            Dim node As IQuaneVelPlantNode

            valid = False

            arg = CType(state, ActionParameterResult3(Of IQuaneVelPlantNode, IQuaneVelPlantNode, IQuaneVelPlantNode))
            result = CType(arg.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing

            'start action
            Try
                newparent = arg.Result1
                newprevious = arg.Result2
                node = arg.Result3

                'check if node is in list
                valid = m_PlantCollection.Contains(node)
                If valid Then
                    'check parent
                    If newparent IsNot Nothing Then
                        valid = m_PlantCollection.Contains(newparent)
                    End If
                End If
                If valid Then
                    'check previous
                    If newprevious IsNot Nothing Then
                        valid = m_PlantCollection.Contains(newprevious)

                        If valid And (newparent IsNot Nothing) Then
                            valid = newparent.Children.Contains(newprevious)
                        End If
                    End If
                End If

                ' Unlike add and remove, a move opens no transaction.
                If valid Then
                    'move to new position

                    If (newparent IsNot Nothing) OrElse (node.Parent IsNot Nothing) Then
                        ' The old parent link is dropped only when the parent actually changes.
                        If (newparent IsNot node.Parent) Then
                            CType(node, clsPlantNode).RemoveParent()
                        End If
                    End If
                    If newparent Is Nothing Then
                        SyncLock m_PlantCollection
                            'position at root level

                            'take the node out of the list independent if it is a move
                            'or a change within the list, then find index of the previous node
                            Dim i As Integer
                            Dim pos As Integer = -1

                            m_PlantCollection.Remove(node)

                            For i = 0 To m_PlantCollection.Count - 1
                                If m_PlantCollection(i) Is newprevious Then
                                    pos = i
                                    Exit For
                                End If
                            Next

                            m_PlantCollection.Insert(pos + 1, node)
                        End SyncLock
                    Else
                        'set new parent
                        CType(node, clsPlantNode).SetParent(newparent, newprevious)
                    End If

                    'set changed flag
                    SetChangeFlag(True)
                End If
            Catch ex1 As Exception
                'exception from setting
                ex = ex1
            End Try

            ' Raised for every outcome, before the async result completes.
            RaiseEvent MovePlantNodeEvent(Me, New QuaneVelEventActionPlantNodeArgs(arg.InvokeId, valid, ex, arg.Result3))

            'set async result so that blocked requests can continue
            If ex IsNot Nothing Then
                'exception
                result.SetAsCompleted(ex, False)
            Else
                'no exception set result
                result.SetAsCompleted(valid, False)
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' begin move plantnode async
    ''' </summary>
    ''' <param name="invokeid">reference</param>
    ''' <param name="newparent">parent of new position</param>
    ''' <param name="newprevious">previous of new position</param>
    ''' <param name="node">plantnode</param>
    ''' <param name="callback">callback when finished</param>
    ''' <param name="state">state object, available in asyncresult</param>
    ''' <returns>asyncresult object</returns>
    ''' <remarks></remarks>
    Public Function BeginMovePlantNode(ByVal invokeid As String, _
                                       ByVal newparent As IQuaneVelPlantNode, _
                                       ByVal newprevious As IQuaneVelPlantNode, _
                                       ByVal node As IQuaneVelPlantNode, _
                                       ByVal callback As AsyncCallback, _
                                       ByVal state As Object) As IAsyncResult Implements IQuaneVelPlant.BeginMovePlantNode

        'if result is nothing then callback has to do something
        Dim result As AsyncResult(Of Boolean)
        Dim arg As ActionParameterResult3(Of IQuaneVelPlantNode, IQuaneVelPlantNode, IQuaneVelPlantNode)

        'start action
        result = New AsyncResult(Of Boolean)(callback, state)

        arg = New ActionParameterResult3(Of IQuaneVelPlantNode, IQuaneVelPlantNode, IQuaneVelPlantNode)(result, invokeid, newparent, newprevious, node)
        Return AsyncResultFactory.StartAction(arg, AddressOf Me.ActionMovePlantNode)
    End Function
    ''' <summary>
    ''' end move plantnode async
    ''' </summary>
    ''' <param name="asyncResult">async result object</param>
    ''' <returns>true if everything was successful, false if not</returns>
    ''' <remarks></remarks>
    Public Function EndMovePlantNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelPlant.EndMovePlantNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function
#End Region

#Region "Action RemovePlantNode Event declaration and method"
    ''' <summary>
    ''' event after try to remove a plantnode
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameters</param>
    ''' <remarks></remarks>
    Public Event RemovePlantNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionPlantNodeArgs) Implements IQuaneVelPlant.RemovePlantNodeEvent
    ''' <summary>
    ''' event before removing a plantnode, so that actions can be restricted
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameters</param>
    ''' <remarks></remarks>
    Public Event RemovePlantNodeValidEvent(ByVal sender As Object, ByVal e As QuaneVelEventRemovePlantNodeValidArgs) Implements IQuaneVelPlant.RemovePlantNodeValidEvent
    ''' <summary>
    ''' start remove plantnode async. We check also in that method for children and if children and parent
    ''' exists we perform the logic without additional events.
    ''' </summary>
    ''' <param name="state">object with parameters</param>
    ''' <remarks></remarks>
    Private Sub ActionrRemovePlantNode(ByVal state As Object)
        Try
            PWDebug.TraceIn()

            Dim valid As Boolean = False
            Dim arg As ActionParameterResult1(Of IQuaneVelPlantNode)
            Dim result As AsyncResult(Of Boolean)
            Dim ex As Exception
            Dim plantnode As IQuaneVelPlantNode
            Dim transid As String

            arg = CType(state, ActionParameterResult1(Of IQuaneVelPlantNode))
            result = CType(arg.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing
            plantnode = Nothing

            'remove node including parent relationship
            transid = ""

            'start action
            transid = PWBOPriv.DoTransactionStart()
            Try
                Dim usercancel As Boolean = False

                'deletion between baseclasses
                valid = m_PlantCollection.Contains(arg.Result1)

                'removing of childrens
                If valid Then
                    ' A cancel anywhere in the subtree stops the removal and is reported as
                    ' QuaneVelExceptionValidCancel. A failure without a cancel yields a plain
                    ' False. Nodes removed before the stop are not re-added here.
                    valid = RemovePlantNodeWithChildren(arg.InvokeId, CType(arg.Result1, clsPlantNode), usercancel)
                    If (Not valid) And usercancel Then
                        'cancel delete action
                        ex = New QuaneVelExceptionValidCancel
                    End If
                End If


            Catch ex1 As Exception
                'exception from setting
                ex = ex1
                valid = False
            Finally
                ' A transaction is ended only if one was started with a non-empty id.
                If transid <> "" Then
                    PWBOPriv.DoTransactionEnd(transid, valid)
                End If
            End Try

            'set async result so that blocked requests can continue
            If ex IsNot Nothing Then
                'exception
                result.SetAsCompleted(ex, False)
            Else
                'no exception set result
                result.SetAsCompleted(valid, False)
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' start remove plantnode async
    ''' </summary>
    ''' <param name="invokeid">reference</param>
    ''' <param name="node">plantnode</param>
    ''' <param name="callback">callback when finished</param>
    ''' <param name="state">state object, available in the async result</param>
    ''' <returns>remove plantnode</returns>
    ''' <remarks>since remove process might involve user interactions, end should be called
    ''' in a non ui thread</remarks>
    Public Function BeginRemovePlantNode(ByVal invokeid As String, _
                                         ByVal node As IQuaneVelPlantNode, _
                                         ByVal callback As AsyncCallback, _
                                         ByVal state As Object) As IAsyncResult Implements IQuaneVelPlant.BeginRemovePlantNode
        Dim result As AsyncResult(Of Boolean)
        Dim arg As ActionParameterResult1(Of IQuaneVelPlantNode)

        'start action
        result = New AsyncResult(Of Boolean)(callback, state)
        arg = New ActionParameterResult1(Of IQuaneVelPlantNode)(result, invokeid, node)

        Return AsyncResultFactory.StartAction(arg, AddressOf Me.ActionrRemovePlantNode)
    End Function
    ''' <summary>
    ''' end remove plantnode async
    ''' </summary>
    ''' <param name="asyncResult">asyncresult object</param>
    ''' <returns>true if successful remove, else false</returns>
    ''' <remarks></remarks>
    Public Function EndRemovePlantNode(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelPlant.EndRemovePlantNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function
#End Region

#Region "ChangedEvent declaration"
    ''' <summary>
    ''' event when there was a change in the plantchain
    ''' </summary>
    ''' <param name="sender">sender object</param>
    ''' <param name="e">event parameter</param>
    ''' <remarks></remarks>
    Public Event ChangedEvent(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs) Implements IQuaneVelPlant.ChangedEvent
#End Region

#Region "Properties and Public Methods"
    ''' <summary>
    ''' indicates if there was a change which is not yet saved
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Changed() As Boolean Implements IQuaneVelPlant.Changed
        Get
            Dim result As Boolean
            result = m_Changed
            Return result
        End Get
    End Property
    ''' <summary>
    ''' returns the list of plantnodes
    ''' </summary>
    ''' <value></value>
    ''' <returns>list of object</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Collection() As System.Collections.ObjectModel.ReadOnlyCollection(Of PWID.Interfaces.IQuaneVelPlantNode) Implements PWID.Interfaces.IQuaneVelPlant.Collection
        Get
            Dim list As List(Of IQuaneVelPlantNode)

            list = Nothing
            'first make a copy, since we do not know what the calling function is doing
            If m_PlantCollection IsNot Nothing Then
                'defines an access lock on the collection
                SyncLock m_PlantCollection
                    ' The copy is taken under the lock so callers can enumerate it while
                    ' background actions change the list. The read-only result does not follow
                    ' later changes.
                    list = New List(Of IQuaneVelPlantNode)(m_PlantCollection)
                End SyncLock
            Else
                'should never happen, but avoids errors
                list = New List(Of IQuaneVelPlantNode)
            End If

            'then create list and transform to readonly
            Return list.AsReadOnly
        End Get
    End Property

    Public Function GetPlantNode(ByVal id As String) As PWID.Interfaces.IQuaneVelPlantNode Implements PWID.Interfaces.IQuaneVelPlant.GetPlantNode
        Dim node As PWID.Interfaces.IQuaneVelPlantNode

        node = Nothing
        Try
            PWDebug.TraceIn()

            ' Returns the first node with a matching id, or Nothing when none matches.
            SyncLock m_PlantCollection
                For Each item As PWID.Interfaces.IQuaneVelPlantNode In m_PlantCollection
                    If item.Id = id Then
                        node = item
                        Exit For
                    End If
                Next
            End SyncLock

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        Return node
    End Function


    ''' <summary>
    ''' Handles the Reset of the database by resetting the changed flag (e.g. afterload of changes)
    ''' </summary>
    Public Sub Database_AfterSaveEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectArgs)
        Try
            PWDebug.TraceIn()

            Dim filename As String

            filename = IO.Path.GetFileName(e.Name)
            ' A save to a file whose name starts with "~$" leaves the changed flag set; any other
            ' save clears it.
            If Not filename.StartsWith("~$") Then
                SetChangeFlag(False)
            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


    Public Sub Database_BeforeSaveEvent(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs)
        'step through the plant and do node by node traceout in the right order
        'first find roots (i.e. nodes without parent)
        'then add children in the same order as they appear
        'finally set the new list as plant

        Dim newplant As New List(Of IQuaneVelPlantNode)
        Dim node As IQuaneVelPlantNode

        ' Rebuilds the list in tree order: each root, then its subtree depth first, with roots
        ' kept in their existing relative order. Example: [C1, R2, R1], where C1 is the child of
        ' R1, becomes [R2, R1, C1]. Nodes are reached only by walking down from roots, so a listed
        ' node stays in the list only if its parent chain leads to a root.
        SyncLock m_PlantCollection
            For Each node In m_PlantCollection
                If node.Parent Is Nothing Then
                    PlantNodeAddChildren(node, newplant)
                End If
            Next

            m_PlantCollection.Clear()
            m_PlantCollection.AddRange(newplant)
        End SyncLock
    End Sub

    ''' <summary>
    ''' add node and its children in hierarchical order to new plant
    ''' </summary>
    ''' <param name="node">node to be moved</param>
    ''' <param name="list">list of nodes (for ordering)</param>
    ''' <remarks>recursive call</remarks>
    Private Sub PlantNodeAddChildren(ByVal node As IQuaneVelPlantNode, ByVal list As List(Of IQuaneVelPlantNode))
        Dim child As IQuaneVelPlantNode

        ' The node goes in before its children, so in the rebuilt list a parent always comes
        ' before its descendants.
        list.Add(node)

        For Each child In node.Children
            PlantNodeAddChildren(child, list)
        Next
    End Sub

#End Region

End Class
