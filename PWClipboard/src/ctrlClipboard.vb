' A Windows Forms control that mirrors the kernel's clipboard nodes in a tree view and pastes the
' selected clipboard node into the selected project node. OnInitialized wires up the add-in,
' language helper and kernel, builds the tree with RefreshProject, and then subscribes to the
' clipboard's add and clear events. Those events are queued onto the UI thread through BeginInvoke
' into AddProjectNode and ClearProject. Every tree node holds its clipboard node Id in Tag, which
' GetNodeById and the selection handler use to map back to kernel objects. Paste goes through
' AddNode from the button, Ctrl+V or a double-click, and OnUnload removes the event handlers that
' OnInitialized added.
Imports System.ComponentModel

Imports PWUtil5.PWDebug
Imports PWUtil5.clsGlobal
Imports PWUtil5.clsGuid
Imports PWUtil5.ButtonLibrary
Imports PWUtil5

Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWID.EventArgs
Imports PWID.Base
Imports PWID.GUI.Interfaces
Imports PWID.GUI.Wnd.GUI2
Imports PWID.GUI.Common


Partial Public Class ctrlClipboard
    Inherits ctrlPWBase

    ''' <summary>
    ''' Sets m_Disposed to False so that the tree-updating methods run, and builds the delegates
    ''' that the kernel event handlers hand to BeginInvoke.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        m_Disposed = False

        m_AddProjectNodeDelegate = AddressOf Me.AddProjectNode
        m_ClearProjectDelegate = AddressOf Me.ClearProject

        ' MouseDown is hooked here by AddHandler, while the other tree events use Handles; it
        ' records the button and the drag box that DoubleClick and MouseMove read later.
        AddHandler treeProject.MouseDown, AddressOf treeProject_MouseDown
    End Sub

    Public Delegate Sub AddNodeDelegate()
    Public Delegate Sub AddProjectNodeDelegate(ByVal node As IQuaneVelClipboardNode)
    Public Delegate Sub RefreshProjectDelegate()
    Public Delegate Sub ClearProjectDelegate()

#Region "private : Constants"

    ''' <summary>
    ''' Indexes of the fixed images at the start of imgTree; ClearProject trims the list back to
    ''' CMAXIMAGE (6) images, so icons supplied by clipboard nodes always start at index 6.
    ''' </summary>
    Private Const CINTERFACE As Integer = 0
    Private Const CDEVICE As Integer = 1
    Private Const CGATEWAY As Integer = 2
    Private Const CBLOCK As Integer = 3
    Private Const CROOT As Integer = 4
    Private Const CEMPTY As Integer = 5
    Private Const CMAXIMAGE As Integer = 6
    Private Const CTYPE_INTERFACE As Integer = 0
    Private Const CTYPE_DEVICE As Integer = 1
    Private Const CTYPE_GATEWAY As Integer = 2
    Private Const CTYPE_BLOCK As Integer = 3
    Private Const CTYPE_GROUP As Integer = 4
    Private Const CTYPE_COMPANY As Integer = 5

#End Region

#Region " private : Variables "

    Private m_HostPcStr As String
    Private m_NameStr As String
    Private m_DriverStr As String
    Private m_DeviceStr As String
    Private m_GatewayStr As String
    ''' <summary>
    ''' VB gives the upper bound here, so the array has CMAXIMAGE + 1 = 7 slots, indexed 0 to 6.
    ''' </summary>
    Private m_TypeDescriptionStr(CMAXIMAGE) As String

    Private m_Source As clsAddin

    Private m_PWBO As PWID.Interfaces.IQuaneVelKernel

    ''' <summary>
    ''' Maps a clipboard node Id (the key) to the index of the image added for its icon;
    ''' ClearProject replaces it with a new, empty collection.
    ''' </summary>
    Private m_ImageMapCol As Collection
    Private m_SortedColumn As Integer = -1
    Private m_Connected As Boolean
    Private m_Disposed As Boolean

    Private m_AddProjectNodeDelegate As AddProjectNodeDelegate
    Private m_ClearProjectDelegate As ClearProjectDelegate

    Private m_Language As PWUtil5.clsControlLanguageHelper

    ''' <summary>
    ''' Area around the last mouse-down point; Rectangle.Empty after mouse-up means no drag is
    ''' pending.
    ''' </summary>
    Private m_DragBox As Rectangle
    Private m_LastMouseButton As MouseButtons = MouseButtons.None
    ''' <summary>
    ''' Filled in OnInitialized: each of slots 0 to 4 is True when the user's role is at least
    ''' Observer, Operator, Maintenance, Engineer or Administrator respectively.
    ''' </summary>
    Private m_UserFlags(5) As Boolean

#End Region

#Region " private : Methods "

    ''' <summary>
    ''' Returns at once for roles below Maintenance or when the kernel has no selected clipboard
    ''' node; otherwise it asks the kernel UI action to add that node under the kernel's selected
    ''' project node, with a new GUID for the action.
    ''' </summary>
    Private Sub AddNode()
        Try
            TraceIn()
            ' --- lib debug
            If m_PWBO.UserRole < QuaneVelEnumUserRole.Maintenance Then Return
            ' --- lib process
            If Not m_PWBO.SelectedClipboardNode Is Nothing Then
                m_PWBO.UserInterface.Action.ProjectAddClipboardNode( _
                    clsGuid.GetGuid(), _
                    m_PWBO.SelectedProjectNode, _
                    m_PWBO.SelectedClipboardNode)
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' The display name is looked up with this type's name as both group and key, the window
    ''' caption is looked up with the control's Name, and "Clipboard" is the fallback for both;
    ''' m_Source and m_Language must already be set.
    ''' </summary>
    Private Sub SetLanguage()
        ' --- init activex dll name for the outside world
        Dim group As String
        group = TypeName(Me)
        m_NameStr = m_Source.MainLanguage.GetString( _
                group, _
                group, _
                "Clipboard")
        ' --- sync language with IQuaneVelWindow.Caption
        Wnd.BeginSetCaption(clsGuid.GetGuid(), _
            m_Source.MainLanguage.GetString( _
                Name, _
                Name, _
                "Clipboard"), Nothing, Nothing)
        ' --- translate menus, toolbars, statusbars with a language util object
        m_Language.Update()
    End Sub

    ''' <summary>
    ''' Depth-first, pre-order search that compares each node's Tag as a string with id and returns
    ''' the first match; pass Nothing to start at the tree's root nodes.
    ''' </summary>
    Private Function GetNodeById(ByVal node As TreeNode, ByVal id As String) As TreeNode

        If Not node Is Nothing Then
            If CStr(node.Tag) = id Then
                Return node
            End If
        End If

        Dim n As TreeNode
        Dim src As TreeNode
        Dim sub_nodes As TreeNodeCollection
        If node Is Nothing Then
            sub_nodes = treeProject.Nodes
        Else
            sub_nodes = node.Nodes
        End If
        For Each n In sub_nodes
            src = GetNodeById(n, id)
            If Not src Is Nothing Then Return src
        Next
        Return Nothing
    End Function

    Private Sub SetNodeCaption(ByVal node As TreeNode, ByVal clipnode As IQuaneVelClipboardNode)
        Dim caption As String = ""

        caption = clipnode.Caption

        node.Text = caption
    End Sub

    ''' <summary>
    ''' A parent has to be in the tree already before its children can be nested under it, so the
    ''' order in which nodes are added matters.
    ''' </summary>
    Private Sub AddProjectNode(ByVal clipnode As IQuaneVelClipboardNode)
        Try
            TraceIn()
            ' --- check state

            If Not m_Disposed Then

                Dim ParentId As String = ""

                Dim ImageIndex As Integer
                Dim clip As IQuaneVelClipboardNode

                If clipnode.Visible Then

                    ' A non-zero count converts to True, so only clipboard nodes that have parents
                    ' enter this branch.
                    If clipnode.Parents.Count Then

                        ' Follows only the first parent until it finds a visible one; for example,
                        ' with visible A, hidden B and visible C in the chain A > B > C, C is
                        ' placed under A. If no ancestor is visible, ParentId stays empty.
                        clip = clipnode.Parents.Item(0)

                        Do Until clip.Visible

                            If clip.Parents.Count > 0 Then
                                clip = clip.Parents.Item(0)
                            Else
                                Exit Do
                            End If
                        Loop

                        If clip.Visible Then
                            ParentId = clip.Id
                        End If
                    End If

                    ' If the parent Id is empty or not in the tree, the lookup gives Nothing and
                    ' the node is added at root level.
                    Dim ParentNode As TreeNode = GetNodeById(Nothing, ParentId)

                    Dim node As TreeNode

                    ' --- set image
                    If Not clipnode.Icon Is Nothing Then
                        ' The icon is appended after the fixed images and its index is stored
                        ' under the node Id; a second add with the same Id raises in
                        ' Collection.Add, and the outer handler reports it before any tree node is
                        ' created.
                        imgTree.Images.Add(clipnode.Icon)
                        ImageIndex = imgTree.Images.Count - 1
                        m_ImageMapCol.Add(ImageIndex, clipnode.Id)
                    Else
                        ' Fallback image from protocol counts: none required and none supported
                        ' gives CEMPTY, none required but some supported gives CINTERFACE, some
                        ' required and none supported gives CDEVICE, and some of both leaves
                        ' CGATEWAY.
                        ImageIndex = CGATEWAY
                        Select Case clipnode.CatalogueObject.RequiredProtocols.Count
                            Case 0
                                If clipnode.CatalogueObject.SupportedProtocols.Count = 0 Then
                                    ImageIndex = CEMPTY
                                Else
                                    ImageIndex = CINTERFACE
                                End If
                            Case Else
                                If clipnode.CatalogueObject.SupportedProtocols.Count = 0 Then
                                    ImageIndex = CDEVICE
                                End If
                        End Select
                    End If

                    ' --- add node start
                    If Not ParentNode Is Nothing Then
                        ' The catalogue name is only the first text; SetNodeCaption then replaces
                        ' it with the clipboard node's caption.
                        node = ParentNode.Nodes.Add(clipnode.CatalogueObject.Name)
                    Else
                        node = treeProject.Nodes.Add(clipnode.CatalogueObject.Name)
                    End If
                    ' --- set image
                    With node
                        .Tag = clipnode.Id
                        .ImageIndex = ImageIndex
                        .SelectedImageIndex = ImageIndex
                    End With
                    ' --- set caption
                    SetNodeCaption(node, clipnode)
                    ' --- add node end
                    If Not ParentNode Is Nothing Then
                        ' Only the parent's children are expanded and re-sorted; root-level nodes
                        ' are not sorted here.
                        ParentNode.Expand()
                        treeProject.SortChildNodes(ParentNode)
                    End If
                    ' After each add the first root is selected, which fires AfterSelect and so
                    ' updates the kernel's selected clipboard node; index 0 exists because a node
                    ' was just added.
                    treeProject.SelectedNode = treeProject.Nodes(0)

                    ' Enabled only for roles strictly above Maintenance, while AddNode also
                    ' accepts Maintenance itself.
                    btPaste.Enabled = m_PWBO.UserRole > QuaneVelEnumUserRole.Maintenance
                End If
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Any failure during removal is ignored. The loop afterwards only checks whether any root node
    ''' is left, and the paste button is disabled when the tree is empty; this method never enables
    ''' it.
    ''' </summary>
    Private Sub DeleteProjectNode(ByVal id As String)
        Try
            TraceIn()
            ' --- check state

            If Not m_Disposed Then

                Dim childs As Boolean = False
                Dim node As TreeNode
                ' --- remove node start
                node = GetNodeById(Nothing, id)
                If Not node Is Nothing Then
                    Try
                        treeProject.Nodes.Remove(node)
                    Catch
                    End Try
                End If
                ' --- remove node end
                ' --- set buttons start
                For Each node In treeProject.Nodes
                    childs = True
                    Exit For
                Next
                If Not childs Then btPaste.Enabled = childs
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch in the kernel's collection order; a child listed before its
    ''' parent ends up at the nearest visible ancestor already in the tree, or at root level.
    ''' </summary>
    Private Sub RefreshProject()
        Try
            TraceIn()
            ' --- properties

            If Not m_Disposed Then

                Dim i As Integer
                ClearProject()

                Dim col As System.Collections.ObjectModel.ReadOnlyCollection(Of IQuaneVelClipboardNode)

                col = m_PWBO.Clipboard.Collection

                For i = 0 To col.Count - 1
                    AddProjectNode(col.Item(i))
                Next
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Removes all nodes and drops the images added for node icons; for example, with 9 images, the
    ''' last 3 are removed and the 6 fixed ones stay.
    ''' </summary>
    Private Sub ClearProject()
        Try
            TraceIn()
            ' --- check state

            If Not m_Disposed Then

                treeProject.Nodes.Clear()
                While imgTree.Images.Count > CMAXIMAGE
                    imgTree.Images.RemoveAt(imgTree.Images.Count - 1)
                End While
                m_ImageMapCol = New Collection
            End If
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

#End Region

#Region "public : Propertys, Methods, Events"

#Region "IQuaneVelInfomation interface"

    ''' <summary>
    ''' Constant GUID returned as this control's descriptor Id.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_Id() As String
        Get

            Return "{9CC55696-5F1F-4144-A5A4-304883C72708}"

        End Get
    End Property

    Public Overrides ReadOnly Property IQuaneVelInfomation_Name() As String
        Get

            Return m_NameStr

        End Get

    End Property

    Public Overrides ReadOnly Property IQuaneVelInfomation_Icon() As System.Drawing.Icon
        Get

            ' Loads the icon from a resource named CLIPBOARD.ICO, found relative to this type's
            ' namespace in its assembly.
            Return New System.Drawing.Icon([GetType](), "CLIPBOARD.ICO")

        End Get
    End Property

#End Region

#End Region

#Region " ctrlPWBase "

    ''' <summary>
    ''' The order matters: m_Source must be set before the language helper and the kernel are read,
    ''' the tree is filled before the events are subscribed, and SetLanguage comes last because it
    ''' needs both m_Source and m_Language. If an exception occurs, the function returns the default
    ''' False.
    ''' </summary>
    Protected Overloads Overrides Function OnInitialized() As Boolean
        Try
            TraceIn()

            ' --- init object
            m_Source = CType(Source, clsAddin)

            ' Registers this window's Id with the add-in; OnUnload sets it back to an empty
            ' string.
            m_Source.ClipboardWndId = Wnd.Id

            m_Language = New PWUtil5.clsControlLanguageHelper( _
                m_Source.MainLanguage, Me, Nothing)

            m_PWBO = m_Source.PWPOUiKernel.QuaneVelKernel


            RefreshProject()

            AddHandler m_PWBO.Clipboard.AddClipboardNodeEvent, AddressOf Clipboard_AddClipboardtNode
            AddHandler m_PWBO.Clipboard.ClearEvent, AddressOf Clipboard_Clear

            m_UserFlags(0) = m_PWBO.UserRole >= QuaneVelEnumUserRole.Observer
            m_UserFlags(1) = m_PWBO.UserRole >= QuaneVelEnumUserRole.Operator
            m_UserFlags(2) = m_PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance
            m_UserFlags(3) = m_PWBO.UserRole >= QuaneVelEnumUserRole.Engineer
            m_UserFlags(4) = m_PWBO.UserRole >= QuaneVelEnumUserRole.Administrator

            SetLanguage()

            TraceOut()

            Return True
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Releases the handlers and the add-in only when the base unload succeeds; otherwise the
    ''' function returns False.
    ''' </summary>
    Protected Overloads Overrides Function OnUnload() As Boolean
        Try
            TraceIn()

            If MyBase.OnUnload Then
                ' --- release object

                RemoveHandler m_PWBO.Clipboard.AddClipboardNodeEvent, AddressOf Clipboard_AddClipboardtNode
                RemoveHandler m_PWBO.Clipboard.ClearEvent, AddressOf Clipboard_Clear

                m_Source.ClipboardWndId = ""

                m_Source = Nothing

                OnUnload = True
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Applies this control's Language setting to the add-in's shared language object, then
    ''' translates the texts again.
    ''' </summary>
    Protected Overloads Overrides Sub OnLanguage()
        Try
            TraceIn()
            MyBase.OnLanguage()

            ' --- set language acording to application language
            m_Source.MainLanguage.SetLanguageLcid(Language, False)
            SetLanguage()

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

#End Region

#Region " private : Events "

    ''' <summary>
    ''' Failed kernel actions are ignored; BeginInvoke runs AddProjectNode later on the control's UI
    ''' thread and does not wait for it.
    ''' </summary>
    Private Sub Clipboard_AddClipboardtNode(ByVal sender As Object, ByVal e As QuaneVelEventActionClipboardNodeArgs)
        Try
            TraceIn()
            If e.Success Then
                BeginInvoke(m_AddProjectNodeDelegate, e.ClipboardNode)
            End If
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    Private Sub Clipboard_Clear(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs)
        Try
            TraceIn()
            If e.Success Then

                BeginInvoke(m_ClearProjectDelegate)

            End If
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Acts on Ctrl+V only when Alt and Shift are not held, and marks the key as handled only when
    ''' the role check passes.
    ''' </summary>
    Private Sub treeProject_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles treeProject.KeyDown
        Try
            TraceIn()

            Dim ctrl As Boolean

            ctrl = False
            If Not e.Alt And Not e.Shift Then
                ctrl = e.Control
            End If

            If ctrl Then
                Select Case e.KeyCode
                    Case Keys.V
                        If m_PWBO.UserRole >= QuaneVelEnumUserRole.Maintenance Then
                            AddNode()
                            e.Handled = True
                        End If
                End Select
            End If

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' A node with an empty Tag sends Nothing to the kernel as the selected clipboard node.
    ''' </summary>
    Private Sub treeProject_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeProject.AfterSelect
        Try
            TraceIn()

            Dim id As String
            Dim clip As IQuaneVelClipboardNode = Nothing

            id = CStr(treeProject.SelectedNode.Tag)
            If id <> "" Then

                clip = m_PWBO.Clipboard.GetClipboardNode(id)

            End If

            m_PWBO.BeginSetSelectedClipboardNode(clsGuid.GetGuid(), clip, Nothing, Nothing)

            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Drags start only for Engineer or higher, only with the left button held, and only after the
    ''' pointer leaves the drag box set on mouse-down; the data dragged is the node's Tag string.
    ''' </summary>
    Private Sub treeProject_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeProject.MouseMove
        If Not m_UserFlags(3) Then Return

        If (e.Button = MouseButtons.Left AndAlso m_DragBox <> Rectangle.Empty And Not m_DragBox.Contains(e.X, e.Y)) Then

            ' Proceed with the drag-and-drop, passing in the list item.
            Dim node As TreeNode = treeProject.GetNodeAt(New Point(e.X, e.Y))

            If Not node Is Nothing Then

                treeProject.DoDragDrop(node.Tag, DragDropEffects.Move)

            End If
        End If
    End Sub

    Private Sub treeProject_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        m_LastMouseButton = e.Button
        ' A drag starts once the pointer leaves the system drag box around this point.
        Dim dragSize As Size = System.Windows.Forms.SystemInformation.DragSize
        ' Centres the system drag size on the press point; for example, a 4x4 drag size with a
        ' press at (100,50) gives a box at (98,48) that is 4 wide and 4 high.
        m_DragBox = New Rectangle(New Point(e.X - dragSize.Width \ 2, e.Y - dragSize.Height \ 2), dragSize)
    End Sub

    Private Sub treeProject_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeProject.MouseUp
        m_DragBox = Rectangle.Empty
    End Sub

    ''' <summary>
    ''' The dragged text is treated as a project node Id, and lookup errors are ignored; Move is
    ''' offered only for project nodes that are not folders, otherwise the effect is left unchanged.
    ''' </summary>
    Private Sub treeProject_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles treeProject.DragOver
        Try
            TraceIn()
            If e.Data.GetDataPresent(DataFormats.Text) Then

                Dim id As String
                Dim pnode As IQuaneVelProjectNode = Nothing

                id = CStr(e.Data.GetData(DataFormats.Text))
                Try

                    pnode = m_PWBO.Project.GetProjectNode(id)

                Catch ex As Exception
                End Try

                If Not pnode Is Nothing Then
                    If pnode.NodeTyp <> QuaneVelEnumProjectNodeTyp.Folder Then
                        e.Effect = DragDropEffects.Move
                    End If
                End If
            End If
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Needs Maintenance or higher, and only project nodes whose catalogue object supports the
    ''' Clipboard use case are added; the tree changes only when the kernel's add event reaches
    ''' AddProjectNode.
    ''' </summary>
    Private Sub treeProject_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles treeProject.DragDrop
        Try
            TraceIn()

            If m_UserFlags(2) AndAlso e.Data.GetDataPresent(DataFormats.Text) Then

                Dim id As String
                Dim pnode As IQuaneVelProjectNode = Nothing

                id = CStr(e.Data.GetData(DataFormats.Text))
                Try

                    pnode = m_PWBO.Project.GetProjectNode(id)

                Catch ex As Exception
                End Try

                If Not pnode Is Nothing Then
                    If pnode.CatalogueObject.UseCaseSupported(QuaneVelEnumDeviceUseCase.Clipboard) Then
                        m_PWBO.UserInterface.Action.ClipboardAddProjectNode(clsGuid.GetGuid(), pnode)
                    End If
                End If
            End If
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Only a left-button double-click pastes, and BeginInvoke runs AddNode after the current
    ''' message has been handled.
    ''' </summary>
    Private Sub treeProject_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles treeProject.DoubleClick
        Try
            TraceIn()
            If m_LastMouseButton = MouseButtons.Left Then BeginInvoke(New AddNodeDelegate(AddressOf Me.AddNode))
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Paste from the button follows the same path as Ctrl+V, including the role check inside
    ''' AddNode.
    ''' </summary>
    Private Sub btPaste_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btPaste.Click
        Try
            TraceIn()
            AddNode()
            TraceOut()
        Catch ex As Exception
            ShowException(ex)
            Cursor.Current = Cursors.Default
        End Try
    End Sub

#End Region

End Class
