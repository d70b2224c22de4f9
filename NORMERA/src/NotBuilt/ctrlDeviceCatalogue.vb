' Shows the device catalogue as four sorted trees, by vendor, group, type and protocol, on tabs.
' Beside them, a grid lists the catalogue nodes that match the selected tree node. The string
' passed at initialization picks one of four modes: plain catalogue, add device, add device by
' topology scan, or catalogue administration. RefreshCatalogue rebuilds all trees and restores the
' previous selection from a path string; selecting a tree node runs UpdateNode, which refills the
' grid and then runs SelectModule, UpdateModule and SetMenuState in that order. Kernel selection
' events are marshalled to the UI thread, while a node visibility change only sets m_bDirty so the
' rebuild happens at the next tree, tab or selection event. Interact is a re-entrancy guard with a
' wait cursor that keeps selection changes made by the code from re-running these handlers, and
' column layout, sort, tree width and hidden-device settings are kept in the registry under one
' section per mode.
Option Explicit On
Option Strict On

Imports System.Collections.ObjectModel
Imports C1.Win.C1FlexGrid
Imports PWUtil5
Imports PWID.Interfaces
Imports PWID.Classes
Imports PWID.Enumerations
Imports PWID.EventArgs


Public Class ctrlDeviceCatalogue

    ''' <summary>
    ''' Image indexes into imgTree: indexes below CMAXIMAGE are the fixed images, and anything at or
    ''' above it is appended at run time by RefreshCatalogue and removed again at its start. CBLOCK
    ''' and CGROUP also serve as indexes into m_UserFlags, where they stand for user roles of at
    ''' least 4 and at least 5.
    ''' </summary>
    Private Const CINTERFACE As Integer = 0
    Private Const CDEVICE As Integer = 1
    Private Const CGATEWAY As Integer = 2
    Private Const CBLOCK As Integer = 3
    Private Const CGROUP As Integer = 4
    Private Const CQUANEVEL As Integer = 5
    Private Const CROOT As Integer = 6
    Private Const CMAXIMAGE As Integer = 7

    ''' <summary>
    ''' Values stored in TreeNode.Tag to say what a tree node stands for. The first three equal
    ''' CINTERFACE, CDEVICE and CGATEWAY, which UpdateNode relies on when it compares a type node's
    ''' Tag with the image-based showCrit; CTYPE_ROOT (7) differs from CROOT (6), while
    ''' CTYPE_COMPANY equals CQUANEVEL (5).
    ''' </summary>
    Private Const CTYPE_INTERFACE As Integer = 0
    Private Const CTYPE_DEVICE As Integer = 1
    Private Const CTYPE_GATEWAY As Integer = 2
    Private Const CTYPE_BLOCK As Integer = 3
    Private Const CTYPE_GROUP As Integer = 4
    Private Const CTYPE_COMPANY As Integer = 5
    Private Const CTYPE_PROTOCOL As Integer = 6
    Private Const CTYPE_ROOT As Integer = 7

    ''' <summary>
    ''' Lower limits enforced after a column resize: the broad one for the DevName and Vendor
    ''' columns, the narrow one for every other column.
    ''' </summary>
    Private Const BROAD_COL_MINWIDTH As Integer = 100
    Private Const NARROW_COL_MINWIDTH As Integer = 50

    ''' <summary>
    ''' Height of pnlModule chosen in OnInitialized: the admin value in catalogue administration
    ''' mode, the normal value otherwise.
    ''' </summary>
    Private Const BOTTOMAREA_NORMAL_HEIGHT As Integer = 56
    Private Const BOTTOMAREA_ADMIN_HEIGHT As Integer = 49

    'separator between node names in path
    'this is CR, so it cannot be included in node names
    Const CNODE_PATH_DELIMITER As Char = ControlChars.Cr

    ''' <summary>
    ''' Set once in OnInitialized from one argument string compared with three distinct values, so
    ''' at most one of m_AddDevice, m_AddDeviceTopologyScan and m_CatalogueAdmin is True, and
    ''' m_DevCatalogue is True exactly when none of them is.
    ''' </summary>
    Private m_AddDevice As Boolean
    Private m_CatalogueAdmin As Boolean
    Private m_DevCatalogue As Boolean
    Private m_AddDeviceTopologyScan As Boolean
    ''' <summary>
    ''' Whether the tree panel is shown; UpdateTreeView applies it, and SaveSettings stores it.
    ''' </summary>
    Private m_TreeViewVisible As Boolean
    ''' <summary>
    ''' Width to restore while the tree panel is hidden; 0 means no width is stored. LoadSettings
    ''' fills it from the registry, and UpdateTreeView consumes it.
    ''' </summary>
    Private m_TreeViewWidth As Integer
    ''' <summary>
    ''' Hidden (not Visible) catalogue nodes are listed only when this is set and
    ''' m_UserFlags(CGROUP) is True, that is for a user role of at least 5.
    ''' </summary>
    Private m_ShowHidden As Boolean
    ''' <summary>
    ''' Sort reapplied to the grid after every refill in UpdateNode; flxModule_AfterSort keeps it
    ''' current, and LoadSettings and SaveSettings persist it per mode.
    ''' </summary>
    Private m_SortOrder As SortFlags
    Private m_SortColName As String
    ''' <summary>
    ''' In the add device modes, the grid selection is held here instead of being sent to the
    ''' kernel; btOk_Click passes it on.
    ''' </summary>
    Private m_CatalogNode As IQuaneVelCatalogueNode
    ''' <summary>
    ''' Set True by ValidateCheck whenever a checkbox differs from the node's Visible value; nothing
    ''' in this class sets it back, and btOk_Click applies changes only when it is True.
    ''' </summary>
    Private m_CatalogChanged As Boolean = False
    ''' <summary>
    ''' Catalogue node to pending checkbox value (Boolean) in admin mode. The table outlives grid
    ''' refills so that UpdateNode can show edits again after a tree change; btOk_Click applies the
    ''' entries whose value differs from Visible.
    ''' </summary>
    Private m_ChangedCatNodesHTable As Hashtable
    ''' <summary>
    ''' Set by CatalogueNode_OnVisible and cleared by RefreshCatalogue; the tree, tab and kernel
    ''' selection handlers test it and rebuild the trees first.
    ''' </summary>
    Private m_bDirty As Boolean = False

    Private m_AllDevicesStr As String
    Private m_DriverStr As String
    Private m_DeviceStr As String
    Private m_GatewayStr As String
    Private m_NoDevicesStr As String
    ''' <summary>
    ''' Indexed by the CTYPE_* Tag value (0 to 7); filled by SetLanguage and read by SetTreeInfo for
    ''' the description label.
    ''' </summary>
    Private m_TypeDescriptionStr(7) As String

    ''' <summary>
    ''' Host add-in and kernel interface, both assigned in OnInitialized; the handlers and helpers
    ''' below use them without a Nothing test.
    ''' </summary>
    Private m_Source As clsAddin
    Private m_PWBO As IQuaneVelKernel

    ''' <summary>
    ''' Catalogue node Id to imgTree index for nodes that bring their own icon; rebuilt by
    ''' RefreshCatalogue and read by UpdateNode for the grid's name column.
    ''' </summary>
    Private m_ImageMapCol As Collection
    ''' <summary>
    ''' Drag gesture state: flxModule_MouseMove starts a drag only while m_DragBox is set, the
    ''' pointer is outside it and m_DragMouseRow is above the header row. MouseUp resets both values
    ''' to -1 and Rectangle.Empty.
    ''' </summary>
    Private m_DragBox As Rectangle
    Private m_DragMouseRow As Integer = -1
    ''' <summary>
    ''' flxModule_DoubleClick adds a node in plain catalogue mode only when this holds
    ''' MouseButtons.Left.
    ''' </summary>
    Private m_LastMouseButton As MouseButtons = MouseButtons.None

    Private m_Language As clsControlLanguageHelper

    Private m_NameStr As String
    ''' <summary>
    ''' Protocol Id (key) to protocol name, filled in the order the protocol tree nodes are added;
    ''' GetProtocolIdForTreeNode uses it to find a protocol tree node's Id, since names need not be
    ''' unique.
    ''' </summary>
    Private m_ColProt As clsCollection

    ''' <summary>
    ''' State of Interact: whether the control is blocked, and the cursor to restore when it is
    ''' released.
    ''' </summary>
    Private m_InteractionBlocked As Boolean
    Private m_LastCursor As Cursor

    ''' <summary>
    ''' Element i is True when the kernel user role is at least i + 1; OnInitialized sets elements 0
    ''' to 4, and element 5 stays False.
    ''' </summary>
    Private m_UserFlags(5) As Boolean

    ''' <summary>
    ''' True until the first OnParentVisibleChanged, which then applies the stored tree width once.
    ''' </summary>
    Private m_TrewViewWidthInit As Boolean = True

#Region "Form functions"

    ''' <summary>
    ''' Requires a user role of at least 4 and a catalogue node selected in the kernel, and asks the
    ''' kernel to add that node under the currently selected project node. It is called from the Add
    ''' menu and, through BeginInvoke, from a left double-click.
    ''' </summary>
    Private Sub AddNode()
        Try
            PWDebug.TraceIn()
            If m_UserFlags(CBLOCK) AndAlso m_PWBO.SelectedCatalogueNode IsNot Nothing Then m_PWBO.UserInterface.Action.ProjectAddCatalogueNode(clsGuid.GetGuid(False), m_PWBO.SelectedProjectNode, m_PWBO.SelectedCatalogueNode)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Fills lblPath and lblDesc for the selected tree node, and clears both when nothing is
    ''' selected. The counts come from UpdateNode: visiblenodecount is the number of grid rows, and
    ''' allnodecount is the size of the whole catalogue.
    ''' </summary>
    Private Sub SetTreeInfo(ByVal tree As TreeView, ByVal visiblenodecount As Integer, ByVal allnodecount As Integer)
        If tree.SelectedNode Is Nothing Then
            lblPath.Text = ""
            lblDesc.Text = ""
            Exit Sub
        End If

        Dim Node As TreeNode = tree.SelectedNode
        ' FullPath joins node texts with the tree's PathSeparator. With root text R, vendor V and
        ' a gateway node, and 3 of 10 nodes listed, the label reads " R\V\Gateway (3/10 DTMs)";
        ' with 10 of 10 it reads "(10 DTMs)", and with 0 rows no count is added. The tooltip keeps
        ' the path without counts.
        Dim NodePath As String = Node.FullPath

        If visiblenodecount > 0 Then
            If visiblenodecount <> allnodecount Then
                NodePath = NodePath & " (" & visiblenodecount.ToString & "/" & allnodecount.ToString & " DTMs)"
            Else
                NodePath = NodePath & " (" & allnodecount.ToString & " DTMs)"
            End If
        End If

        lblPath.Text = " " & NodePath
        ToolTip.SetToolTip(lblPath, Node.FullPath)


        Dim NodeType As Integer
        Dim Description As String

        NodeType = CInt(Node.Tag)
        ' The root shows its own description, and nodes below the root of the protocol tree show
        ' none.
        If IsNothing(Node.Parent) Then
            Description = m_TypeDescriptionStr(NodeType)
        ElseIf tree Is treeProtocoll Then
            Description = ""
        Else
            Description = m_TypeDescriptionStr(NodeType)
            ' First-level vendor and group nodes (Tags 5 and 4, the same values as CQUANEVEL and
            ' CGROUP) are prefixed with their own name.
            If CInt(Node.Parent.Tag) = CTYPE_ROOT Then
                If (NodeType = CQUANEVEL) Or _
                   (NodeType = CGROUP) Then Description = Node.Text & " " & Description
            Else
                ' Deeper nodes are a type or group under a vendor, group or protocol: a group node
                ' is prefixed with its own text, then the parent's text is prefixed. With the
                ' default texts, a gateway node (Tag 2) under vendor V reads "V Gateway(s)".
                If (NodeType = CGROUP) Then Description = Node.Text & " " & Description
                Description = Node.Parent.Text & " " & Description
            End If
        End If
        lblDesc.Text = Description

        Node = Nothing

    End Sub

    ''' <summary>
    ''' Reloads every caption through MainLanguage.GetString(form name, key, default text), where
    ''' the third argument is used when no translation exists. The tree texts come from these
    ''' strings, so the trees are rebuilt afterwards unless refreshcatalogueflag is False.
    ''' </summary>
    Private Sub SetLanguage(Optional ByVal refreshcatalogueflag As Boolean = True)
        Dim formName As String
        Dim textItem As String = ""

        'check if helper is loaded
        m_Language.Update()

        'now set all strings

        'list some strings for from code
        formName = TypeName(Me)
        m_AllDevicesStr = m_Source.MainLanguage.GetString(formName, "AllDevices", "Alle Geräte")
        m_DriverStr = m_Source.MainLanguage.GetString(formName, "Driver", "Treiber")
        m_DeviceStr = m_Source.MainLanguage.GetString(formName, "Device", "Gerät")
        m_GatewayStr = m_Source.MainLanguage.GetString(formName, "Gateway", "Gateway")
        m_NoDevicesStr = m_Source.MainLanguage.GetString(formName, "NoDevices", "Keine Geräte zum Auswahl")
        ' The key is "Type" plus the Tag value: Str(3) gives " 3" with a leading sign space, and
        ' Trim turns it into "Type3".
        m_TypeDescriptionStr(CTYPE_INTERFACE) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_INTERFACE)), "Treiber")
        m_TypeDescriptionStr(CTYPE_DEVICE) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_DEVICE)), "Gerät(e)")
        m_TypeDescriptionStr(CTYPE_GATEWAY) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_GATEWAY)), "Gateway(s)")
        m_TypeDescriptionStr(CTYPE_BLOCK) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_BLOCK)), "Blockgerät(e)")
        m_TypeDescriptionStr(CTYPE_GROUP) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_GROUP)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_COMPANY) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_COMPANY)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_ROOT) = m_Source.MainLanguage.GetString(formName, "Type" & Trim(Str(CTYPE_ROOT)), "Alle Geräte")

        'tab texts
        TabPageCompany.Title = m_Source.MainLanguage.GetString(formName, "TabPageCompany", "Hersteller")
        TabPageTyp.Title = m_Source.MainLanguage.GetString(formName, "TabPageTyp", "Typ")
        TabPageGroup.Title = m_Source.MainLanguage.GetString(formName, "TabPageGroup", "Gruppe")
        TabPageProtocol.Title = m_Source.MainLanguage.GetString(formName, "TabPageProtocol", "Protokoll")

        'set caption of parent form
        If m_AddDevice Or m_AddDeviceTopologyScan Then
            textItem = m_Source.MainLanguage.GetString(formName, "AddDevice", "Gerät für")
            Wnd.BeginSetCaption(clsGuid.GetGuid(False), textItem, Nothing, Nothing)
        ElseIf m_CatalogueAdmin Then
            textItem = m_Source.MainLanguage.GetString(formName, "CatalogueAdmin", "Gerätekatalog Verwaltung")
            Wnd.BeginSetCaption(clsGuid.GetGuid(False), textItem, Nothing, Nothing)
        End If

        'strings in flxModule
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleDevName", "Gerät")
        ' Row 0 is the grid header, addressed by column name. Each column menu item gets the same
        ' text as its header, because cmnModule_Popup shows these items as column toggles.
        flxModule.SetData(0, "DevName", textItem)
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleProtocol", "Protokoll")
        flxModule.SetData(0, "Protocol", textItem)
        mnColumnProtocol.Text = textItem
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleVendor", "Hersteller")
        flxModule.SetData(0, "Vendor", textItem)
        mnColumnVendor.Text = textItem
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleDevGroup", "Gruppe")
        flxModule.SetData(0, "DevGroup", textItem)
        mnColumnGroup.Text = textItem
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleDevVersion", "Geräte-Version")
        flxModule.SetData(0, "DevVersion", textItem)
        mnColumnDevVersion.Text = textItem
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleFDTVersion", "FDT-Version")
        flxModule.SetData(0, "FDTVersion", textItem)
        mnColumnFDTVersion.Text = textItem
        textItem = m_Source.MainLanguage.GetString(formName, "flxModuleDTMVersion", "DTM-Version")
        flxModule.SetData(0, "DTMVersion", textItem)
        mnColumnDTMVersion.Text = textItem

        mnModuleInfo.Text = m_Source.MainLanguage.GetString(formName, "mnModuleInfo", "&Info")
        mnModuleAdd.Text = m_Source.MainLanguage.GetString(formName, "mnModuleAdd", "&Hinzufügen")

        TitleBar1.Text = m_Source.MainLanguage.GetString(formName, "TitleBar1", "Baum-Ansicht")

        ' Returned by IQuaneVelInfomation_Name.
        m_NameStr = CType(m_Source, IQuaneVelInfomation).Name

        ' Runs last so that the rebuilt root and category nodes pick up the new m_AllDevicesStr,
        ' m_DriverStr, m_GatewayStr and m_DeviceStr.
        If refreshcatalogueflag Then RefreshCatalogue()

    End Sub

    ''' <summary>
    ''' Rebuilds the type, vendor, protocol and group trees from the kernel catalogue, then
    ''' reselects the previously selected node, which also refills the grid. It does nothing when
    ''' Interact(True) fails because a block is already held, so callers that set m_bDirty rely on a
    ''' later call.
    ''' </summary>
    Private Sub RefreshCatalogue()
        Try
            PWDebug.TraceIn()

            'block interaction
            If Interact(True) Then

                'init catalog image
                m_ImageMapCol = New Collection()

                'remove all additional images from imagelist
                With imgTree.Images
                    ' Drops the run-time images so indexes 0 to CMAXIMAGE - 1 stay the fixed ones;
                    ' with 12 images, index 7 is removed five times. Vendor and node icons are
                    ' appended again below, and m_ImageMapCol is rebuilt to match.
                    While .Count > CMAXIMAGE
                        .RemoveAt(CMAXIMAGE)
                    End While
                End With

                'save path of current selected node
                Dim ExtensionTree As TreeView = GetActivatedTree()
                Dim Path As String = ""
                Dim Node As TreeNode = Nothing
                Dim NodeLevel As Integer
                ' Builds the selection path from leaf to root, so the root comes first. A gateway
                ' node under vendor V under the root gives "7", CR, "V", CR, "2", CR; the trailing
                ' delimiter leaves an empty last segment, which SelectNode skips.
                If (Not (IsNothing(ExtensionTree))) AndAlso (Not (IsNothing(ExtensionTree.SelectedNode))) Then

                    'create path of selected node
                    Node = ExtensionTree.SelectedNode
                    NodeLevel = 0
                    While Not (IsNothing(Node))
                        Select Case CInt(Node.Tag)
                            Case CTYPE_INTERFACE, CTYPE_DEVICE, CTYPE_GATEWAY, CTYPE_BLOCK, CTYPE_ROOT
                                ' Type and root nodes are recorded by Tag, because their texts
                                ' come from language strings that SetLanguage may have just
                                ' changed; vendor, group and protocol nodes are recorded by text.
                                Path = CStr(Node.Tag) & CNODE_PATH_DELIMITER & Path
                            Case Else
                                Path = Node.Text & CNODE_PATH_DELIMITER & Path
                        End Select
                        Node = Node.Parent
                        NodeLevel += 1
                    End While

                End If

                ' Get the actual kernel interface.'
                Dim CatNodeCol As ReadOnlyCollection(Of IQuaneVelCatalogueNode) = m_PWBO.Catalogue.Collection

                ' Get all values to show.'
                Dim fShowHidden As Boolean = (m_ShowHidden And m_UserFlags(CGROUP))


                ' The visibility checkbox column appears only in catalogue administration.
                flxModule.Cols.Item("CheckBox").Visible = m_CatalogueAdmin

                Dim RootNode As TreeNode
                Dim ParentNode As TreeNode
                Dim CatNode As IQuaneVelCatalogueNode
                Dim NodeCol As clsCollection
                Dim NewEntry As Boolean
                Dim IconIndex As Integer
                Dim I As Integer
                Dim J As Integer
                Dim K As Integer
                Dim DriverCount, DeviceCount, GatewayCount As Integer


                ' refresh "Type" tree
                treeTyp.Sorted = True
                treeTyp.SuspendLayout()
                With treeTyp.Nodes
                    .Clear()
                    RootNode = .Add(m_AllDevicesStr)
                    With RootNode
                        .ImageIndex = CROOT
                        .SelectedImageIndex = CROOT
                        .Tag = CTYPE_ROOT
                    End With
                End With

                ' The type tree gets one child per category found among the shown nodes.
                ' RequiredProtocols plus SupportedProtocols makes a gateway, RequiredProtocols
                ' alone a device, SupportedProtocols alone a driver, and a node with neither is
                ' counted nowhere. The scan stops once all three are found, since only their
                ' presence matters.
                With RootNode.Nodes
                    DriverCount = 0
                    DeviceCount = 0
                    GatewayCount = 0
                    For Each CatNode In CatNodeCol
                        If Not CatNode.PrivateNode And (CatNode.Visible Or fShowHidden) Then
                            If CatNode.RequiredProtocols.Count > 0 Then
                                If CatNode.SupportedProtocols.Count > 0 Then
                                    GatewayCount += 1
                                Else
                                    DeviceCount += 1
                                End If
                            Else
                                If CatNode.SupportedProtocols.Count > 0 Then
                                    DriverCount += 1
                                End If
                            End If
                            If (DriverCount > 0) And (DeviceCount > 0) And (GatewayCount > 0) Then Exit For
                        End If
                    Next

                    If DriverCount > 0 Then
                        Node = .Add(m_DriverStr)
                        With Node
                            .ImageIndex = CINTERFACE
                            .SelectedImageIndex = CINTERFACE
                            .Tag = CTYPE_INTERFACE
                        End With
                    End If
                    If GatewayCount > 0 Then
                        Node = .Add(m_GatewayStr)
                        With Node
                            .ImageIndex = CGATEWAY
                            .SelectedImageIndex = CGATEWAY
                            .Tag = CTYPE_GATEWAY
                        End With
                    End If
                    If DeviceCount > 0 Then
                        Node = .Add(m_DeviceStr)
                        With Node
                            .ImageIndex = CDEVICE
                            .SelectedImageIndex = CDEVICE
                            .Tag = CTYPE_DEVICE
                        End With
                    End If
                End With
                RootNode.Expand()
                treeTyp.ResumeLayout(False)




                ' refresh "Company" tree
                treeCompany.Sorted = True
                treeCompany.SuspendLayout()
                With treeCompany.Nodes
                    .Clear()

                    ' Create node collection.'
                    NodeCol = New clsCollection()

                    ' NodeCol is keyed by vendor name, and a vendor node is created only when Add
                    ' returns True for that key, which gives one node per vendor.
                    RootNode = .Add(m_AllDevicesStr)

                    With RootNode
                        .ImageIndex = CROOT
                        .SelectedImageIndex = CROOT
                        .Tag = CTYPE_ROOT
                    End With
                End With

                With RootNode.Nodes
                    CatNode = Nothing

                    For I = 0 To CatNodeCol.Count - 1
                        CatNode = CatNodeCol.Item(I)

                        If Not CatNode.PrivateNode And (CatNode.Visible Or fShowHidden) Then

                            NewEntry = NodeCol.Add(CatNode.Vendor, CatNode.Vendor)

                            If NewEntry Then
                                Dim Name As String = CatNode.Vendor
                                Node = .Add(Name)

                                ' Vendor icons come from ICONS\ICONS.INI, section VENDORICONS,
                                ' keyed by vendor name; the value is a file name under ICONS\. An
                                ' unset entry or a file that cannot be loaded leaves the CQUANEVEL
                                ' image.
                                Dim IconFile As String = clsInifile.GetSettingIni(m_Source.QuaneVel.Path & "ICONS\ICONS.INI", "VENDORICONS", CatNode.Vendor, "")
                                Dim VendorIcon As Image
                                If IconFile <> "" Then
                                    Try
                                        ' A copy is kept so the file image can be released at once.
                                        Using FileIcon As Image = System.Drawing.Image.FromFile(m_Source.QuaneVel.Path & "ICONS\" & IconFile)
                                            VendorIcon = New Bitmap(FileIcon)
                                        End Using

                                        imgTree.Images.Add(VendorIcon)
                                        ' The appended vendor image is the last one in the list.
                                        IconIndex = imgTree.Images.Count - 1
                                    Catch ee As Exception
                                        IconIndex = CQUANEVEL
                                    End Try

                                Else
                                    IconIndex = CQUANEVEL
                                End If

                                With Node
                                    .ImageIndex = IconIndex
                                    .SelectedImageIndex = IconIndex
                                    .Tag = CTYPE_COMPANY
                                End With

                                ParentNode = Node

                                Dim GroupNodeCol As New clsCollection()
                                Dim ProtocolNodeCol As New clsCollection()

                                Dim ProtocolID As String

                                ' Decides which category children this vendor gets, using the same
                                ' rule as the type tree.
                                DriverCount = 0
                                DeviceCount = 0
                                GatewayCount = 0
                                For J = I To CatNodeCol.Count - 1
                                    CatNode = CatNodeCol.Item(J)
                                    If CatNode.Vendor = Name Then

                                        GroupNodeCol.Add(CatNode.Group, CatNode.Group)

                                        Dim SubNodeCol As New clsCollection()
                                        Dim ProtCol As ReadOnlyCollection(Of QuaneVelProtocol)

                                        ProtCol = CatNode.RequiredProtocols
                                        For K = 0 To ProtCol.Count - 1
                                            ProtocolID = ProtCol.Item(K).Name
                                            ProtocolNodeCol.Add(ProtCol.Item(K), ProtocolID)
                                        Next
                                        ProtCol = CatNode.SupportedProtocols
                                        For K = 0 To ProtCol.Count - 1
                                            ProtocolID = ProtCol.Item(K).Name
                                            ProtocolNodeCol.Add(ProtCol.Item(K), ProtocolID)
                                        Next

                                        If CatNode.RequiredProtocols.Count > 0 Then
                                            If CatNode.SupportedProtocols.Count > 0 Then
                                                GatewayCount += 1
                                            Else
                                                DeviceCount += 1
                                            End If
                                        Else
                                            If CatNode.SupportedProtocols.Count > 0 Then DriverCount += 1
                                        End If
                                        ' Stops once all three categories are present for this
                                        ' vendor.
                                        If (DriverCount > 0) And (DeviceCount > 0) And (GatewayCount > 0) Then Exit For
                                    End If
                                Next

                                With ParentNode.Nodes
                                    If DriverCount > 0 Then
                                        Node = .Add(m_DriverStr)
                                        With Node
                                            .ImageIndex = CINTERFACE
                                            .SelectedImageIndex = CINTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With
                                    End If
                                    If GatewayCount > 0 Then
                                        Node = .Add(m_GatewayStr)
                                        With Node
                                            .ImageIndex = CGATEWAY
                                            .SelectedImageIndex = CGATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If
                                    If DeviceCount > 0 Then
                                        Node = .Add(m_DeviceStr)
                                        With Node
                                            .ImageIndex = CDEVICE
                                            .SelectedImageIndex = CDEVICE
                                            .Tag = CTYPE_DEVICE
                                        End With
                                    End If
                                End With

                            End If
                        End If
                    Next
                End With
                RootNode.Expand()
                treeCompany.ResumeLayout(False)


                ' refresh "Protocoll" tree
                treeProtocoll.Sorted = True
                treeProtocoll.SuspendLayout()
                With treeProtocoll.Nodes

                    ' Clear the tree view.
                    .Clear()


                    ' Create node collection.'
                    NodeCol = New clsCollection()

                    ' Add root node.'
                    RootNode = .Add(m_AllDevicesStr)

                    ' Initialize the new node.'
                    With RootNode
                        .ImageIndex = CROOT
                        .SelectedImageIndex = CROOT
                        .Tag = CTYPE_ROOT
                    End With
                End With

                With RootNode.Nodes
                    Dim Protocol As QuaneVelProtocol

                    ' Collect the protocols of all catalogue nodes.'
                    For Each CatNode In CatNodeCol

                        ' Check node's visibility status and prepare protocol nodes.'
                        If Not CatNode.PrivateNode And (CatNode.Visible Or fShowHidden) Then

                            For Each Protocol In CatNode.RequiredProtocols
                                NodeCol.Add(Protocol, Protocol.Id)
                            Next
                            For Each Protocol In CatNode.SupportedProtocols
                                NodeCol.Add(Protocol, Protocol.Id)
                            Next

                        End If

                    Next

                    'Create protocol BO collection
                    m_ColProt = New clsCollection

                    ' Iterate through all protocol nodes and create tree nodes.'
                    For I = 1 To NodeCol.Count
                        ' Actual protocol node.'
                        Protocol = CType(NodeCol.Item(I, Nothing), QuaneVelProtocol)
                        m_ColProt.Add(Protocol.Name, Protocol.Id)

                        ' Create actual protocol node in "Protocol Tree" tree view.'
                        Node = .Add(Protocol.Name)
                        With Node
                            .ImageIndex = CGROUP
                            .SelectedImageIndex = CGROUP
                            .Tag = CTYPE_PROTOCOL
                        End With

                        ' Get actual node.'
                        ParentNode = Node

                        Dim Supported As Boolean

                        ' Count all needed and supported devices, gateways and drivers.'
                        DriverCount = 0
                        DeviceCount = 0
                        GatewayCount = 0
                        ' Counts over the whole catalogue, without the visibility test used when
                        ' collecting protocols. A node that requires this protocol counts as a
                        ' gateway if it supports any protocol, else as a device; otherwise, if it
                        ' supports this protocol, it counts as a gateway when it requires any
                        ' protocol, else as a driver. A node requiring A and supporting B is a
                        ' gateway under both A and B.
                        For Each CatNode In CatNodeCol

                            'Init.'
                            Supported = False

                            ' Check protocol relations.'
                            For J = 0 To CatNode.RequiredProtocols.Count - 1

                                If Protocol.Id = CatNode.RequiredProtocols(J).Id Then
                                    Supported = True
                                    Exit For
                                End If

                            Next

                            ' Count device (needs at least one required protocol).'
                            If Supported Then
                                If CatNode.SupportedProtocols.Count > 0 Then
                                    GatewayCount += 1
                                Else
                                    DeviceCount += 1
                                End If
                            End If

                            ' Count driver (in case deriver, no required protocol is supported).'
                            If (CatNode.RequiredProtocols.Count = 0 Or Not (Supported)) Then
                                For J = 0 To CatNode.SupportedProtocols.Count - 1

                                    If Protocol.Id = CatNode.SupportedProtocols(J).Id Then
                                        If CatNode.RequiredProtocols.Count > 0 Then
                                            GatewayCount += 1
                                            Exit For
                                        Else
                                            DriverCount += 1
                                            Exit For
                                        End If
                                    End If

                                Next

                            End If

                        Next

                        ' Add child nodes.'
                        With ParentNode.Nodes
                            ' Add driver nodes.'
                            If DriverCount > 0 Then
                                Node = .Add(m_DriverStr)
                                With Node
                                    .ImageIndex = CINTERFACE
                                    .SelectedImageIndex = CINTERFACE
                                    .Tag = CTYPE_INTERFACE
                                End With
                            End If

                            ' Add gateway nodes.'
                            If GatewayCount > 0 Then
                                Node = .Add(m_GatewayStr)
                                With Node
                                    .ImageIndex = CGATEWAY
                                    .SelectedImageIndex = CGATEWAY
                                    .Tag = CTYPE_GATEWAY
                                End With
                            End If

                            ' Add device nodes.'
                            If DeviceCount > 0 Then
                                Node = .Add(m_DeviceStr)
                                With Node
                                    .ImageIndex = CDEVICE
                                    .SelectedImageIndex = CDEVICE
                                    .Tag = CTYPE_DEVICE
                                End With
                            End If
                        End With
                    Next
                End With
                RootNode.Expand()
                treeProtocoll.ResumeLayout(False)


                'Set group tree view

                treeGroup.Sorted = True
                treeGroup.SuspendLayout()
                With treeGroup.Nodes
                    ' Clear the tree view.
                    .Clear()

                    ' Create node collection.'
                    NodeCol = New clsCollection()

                    ' Add root node.'
                    RootNode = .Add(m_AllDevicesStr)
                    ' Initialize the new node.'
                    With RootNode
                        .ImageIndex = CROOT
                        .SelectedImageIndex = CROOT
                        .Tag = CTYPE_ROOT
                    End With
                End With

                With RootNode.Nodes
                    ' Iterate through catalogue nodes and create image add group nodes.'
                    For Each CatNode In CatNodeCol

                        ' Check node's visibility status and draw icon.'
                        If Not CatNode.PrivateNode And (CatNode.Visible Or fShowHidden) Then

                            ' Add icon.'
                            If Not (CatNode.Icon Is Nothing) Then
                                ' One image is appended per shown node that has an icon, even when
                                ' two nodes share the same picture, and it is keyed by node Id in
                                ' m_ImageMapCol.
                                imgTree.Images.Add(CatNode.Icon)
                                IconIndex = imgTree.Images.Count - 1
                                m_ImageMapCol.Add(IconIndex, CatNode.Id)
                            End If

                            ' Add group nodes.'
                            NewEntry = NodeCol.Add(CatNode.Group, CatNode.Group)

                            If NewEntry Then
                                Dim Name As String = CatNode.Group
                                Node = .Add(Name)

                                With Node
                                    .ImageIndex = CGROUP
                                    .SelectedImageIndex = CGROUP
                                    .Tag = CTYPE_GROUP
                                End With

                                ParentNode = Node

                                ' Count all needed and supported devices, gateways and drivers.'
                                DriverCount = 0
                                DeviceCount = 0
                                GatewayCount = 0
                                ' Scans the whole catalogue from index 0 for nodes of this group,
                                ' with no visibility test, and stops once all three categories are
                                ' found.
                                For J = 0 To CatNodeCol.Count - 1

                                    ' Get catalogue node.'
                                    Dim CatNode1 As IQuaneVelCatalogueNode
                                    CatNode1 = CatNodeCol.Item(J)

                                    ' Check group of node.'
                                    If CatNode1.Group = Name Then

                                        ' Count device (needs at least one required protocol).'
                                        If CatNode1.RequiredProtocols.Count > 0 Then
                                            If CatNode1.SupportedProtocols.Count > 0 Then
                                                GatewayCount += 1
                                            Else
                                                DeviceCount += 1
                                            End If
                                        Else
                                            If CatNode1.SupportedProtocols.Count > 0 Then DriverCount += 1 ' Count driver (in case deriver, no required protocol is supported).'
                                        End If

                                        If (DriverCount > 0) And (DeviceCount > 0) And (GatewayCount > 0) Then Exit For

                                    End If

                                Next


                                With ParentNode.Nodes


                                    If DriverCount > 0 Then
                                        Node = .Add(m_DriverStr)
                                        With Node
                                            .ImageIndex = CINTERFACE
                                            .SelectedImageIndex = CINTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With
                                    End If


                                    If GatewayCount > 0 Then
                                        Node = .Add(m_GatewayStr)
                                        With Node
                                            .ImageIndex = CGATEWAY
                                            .SelectedImageIndex = CGATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If

                                    If DeviceCount > 0 Then
                                        Node = .Add(m_DeviceStr)
                                        With Node
                                            .ImageIndex = CDEVICE
                                            .SelectedImageIndex = CDEVICE
                                            .Tag = CTYPE_DEVICE
                                        End With
                                    End If
                                End With

                            End If
                        End If
                    Next
                End With
                RootNode.Expand()
                treeGroup.ResumeLayout(False)


                'activate correct tree 

                If m_AddDevice Or m_AddDeviceTopologyScan Then
                    'activate "type" tree
                    SelectTab(TabPageTyp)
                Else
                    SelectTab(tabSort.SelectedTab)
                End If

                'restore saved path
                m_bDirty = False  'ok, catalogue is ok

                ' select node for path before catalogue refresh
                If Not SelectNode(Path) Then
                    SelectNode("")
                End If

                'unblock interaction
                Interact(False)

            End If

            PWDebug.TraceOut()

        Catch ex As Exception
            ' Releases the block and the wait cursor when building fails, so later events are not
            ' all skipped.
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub SelectTab(ByVal Tab As Crownwood.DotNetMagic.Controls.TabPage)

        tabSort.SelectedTab = Tab

    End Sub

    ''' <summary>
    ''' Maps the tab index to its tree: 0 vendor, 1 group, 2 type, 3 protocol; any other index gives
    ''' Nothing. The order must match the page order in tabSort.
    ''' </summary>
    Private Function GetActivatedTree() As TreeView

        Select Case tabSort.SelectedIndex
            Case 0 : Return treeCompany
            Case 1 : Return treeGroup
            Case 2 : Return treeTyp
            Case 3 : Return treeProtocoll
            Case Else : Return Nothing
        End Select

    End Function

    ''' <summary>
    ''' Walks the active tree along a path written by RefreshCatalogue and selects the node reached.
    ''' It returns True when every segment is found; otherwise the selection is cleared and it
    ''' returns False. UpdateNode is called directly at the end, because the AfterSelect handler
    ''' raised by the selection skips its work while the caller holds the Interact block.
    ''' </summary>
    Private Function SelectNode(ByVal path As String) As Boolean
        Try
            PWDebug.TraceIn()
            SelectNode = False

            Dim NodeId As Integer
            Dim NodeName As String
            Dim Found As Boolean

            Dim ExtensionTree As TreeView = GetActivatedTree()

            ' Before the first RefreshCatalogue a tree may have no nodes; then nothing is
            ' selected, the grid is emptied by UpdateNode, and False is returned.
            If ExtensionTree.GetNodeCount(False) > 0 Then

                Dim NodeList As String() = path.Split(CNODE_PATH_DELIMITER)
                ' The walk starts at the root, which is the first segment of every saved path.
                Dim Node As TreeNode = ExtensionTree.Nodes.Item(0)

                For i As Integer = 0 To NodeList.Length - 1

                    ' Numeric segments are Tag values: 7 (the root) leaves the walker where it is,
                    ' and any other value selects the child with that Tag. Any numeric segment is
                    ' read this way, including a vendor or group name made only of digits.
                    If IsNumeric(NodeList(i)) Then

                        NodeId = Integer.Parse(NodeList(i))
                        If NodeId <> CTYPE_ROOT Then
                            Node = Node.FirstNode
                            While Not (IsNothing(Node))
                                If CInt(Node.Tag) = NodeId Then Exit While
                                Node = Node.NextNode
                            End While
                        End If

                    Else
                        NodeName = NodeList(i)
                        ' Empty segments, from the trailing delimiter or from SelectNode(""), are
                        ' skipped, so an empty path selects the root.
                        If NodeName.Length > 0 Then
                            Node = Node.FirstNode
                            While Not (IsNothing(Node))
                                If Node.Text = NodeName Then Exit While
                                Node = Node.NextNode
                            End While
                        End If
                    End If
                    ' The first segment with no match ends the walk with Node Nothing, which
                    ' clears the tree selection below.
                    If IsNothing(Node) Then Exit For

                Next
                Found = Not (IsNothing(Node))

                ' The assignment is made only when the node differs from the current selection.
                If ExtensionTree.SelectedNode IsNot Node Then ExtensionTree.SelectedNode = Node

            End If

            UpdateNode(ExtensionTree)

            SelectNode = Found

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Refills the grid with the catalogue nodes that match the selected tree node, then reselects
    ''' the kernel's catalogue node and updates the labels. With nothing selected, only the header
    ''' row remains.
    ''' </summary>
    Private Sub UpdateNode(ByRef tree As TreeView)

        Dim NodeInfo As IQuaneVelCatalogueNodeInfo
        Dim NodeCol As ReadOnlyCollection(Of IQuaneVelCatalogueNode)
        Dim NodeIcon As Integer
        Dim ProtocolName As String
        Dim JJ As Integer
        Dim row As Row
        Dim showCrit As Integer
        Dim visnodecnt As Integer
        Dim allnodecnt As Integer
        Dim showhidden As Boolean
        Dim Supported As Boolean


        Try
            PWDebug.TraceIn()

            NodeInfo = Nothing
            visnodecnt = 0
            allnodecnt = 0
            ' Keeps header row 0 and drops all data rows.
            flxModule.SuspendLayout()
            flxModule.Rows.Count = 1

            If tree.SelectedNode IsNot Nothing Then

                ' Get all values to show.'
                showhidden = (m_ShowHidden And m_UserFlags(CGROUP))


                Dim nodevendor As String = ""
                Dim NodeGroup As String = ""
                Dim nodetype As Integer = -1
                Dim nodeprotocolid As String = ""

                With tree.SelectedNode

                    ' Derives the filter from the selected node and its parent. A vendor, group or
                    ' protocol node directly under the root filters by that value, and a category
                    ' node gives nodetype. A category node one level deeper adds its parent's
                    ' vendor, group or protocol: a gateway node under vendor V gives nodetype 2
                    ' and nodevendor V. The root itself sets no filter, so all shown nodes are
                    ' listed.
                    Dim clickparent As Integer = CInt(.Tag)
                    If Not .Parent Is Nothing Then
                        Dim nodeparent As Integer = CInt(.Parent.Tag)
                        If nodeparent = CTYPE_ROOT Then
                            If (clickparent = CTYPE_COMPANY) Then
                                nodevendor = .Text
                            ElseIf (clickparent = CTYPE_GROUP) Then
                                NodeGroup = .Text
                            ElseIf (clickparent = CTYPE_PROTOCOL) Then
                                nodeprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode)
                            Else
                                nodetype = clickparent
                            End If
                        Else
                            If (clickparent = CTYPE_GROUP) Then
                                NodeGroup = .Text
                            ElseIf (clickparent = CTYPE_PROTOCOL) Then
                                nodeprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode)
                            Else
                                nodetype = clickparent
                            End If
                            If (nodeparent = CTYPE_COMPANY) Then
                                nodevendor = .Parent.Text
                            ElseIf (nodeparent = CTYPE_GROUP) Then
                                NodeGroup = .Parent.Text
                            ElseIf (nodeparent = CTYPE_PROTOCOL) Then
                                nodeprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode.Parent)
                            End If
                        End If
                    End If
                End With

                NodeCol = m_PWBO.Catalogue.Collection

                ' The total includes private and hidden nodes, so "(shown/all)" compares rows
                ' listed with the whole catalogue.
                allnodecnt = NodeCol.Count
                For Each CatNode As IQuaneVelCatalogueNode In NodeCol
                    Supported = False
                    If Not CatNode.PrivateNode And (CatNode.Visible Or showhidden) Then

                        ' The protocol filter accepts a node that supports or requires the
                        ' protocol, comparing Ids without regard to case; an empty Id means no
                        ' protocol filter.
                        If nodeprotocolid <> "" Then
                            For JJ = 0 To CatNode.SupportedProtocols.Count - 1
                                If nodeprotocolid.Equals(CatNode.SupportedProtocols(JJ).Id, StringComparison.InvariantCultureIgnoreCase) Then
                                    Supported = True
                                    Exit For
                                End If
                            Next
                            If Not Supported Then
                                For JJ = 0 To CatNode.RequiredProtocols.Count - 1
                                    If nodeprotocolid.Equals(CatNode.RequiredProtocols(JJ).Id, StringComparison.InvariantCultureIgnoreCase) Then
                                        Supported = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Else
                            Supported = True
                        End If

                        If Supported Then
                            Supported = False
                            ' The vendor is compared without regard to case, the group exactly; an
                            ' empty filter value accepts any node.
                            If (nodevendor = "" Or
                                String.Compare(nodevendor, CatNode.Vendor, True) = 0) And
                               (NodeGroup = "" Or NodeGroup = CatNode.Group) Then

                                ' showCrit uses the same category rule as the trees. A node with
                                ' no protocols keeps -1 and passes any type filter, because the
                                ' comparison is made only when both values are 0 or more.
                                showCrit = -1
                                If CatNode.RequiredProtocols.Count > 0 Then
                                    If CatNode.SupportedProtocols.Count > 0 Then
                                        showCrit = CGATEWAY
                                    Else
                                        showCrit = CDEVICE
                                    End If
                                Else
                                    If CatNode.SupportedProtocols.Count > 0 Then showCrit = CINTERFACE
                                End If
                                If (nodetype >= 0) And (showCrit >= 0) Then
                                    If showCrit = nodetype Then Supported = True
                                Else
                                    Supported = True
                                End If
                            End If
                        End If

                        ' In the add device modes a node must also fit the target. With a selected
                        ' project node whose catalogue object lists supported protocols, the node
                        ' must require one of them. Without such a list, only nodes that require
                        ' no protocol are offered.
                        If Supported And (m_AddDevice Or m_AddDeviceTopologyScan) Then
                            Dim ProtocolList As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing
                            If Not m_PWBO.SelectedProjectNode Is Nothing Then
                                ProtocolList = m_PWBO.SelectedProjectNode.CatalogueObject.SupportedProtocols
                            End If
                            If Not IsNothing(ProtocolList) Then
                                Supported = False
                                For Each Protocol As QuaneVelProtocol In ProtocolList
                                    For Each Ptxcl As QuaneVelProtocol In CatNode.RequiredProtocols
                                        If Protocol.Id = Ptxcl.Id Then
                                            Supported = True
                                            Exit For
                                        End If
                                    Next
                                    If Supported Then Exit For
                                Next
                            Else
                                Supported = (CatNode.RequiredProtocols.Count = 0)
                            End If
                        End If

                    End If

                    If Supported Then

                        visnodecnt = visnodecnt + 1

                        ' Add row to flexgrid.'
                        row = flxModule.Rows.Add

                        row.UserData = CatNode

                        ' Add alias to flexgrid.'
                        flxModule.SetData(row.SafeIndex, "DevName", CatNode.Name)
                        ' A pending admin edit takes precedence over the node's Visible value, and
                        ' ValidateCheck restores the changed-row style after the refill.
                        If m_ChangedCatNodesHTable.Contains(CatNode) Then
                            If CType(m_ChangedCatNodesHTable.Item(CatNode), Boolean) Then
                                flxModule.SetCellCheck(row.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex, CheckEnum.Checked)
                            Else
                                flxModule.SetCellCheck(row.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex, CheckEnum.Unchecked)
                            End If
                            ValidateCheck(row)
                        Else
                            If CatNode.Visible Then
                                flxModule.SetCellCheck(row.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex, CheckEnum.Checked)
                            Else
                                flxModule.SetCellCheck(row.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex, CheckEnum.Unchecked)
                            End If
                        End If

                        ' A node's own icon comes from the index stored by RefreshCatalogue;
                        ' otherwise the category image is used, with the device image for devices
                        ' and for nodes without protocols.
                        If CatNode.Icon IsNot Nothing Then
                            ' Add icon to flexgird.' 
                            NodeIcon = CType(m_ImageMapCol.Item(CatNode.Id), Integer)
                        Else
                            Select Case showCrit
                                Case CINTERFACE : NodeIcon = CINTERFACE
                                Case CGATEWAY : NodeIcon = CGATEWAY
                                Case Else : NodeIcon = CDEVICE
                            End Select
                        End If
                        flxModule.SetCellImage(row.SafeIndex, flxModule.Cols.Item("DevName").SafeIndex, imgTree.Images.Item(NodeIcon))

                        ' Add protocol to flexgrid.'
                        ProtocolName = ""
                        For JJ = 0 To CatNode.RequiredProtocols.Count - 1
                            If JJ > 0 Then ProtocolName += "; "
                            ProtocolName += CatNode.RequiredProtocols(JJ).Name
                        Next
                        For JJ = 0 To CatNode.SupportedProtocols.Count - 1
                            If JJ > 0 Then
                                ProtocolName += "; "
                            ElseIf ProtocolName <> "" Then
                                ProtocolName += " - "
                            End If
                            ProtocolName += CatNode.SupportedProtocols(JJ).Name
                        Next
                        flxModule.SetData(row.SafeIndex, "Protocol", ProtocolName)

                        ' Add company and group to flexgrid.'
                        flxModule.SetData(row.SafeIndex, "Vendor", CatNode.Vendor)
                        flxModule.SetData(row.SafeIndex, "DevGroup", CatNode.Group)
                        flxModule.SetData(row.SafeIndex, "DevVersion", CatNode.DeviceTypeVersionDisplayString())
                        flxModule.SetData(row.SafeIndex, "FDTVersion", CatNode.SpecVersion)
                        flxModule.SetData(row.SafeIndex, "DTMVersion", CatNode.DTMVersionDisplayString())

                    End If
                Next
            End If

            'sort
            flxModule.Sort(m_SortOrder, flxModule.Cols(m_SortColName).SafeIndex)
            flxModule.ResumeLayout(False)

            ' Non-strict, so when the kernel's node is not listed, the selection is simply
            ' cleared.
            SelectModule(m_PWBO.SelectedCatalogueNode, False)
            SetTreeInfo(tree, visnodecnt, allnodecnt)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns a protocol tree node into a protocol Id, also when several protocols share one name.
    ''' It counts the siblings with the same text up to and including protocNode, then returns the
    ''' key of that many-th m_ColProt entry with that name. For the second of two siblings named P,
    ''' ind is 2, the first P in m_ColProt brings it to 1 and the second to 0, whose Id is returned.
    ''' If no entry matches, it returns "", which UpdateNode treats as no protocol filter.
    ''' </summary>
    Private Function GetProtocolIdForTreeNode(ByVal protNode As TreeNode) As String
        Dim i As Integer
        Dim ind As Integer
        Dim sibbling As TreeNode
        ind = 0
        For Each sibbling In protNode.Parent.Nodes
            If sibbling.Text = protNode.Text Then
                ind += 1
                If sibbling Is protNode Then Exit For
            End If
        Next
        For i = 1 To m_ColProt.Count
            If CType(m_ColProt.Item(i, Nothing), String) = protNode.Text Then
                ind -= 1
                If ind = 0 Then
                    Return m_ColProt.Key(i)
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Makes the grid selection match a catalogue node and returns whether that succeeded. Nothing
    ''' clears the selection and counts as success. A single selected row already holding the node
    ''' is kept as it is. Otherwise the rows are searched by reference. When the node is not found,
    ''' bStrict = False clears the selection and still returns True, while bStrict = True changes
    ''' nothing and returns False. UpdateModule runs in every case.
    ''' </summary>
    Private Function SelectModule(ByVal catnode As IQuaneVelCatalogueNode, ByVal bStrict As Boolean) As Boolean
        Try
            PWDebug.TraceIn()
            Dim FoundInTable As Boolean = False
            Dim R As Row
            Dim lIndex As Integer

            If IsNothing(catnode) Then
                If flxModule.Rows.Selected.Count > 0 Then
                    For Each R In flxModule.Rows.Selected
                        R.Selected = False
                    Next
                End If
                FoundInTable = True
            Else
                If flxModule.Rows.Selected.Count = 1 Then
                    FoundInTable = CType(flxModule.Rows.Selected.Item(0).UserData, IQuaneVelCatalogueNode) Is catnode
                End If
                If Not FoundInTable Then
                    For Each R In flxModule.Rows
                        If CType(R.UserData, IQuaneVelCatalogueNode) Is catnode Then
                            lIndex = R.SafeIndex
                            FoundInTable = True
                            Exit For
                        End If
                    Next
                    If Not FoundInTable And Not bStrict Then
                        FoundInTable = True
                        lIndex = 0
                    End If
                    If FoundInTable Then
                        For Each R In flxModule.Rows.Selected
                            R.Selected = False
                        Next
                        ' Index 0 is the header row (also the non-strict "not found" value), so it
                        ' is never selected; ShowCell scrolls the found row into view.
                        If lIndex > 0 Then
                            flxModule.Rows.Item(lIndex).Selected = True
                            flxModule.ShowCell(lIndex, 0)
                        End If
                    End If
                End If
            End If

            UpdateModule()

            Return FoundInTable

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Shows the description of the one selected node, the no-devices text when the grid has only
    ''' its header row, and nothing for zero or several selections with rows present. It then
    ''' enables the check buttons for any selection and refreshes the menu states.
    ''' </summary>
    Private Sub UpdateModule()
        Try
            PWDebug.TraceIn()

            If flxModule.Rows.Selected.Count = 1 Then
                Dim catnode As IQuaneVelCatalogueNode = CType(flxModule.Rows.Selected.Item(0).UserData, IQuaneVelCatalogueNode)
                ' Set module description.'
                lblModule.Text = catnode.Description
            Else
                If flxModule.Rows.Count <= 1 Then
                    lblModule.Text = m_NoDevicesStr
                Else
                    lblModule.Text = ""
                End If
            End If

            btCheck.Enabled = flxModule.Rows.Selected.Count > 0
            btUncheck.Enabled = flxModule.Rows.Selected.Count > 0

            SetMenuState()

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the context menu states from the kernel's selected catalogue and project nodes, not
    ''' from the grid.
    ''' </summary>
    Private Sub SetMenuState()
        Dim catnode As IQuaneVelCatalogueNode = m_PWBO.SelectedCatalogueNode
        Dim projectnode As IQuaneVelProjectNode = m_PWBO.SelectedProjectNode
        Dim bflag As Boolean
        Dim ireq As Integer
        Dim icat As Integer


        bflag = False
        If Not IsNothing(catnode) Then
            Dim ctrlInfo As IQuaneVelControlInformation
            If TypeOf catnode Is IQuaneVelControlInformation Then
                ctrlInfo = CType(catnode, IQuaneVelControlInformation)
            Else
                ctrlInfo = Nothing
            End If

            If Not IsNothing(ctrlInfo) Then
                Dim AsyRes As IAsyncResult
                ' EndGetUserInterfaceInfo is called right after the Begin call, so the result is
                ' waited for here. Info is enabled only when an info dialog description is
                ' returned, and only in plain catalogue mode.
                AsyRes = ctrlInfo.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType.DTMInfoDialog, "", Nothing, Nothing)
                If Not AsyRes Is Nothing Then
                    Try
                        bflag = Not (ctrlInfo.EndGetUserInterfaceInfo(AsyRes) Is Nothing)
                    Catch ex As Exception
                        'eat the exception deliberately and just exit with bflag = false
                    End Try
                End If
            End If
        End If
        mnModuleInfo.Enabled = bflag And m_DevCatalogue

        ' Add is possible for a node that requires no protocol when no project node is selected,
        ' or for a node that requires a protocol supported by the selected project node's
        ' catalogue object. It also needs a user role of at least 4 and plain catalogue mode.
        bflag = True
        If IsNothing(catnode) Then
            bflag = False
        Else
            If IsNothing(projectnode) Then
                If catnode.RequiredProtocols.Count > 0 Then bflag = False
            Else
                Dim projectcnode As IQuaneVelCatalogueNode = projectnode.CatalogueObject
                bflag = False
                If Not IsNothing(projectcnode) Then
                    For ireq = 0 To catnode.RequiredProtocols.Count - 1
                        For icat = 0 To projectnode.CatalogueObject.SupportedProtocols.Count - 1
                            If catnode.RequiredProtocols(ireq).Id =
                               projectnode.CatalogueObject.SupportedProtocols(icat).Id Then
                                bflag = True
                                Exit For
                            End If
                        Next
                        If bflag Then Exit For
                    Next
                End If
            End If
        End If
        mnModuleAdd.Enabled = bflag And m_UserFlags(CBLOCK) And m_DevCatalogue


        ' Install update is enabled when the update manager has download info for the node's
        ' DTMId; with no catalogue node or no update manager its state is left as it was.
        bflag = Not (catnode Is Nothing)
        If bflag Then
            If Not m_PWBO.UpdateManager Is Nothing Then
                Dim updateinfo As IQuaneVelUpdateInfo = m_PWBO.UpdateManager.GetUpdateInfo(QuaneVelEnumUpdateInfoType.Download, catnode.DTMId)
                mnModuleInstallUpdate.Enabled = Not updateinfo Is Nothing
            End If
        End If
    End Sub


    ' Block interaction with the TR module.'
    Private Function Interact(ByVal Start As Boolean) As Boolean

        ' Start.'
        If Start Then
            ' Returns True only to the call that changes the state, so each caller runs its work
            ' and calls Interact(False) only after a successful Interact(True). A call made while
            ' blocked returns False, and that caller skips its work, which stops selection changes
            ' made by code from re-entering the handlers.
            If Not m_InteractionBlocked Then

                ' Set block interacion flag.'
                m_InteractionBlocked = True

                ' Set wait cursor.'
                m_LastCursor = Cursor.Current
                Cursor.Current = Cursors.WaitCursor

                ' Interaction start successful.'
                Return True
            Else

                ' Interaction start not successful because already started.'
                Return False
            End If
        End If

        ' Stop.'
        If m_InteractionBlocked Then

            ' Reset block interacion flag.'
            m_InteractionBlocked = False

            ' Reset cursor.'
            If Not IsNothing(m_LastCursor) Then Cursor.Current = m_LastCursor
            m_LastCursor = Nothing

            ' Interaction stop successful.'
            Return True
        Else

            ' Interaction stop not successful because already stoped.'
            Return False
        End If
    End Function


#End Region

#Region "IQuaneVelDeviceDescriptor"

    ''' <summary>
    ''' Returns a fixed identifier per mode, testing add device first, then topology scan, then
    ''' admin; the plain catalogue gets the last one.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_Id As String
        Get
            If m_AddDevice Then Return "{2B9452B1-1C0B-4836-8E30-DA78F9175F59}"
            If m_AddDeviceTopologyScan Then Return "{1BD0A45A-5983-4c56-B1A8-74795FA37088}"
            If m_CatalogueAdmin Then Return "{4EFCDD6B-1DF9-4EE6-8040-BD733F7CA97A}"
            Return "{BE1C0D03-51CB-4727-8CE7-3ABE197A13A2}"
        End Get
    End Property

#End Region

#Region "IQuaneVelInfomation"

    Public Overrides ReadOnly Property IQuaneVelInfomation_Name As String
        Get
            Return m_NameStr
        End Get
    End Property

#End Region


    ''' <summary>
    ''' Kernel events may arrive on another thread, so the rebuild is queued on the control's UI
    ''' thread with BeginInvoke, and this handler returns without waiting for it.
    ''' </summary>
    Private Sub Action_ScanDeviceCatalogue(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs)
        Try
            PWDebug.TraceIn()
            Me.BeginInvoke(New ActionDelegate(AddressOf RefreshCatalogue))
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the mode, sets the role flags, loads the settings, then sets up language and the
    ''' trees. It subscribes to kernel and node events and finally shapes the panels for the mode.
    ''' It returns True only when the base initialization succeeded and no exception occurred.
    ''' </summary>
    Protected Overrides Function OnInitialized() As Boolean
        Try
            PWDebug.TraceIn()

            If MyBase.OnInitialized Then

                ' get the passed argument
                Dim strArg As String = ""
                ' Any argument other than a String leaves strArg empty, which selects plain
                ' catalogue mode.
                If TypeOf Me.UiTypInfo Is String Then
                    strArg = DirectCast(Me.UiTypInfo, String)
                End If

                ' assign usual variables
                m_Source = DirectCast(Me.Source, clsAddin)
                m_PWBO = m_Source.PWPOUiKernel.QuaneVelKernel

                m_AddDevice = (strArg = "####ADDDEVICE####")
                m_AddDeviceTopologyScan = (strArg = "####ADDDEVICETOPOLOGYSCAN####")
                m_CatalogueAdmin = (strArg = "####CATALOGUEADMIN####")

                m_DevCatalogue = Not (m_AddDevice Or m_AddDeviceTopologyScan Or m_CatalogueAdmin)
                ' Lets an admin instance find the loaded plain catalogue and refresh it after its
                ' OK.
                If m_DevCatalogue Then m_LoadedDeviceCatalog = Me

                ' With role 4, flags 0 to 3 are True and CGROUP is False: nodes can be added and
                ' dragged, but hidden nodes cannot be shown.
                m_UserFlags(0) = (CInt(m_PWBO.UserRole) >= 1)
                m_UserFlags(1) = (CInt(m_PWBO.UserRole) >= 2)
                m_UserFlags(2) = (CInt(m_PWBO.UserRole) >= 3)
                m_UserFlags(CBLOCK) = (CInt(m_PWBO.UserRole) >= 4)
                m_UserFlags(CGROUP) = (CInt(m_PWBO.UserRole) >= 5)


                ' Load settings.'
                LoadSettings()

                ' init text manager
                m_Language = New clsControlLanguageHelper(m_Source.MainLanguage, Me, ToolTip)
                ' The trees are rebuilt at this point only in the three dialog modes; plain
                ' catalogue mode passes False.
                SetLanguage(m_AddDevice Or m_CatalogueAdmin Or m_AddDeviceTopologyScan)

                ' Init kernel events.'
                AddHandler CType(m_PWBO, IQuaneVelAction).ScanDeviceCatalogueEvent, AddressOf Action_ScanDeviceCatalogue
                AddHandler m_PWBO.SetSelectedCatalogueNodeEvent, AddressOf Kernel_OnSelectCatalogueNode
                AddHandler m_PWBO.SetSelectedProjectNodeEvent, AddressOf Kernel_OnSelectProjectNode

                ' Init catalogue events.'
                Dim CatNode As IQuaneVelCatalogueNode
                ' Only nodes present in the catalogue now get the visibility handler; OnUnload
                ' removes it from the nodes present then.
                For Each CatNode In m_PWBO.Catalogue.Collection
                    ' Handle visibility changed event.'
                    AddHandler CatNode.SetVisibleEvent, AddressOf CatalogueNode_OnVisible
                Next

                ' disable context menu because the normal one with "Add" is disabled.
                If m_AddDevice Or m_CatalogueAdmin Then
                    Me.flxModule.ContextMenu = Nothing
                End If

                mnModuleAdd.Enabled = m_UserFlags(CBLOCK) And m_DevCatalogue

                ' adjust the display of the lower panel depending on the invocation
                pnlShowHidden.Visible = m_UserFlags(CGROUP)
                pnlButtons.Visible = m_AddDevice Or m_CatalogueAdmin Or m_AddDeviceTopologyScan

                ' adjust the display of the addDevice and CatalogueAdmin components
                flxModule.Cols.Fixed = CInt(IIf(m_CatalogueAdmin, 0, 1))

                ' adjust the module pnl
                lblModule.Visible = (Not m_CatalogueAdmin)
                lblDesc.Visible = (Not m_CatalogueAdmin)
                btCheck.Visible = m_CatalogueAdmin
                btUncheck.Visible = m_CatalogueAdmin
                btCheckAll.Visible = m_CatalogueAdmin
                btUncheckAll.Visible = m_CatalogueAdmin

                ' adjust the details pnl due to display issues

                pnlDesc.Visible = m_AddDevice Or m_AddDeviceTopologyScan
                pnlModule.Visible = (Not m_DevCatalogue)
                pnlModule.Height = CInt(IIf(m_CatalogueAdmin, BOTTOMAREA_ADMIN_HEIGHT, BOTTOMAREA_NORMAL_HEIGHT))


                ' init selected node
                If m_AddDevice Or m_AddDeviceTopologyScan Then m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)

                ' ok
                OnInitialized = True

            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Saves the settings and removes all handlers added in OnInitialized; it returns True only
    ''' when the base unload succeeded.
    ''' </summary>
    Protected Overrides Function OnUnload() As Boolean
        Try
            PWDebug.TraceIn()

            If MyBase.OnUnload Then

                ' write settings's
                SaveSettings()

                ' Remove kernel event handlers.'
                If Interact(True) Then
                    Dim CatNode As IQuaneVelCatalogueNode
                    For Each CatNode In m_PWBO.Catalogue.Collection
                        ' Handle visibility changed event.'
                        RemoveHandler CatNode.SetVisibleEvent, AddressOf CatalogueNode_OnVisible
                    Next
                    Interact(False)
                End If

                ' assign usual variables
                m_Source = Nothing

                ' Only the plain catalogue instance stored itself in the shared field, so only it
                ' clears it.
                If m_DevCatalogue Then m_LoadedDeviceCatalog = Nothing

                ' Remove kernel event handlers.'
                RemoveHandler CType(m_PWBO, IQuaneVelAction).ScanDeviceCatalogueEvent, AddressOf Action_ScanDeviceCatalogue
                RemoveHandler m_PWBO.SetSelectedCatalogueNodeEvent, AddressOf Kernel_OnSelectCatalogueNode
                RemoveHandler m_PWBO.SetSelectedProjectNodeEvent, AddressOf Kernel_OnSelectProjectNode

                ' ok
                OnUnload = True

            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Switches the language to the control's Language LCID, then reloads all strings and rebuilds
    ''' the trees.
    ''' </summary>
    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()

            MyBase.OnLanguage()
            m_Source.MainLanguage.SetLanguageLcid(Me.Language, False)
            SetLanguage()

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#Region "Kernel Events"

    ''' <summary>
    ''' Follows kernel catalogue selection changes; calls from another thread are re-posted to the
    ''' UI thread with the same arguments.
    ''' </summary>
    Private Sub Kernel_OnSelectCatalogueNode(ByVal sender As Object, ByVal e As QuaneVelEventActionCatalogueNodeArgs)
        Try
            PWDebug.TraceIn()

            If Me.InvokeRequired Then
                Me.BeginInvoke(New EventHandler(Of QuaneVelEventActionCatalogueNodeArgs)(AddressOf Kernel_OnSelectCatalogueNode), New Object() {sender, e})
            Else
                If m_bDirty Then
                    RefreshCatalogue()
                End If
                If Interact(True) Then
                    ' Strict, so a node not listed under the current filter makes the active tree
                    ' fall back to its root; the UpdateNode run by SelectNode then selects the
                    ' node non-strictly if the full list contains it.
                    If Not SelectModule(m_PWBO.SelectedCatalogueNode, True) Then SelectNode("")
                    Interact(False)
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Project node changes only affect which menu items are enabled, because Add depends on the
    ''' project node's protocols.
    ''' </summary>
    Public Sub Kernel_OnSelectProjectNode(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs)
        Try
            PWDebug.TraceIn()
            If Me.InvokeRequired Then
                Me.BeginInvoke(New EventHandler(Of QuaneVelEventActionProjectNodeArgs)(AddressOf Kernel_OnSelectProjectNode), New Object() {sender, e})
            Else
                SetMenuState()
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the trees as stale; the rebuild waits for the next tree, tab or kernel selection
    ''' event. While this instance holds the Interact block, the event is ignored.
    ''' </summary>
    Public Sub CatalogueNode_OnVisible(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs)
        Try
            PWDebug.TraceIn()
            If Interact(True) Then
                m_bDirty = True
                Interact(False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()


        ' Defaults used when LoadSettings finds no stored sort.
        flxModule.Cols.Item("CheckBox").ImageAndText = False

        'add any initialization after the InitializeComponent() call
        m_SortColName = "DevName"
        m_SortOrder = SortFlags.Ascending


        ' Created here so it exists before any refill reads it; entries stay until the control is
        ' discarded.
        m_ChangedCatNodesHTable = New Hashtable

        ' MouseDown is attached here with AddHandler instead of a Handles clause.
        AddHandler flxModule.MouseDown, AddressOf flxModule_MouseDown

    End Sub

#Region "Tree"

    ''' <summary>
    ''' Shared by all four trees: rebuilds first if a visibility change is pending, then refills the
    ''' grid for the tree that raised the event. It is skipped while another operation holds the
    ''' Interact block, as during SelectNode.
    ''' </summary>
    Private Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeCompany.AfterSelect, treeGroup.AfterSelect, treeTyp.AfterSelect, treeProtocoll.AfterSelect
        Try
            PWDebug.TraceIn()

            If m_bDirty Then
                RefreshCatalogue()
            End If
            If Interact(True) Then
                UpdateNode(CType(sender, TreeView))
                Interact(False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the node under the pointer for any mouse button, so a right-click also moves the
    ''' selection and refills the grid through AfterSelect.
    ''' </summary>
    Private Sub TreeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeCompany.MouseDown, treeGroup.MouseDown, treeTyp.MouseDown, treeProtocoll.MouseDown
        Dim ExtensionTree As TreeView
        Dim Node As TreeNode

        ' Get extension tree.'
        ExtensionTree = CType(sender, TreeView)

        ' Try to select node under cursor.'
        Node = ExtensionTree.GetNodeAt(New Point(e.X, e.Y))
        If Not (IsNothing(Node)) Then
            ExtensionTree.SelectedNode = Node
        End If
    End Sub

#End Region

#Region "Tree and catalogue details"

    ''' <summary>
    ''' Both the tree button and the title bar button toggle the tree panel.
    ''' </summary>
    Private Sub ShowTreeView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btShowTreeView.Click, TitleBar1.ButtonClick
        m_TreeViewVisible = Not (m_TreeViewVisible)
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' Hides the tree by setting the panel width to 0 and keeps the old width in m_TreeViewWidth;
    ''' showing it puts that width back and sets the field to 0. Hiding at 200 stores 200, and
    ''' showing restores 200. The splitter is disabled while the tree is hidden, and the arrow and
    ''' button image follow the state.
    ''' </summary>
    Private Sub UpdateTreeView()
        splitVertical.Enabled = m_TreeViewVisible
        If m_TreeViewVisible Then
            If m_TreeViewWidth > 0 Then
                pnlLeft.Width = m_TreeViewWidth
                m_TreeViewWidth = 0
            End If
            pnlTree.Visible = True
        Else
            If m_TreeViewWidth = 0 Then m_TreeViewWidth = pnlLeft.Width
            pnlLeft.Width = 0
            pnlTree.Visible = False
        End If
        TitleBar1.ArrowButton = CType(IIf(m_TreeViewVisible, Crownwood.DotNetMagic.Controls.ArrowButton.TiledLeft, Crownwood.DotNetMagic.Controls.ArrowButton.TiledRight), Crownwood.DotNetMagic.Controls.ArrowButton)
        btShowTreeView.ImageIndex = CInt(IIf(m_TreeViewVisible, 0, 1))
    End Sub

#End Region

#Region "Module"

    ''' <summary>
    ''' One selected row picks that catalogue node, and zero or several rows pick none. The add
    ''' device modes keep the pick locally for OK; plain catalogue mode sends it to the kernel;
    ''' admin mode does neither. The Interact block makes the kernel's selection echo skip its work
    ''' if it arrives during this handler.
    ''' </summary>
    Private Sub flxModule_SelChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.SelChange
        Try
            PWDebug.TraceIn()
            If Interact(True) Then

                If flxModule.Rows.Selected.Count = 1 Then
                    'one row selected: select catalogue node as well
                    Dim catnode As IQuaneVelCatalogueNode = CType(flxModule.Rows.Selected.Item(0).UserData, IQuaneVelCatalogueNode)
                    If m_AddDevice Or m_AddDeviceTopologyScan Then
                        m_CatalogNode = catnode
                    Else
                        If m_DevCatalogue Then
                            m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), catnode, Nothing, Nothing)
                        End If
                    End If
                Else
                    ' no or more than one rows selected: deselect catalogue node
                    If m_AddDevice Or m_AddDeviceTopologyScan Then
                        m_CatalogNode = Nothing
                    Else
                        If m_DevCatalogue Then
                            m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)
                        End If
                    End If
                End If

                UpdateModule()

                Interact(False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub flxModule_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.DoubleClick
        Try
            PWDebug.TraceIn()

            ' Check.'
            If flxModule.HitTest.Row > 0 Then
                'if AddDevice mode then treat like clicking OK 
                If m_AddDevice Or m_AddDeviceTopologyScan Then
                    ' In the add device modes a double-click confirms like OK, which also closes
                    ' the window.
                    btOk_Click(sender, e)
                ElseIf m_DevCatalogue Then
                    ' in normal mode: treat the doubleclick as clicking the Add button aka similar to drag'n'drop, must be in async mode
                    If m_LastMouseButton = MouseButtons.Left Then
                        Me.BeginInvoke(New ActionDelegate(AddressOf AddNode))
                    End If
                End If
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Enforces the minimum widths after the user resizes a column; a column below its limit snaps
    ''' back to it.
    ''' </summary>
    Private Sub flxModule_AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxModule.AfterResizeColumn
        If flxModule.Cols.Item(e.Col).Name = "DevName" Or _
           flxModule.Cols.Item(e.Col).Name = "Vendor" Then
            If flxModule.Cols.Item(e.Col).Width < BROAD_COL_MINWIDTH Then
                flxModule.Cols.Item(e.Col).Width = BROAD_COL_MINWIDTH
            End If
        Else
            If flxModule.Cols.Item(e.Col).Width < NARROW_COL_MINWIDTH Then
                flxModule.Cols.Item(e.Col).Width = NARROW_COL_MINWIDTH
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps the user's sort so UpdateNode reapplies it after refills and SaveSettings stores it.
    ''' </summary>
    Private Sub flxModule_AfterSort(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.SortColEventArgs) Handles flxModule.AfterSort
        ' Save current sort column.'
        m_SortColName = flxModule.Cols.Item(e.Col).Name
        m_SortOrder = e.Order
    End Sub

    ''' <summary>
    ''' Drag starts need a user role of at least 4, and neither add device nor admin mode, so the
    ''' topology scan mode also allows them.
    ''' </summary>
    Private Sub flxModule_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles flxModule.MouseMove

        ' Check if drag and drop is possible (only in kernel mode).'
        If m_UserFlags(CBLOCK) And Not (m_AddDevice) And Not (m_CatalogueAdmin) Then

            ' Check if left mouse button was pressed for drag and drop.'
            If e.Button = MouseButtons.Left Then

                ' Check drag box and if module row to drag'n'drop is valid.'
                If m_DragBox <> Rectangle.Empty And Not (m_DragBox.Contains(e.X, e.Y)) And m_DragMouseRow > 0 Then

                    ' Get current row.'
                    Dim Node As IQuaneVelCatalogueNode
                    Node = CType(flxModule.Rows.Item(m_DragMouseRow).UserData, IQuaneVelCatalogueNode)

                    ' Reset drag row.'
                    m_DragMouseRow = -1

                    ' Start drag and drop.'
                    flxModule.DoDragDrop(Node.Id, DragDropEffects.Move)

                End If

            End If

        End If


    End Sub

    ''' <summary>
    ''' Ends any pending drag gesture when the button is released.
    ''' </summary>
    Private Sub flxModule_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles flxModule.MouseUp

        ' Reset drag rect.'
        m_DragMouseRow = -1
        m_DragBox = Rectangle.Empty

    End Sub

    ''' <summary>
    ''' While a drag row is pending, selection changes are cancelled, so the dragged row stays
    ''' selected as the pointer moves.
    ''' </summary>
    Private Sub flxModule_BeforeSelChange(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RangeEventArgs) Handles flxModule.BeforeSelChange

        ' Check drag and drop state.
        If m_DragMouseRow > 0 Then
            e.Cancel = True
        End If

    End Sub


    Private Sub flxModule_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.Enter
        ChangeHighlightStyle(True)
    End Sub

    Private Sub flxModule_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxModule.Leave
        ChangeHighlightStyle(False)
    End Sub

    ''' <summary>
    ''' Swaps the grid's live Highlight colours between the original look (focused) and a grey look
    ''' (not focused). Both looks are saved once as named styles, and the original is copied on the
    ''' first call, before any change. The live style is changed in place because the grid draws the
    ''' selection with it.
    ''' </summary>
    Private Sub ChangeHighlightStyle(ByVal bActivated As Boolean)
        Try

            PWDebug.TraceIn()

            If Not flxModule.Styles.Contains("_HighlightOriginal") Then
                ' Get the Original "Highlight" style.'
                flxModule.Styles.Add("_HighlightOriginal", flxModule.Styles.Highlight)
            End If
            If Not flxModule.Styles.Contains("_HighlightInactive") Then
                ' Get the Inactive "Highlight" style.'
                Dim grayStyle As CellStyle = flxModule.Styles.Add("_HighlightInactive", flxModule.Styles.Highlight)
                grayStyle.BackColor = SystemColors.Control
                grayStyle.ForeColor = SystemColors.WindowText
                grayStyle.Border.Color = SystemColors.ControlLightLight
                grayStyle.Border.Direction = BorderDirEnum.Vertical
            End If

            ' Init style of actual cell.'
            Dim CellStyle As CellStyle
            CellStyle = CType(IIf(CBool(bActivated), flxModule.Styles.Item("_HighlightOriginal"), flxModule.Styles.Item("_HighlightInactive")), CellStyle)
            ' Change Highlight style according to change's state.'
            With flxModule.Styles.Highlight
                .BackColor = CellStyle.BackColor
                .ForeColor = CellStyle.ForeColor
                .Border.Color = CellStyle.Border.Color
                .Border.Direction = CellStyle.Border.Direction
            End With

            PWDebug.TraceOut()

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region

#Region "ModuleSelection"

    ''' <summary>
    ''' Re-evaluates a row after the user edits its checkbox.
    ''' </summary>
    Private Sub flxModule_AfterEdit(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxModule.AfterEdit
        Try
            PWDebug.TraceIn()
            If Interact(True) Then
                ValidateCheck(flxModule.Rows.Item(e.Row))
                Interact(False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One handler for four buttons: the check buttons set the box, the uncheck buttons clear it,
    ''' the "All" buttons act on every data row, and the other two only on selected rows. Row 0 is
    ''' skipped as the header.
    ''' </summary>
    Private Sub Check_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCheck.Click, btUncheck.Click, btCheckAll.Click, btUncheckAll.Click
        Try
            PWDebug.TraceIn()
            If Interact(True) Then
                Dim bCheck As Boolean
                Dim bAll As Boolean

                bCheck = (((sender Is btCheck) Or (sender Is btCheckAll)))
                bAll = (sender Is btCheckAll) Or (sender Is btUncheckAll)

                Dim row As Row
                For Each row In flxModule.Rows
                    If bAll Or row.Selected Then
                        If row.SafeIndex <> 0 Then
                            flxModule.SetCellCheck(row.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex, CType(IIf(bCheck, CheckEnum.Checked, CheckEnum.Unchecked), CheckEnum))
                            ValidateCheck(row)
                        End If
                    End If
                Next

                Interact(False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Records a row's checkbox as a pending visibility value and marks the row with the
    ''' CellChanged style when it differs from the node's Visible value. The value is stored even
    ''' when it equals Visible, which lets a pending edit be undone. Rows with no node in UserData
    ''' are ignored.
    ''' </summary>
    Private Sub ValidateCheck(ByVal flxRow As Row)
        Dim catnode As IQuaneVelCatalogueNode = CType(flxRow.UserData, IQuaneVelCatalogueNode)
        Dim changeflag As Boolean
        Dim bVal As Boolean

        If Not IsNothing(catnode) Then
            bVal = (flxModule.GetCellCheck(flxRow.SafeIndex, flxModule.Cols.Item("CheckBox").SafeIndex) = CheckEnum.Checked)
            changeflag = (catnode.Visible <> bVal)
            If changeflag Then
                flxRow.Style = flxModule.Styles.Item("CellChanged")
                m_CatalogChanged = True
            Else
                flxRow.Style = flxModule.Styles.Normal
            End If
            If Not m_ChangedCatNodesHTable.Contains(catnode) Then
                m_ChangedCatNodesHTable.Add(catnode, bVal)
            Else
                m_ChangedCatNodesHTable.Item(catnode) = bVal
            End If
        End If

    End Sub

    ''' <summary>
    ''' A right-click on the header row (MouseRow 0) shows the column toggles; on a data row it
    ''' shows the node items, with install update only in plain catalogue mode.
    ''' </summary>
    Private Sub cmnModule_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnModule.Popup

        mnModuleInfo.Visible = (flxModule.MouseRow <> 0)
        mnModuleAdd.Visible = (flxModule.MouseRow <> 0)
        mnModuleInstallUpdate.Visible = (flxModule.MouseRow <> 0) And m_DevCatalogue
        mnColumnProtocol.Visible = (flxModule.MouseRow = 0)
        mnColumnVendor.Visible = (flxModule.MouseRow = 0)
        mnColumnGroup.Visible = (flxModule.MouseRow = 0)
        mnColumnDevVersion.Visible = (flxModule.MouseRow = 0)
        mnColumnFDTVersion.Visible = (flxModule.MouseRow = 0)
        mnColumnDTMVersion.Visible = (flxModule.MouseRow = 0)

    End Sub

    Private Sub mnModuleInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnModuleInfo.Click
        Try
            PWDebug.TraceIn()
            AsyncActionHelper.ShowModalWindow(m_Source.PWPOUiKernel, m_PWBO.SelectedCatalogueNode, QuaneVelEnumUserinterfaceType.DTMInfoDialog, "", Nothing)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub mnModuleAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnModuleAdd.Click
        Try
            PWDebug.TraceIn()
            AddNode()
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the clicked column item, then applies all column items to the grid.
    ''' </summary>
    Private Sub mnColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnColumnProtocol.Click, mnColumnVendor.Click, mnColumnGroup.Click, mnColumnDevVersion.Click, mnColumnFDTVersion.Click, mnColumnDTMVersion.Click
        Try
            PWDebug.TraceIn()
            Dim mn As MenuItem = TryCast(sender, MenuItem)
            If mn IsNot Nothing Then
                mn.Checked = Not mn.Checked
            End If

            UpdateMenus()

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shows or hides each optional column from its menu item; DevName has no item and is not
    ''' touched.
    ''' </summary>
    Private Sub UpdateMenus()
        Try
            PWDebug.TraceIn()


            flxModule.SuspendLayout()
            flxModule.Cols.Item("Protocol").Visible = mnColumnProtocol.Checked
            flxModule.Cols.Item("Vendor").Visible = mnColumnVendor.Checked
            flxModule.Cols.Item("DevGroup").Visible = mnColumnGroup.Checked
            flxModule.Cols.Item("DevVersion").Visible = mnColumnDevVersion.Checked
            flxModule.Cols.Item("FDTVersion").Visible = mnColumnFDTVersion.Checked
            flxModule.Cols.Item("DTMVersion").Visible = mnColumnDTMVersion.Checked
            flxModule.ResumeLayout(True)

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' The trees are rebuilt only when the checkbox state really changed, since the tree contents
    ''' depend on it.
    ''' </summary>
    Private Sub chkShowHidden_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowHidden.Click
        Try
            PWDebug.TraceIn()
            If m_ShowHidden <> chkShowHidden.Checked Then
                m_ShowHidden = chkShowHidden.Checked
                RefreshCatalogue()
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "Buttons"


    ''' <summary>
    ''' The add device modes pass the held node, which may be Nothing, to the kernel as its
    ''' selection. Admin mode writes the pending values that differ from Visible, then refreshes the
    ''' loaded plain catalogue and only logs a failure there. Every mode then closes the window.
    ''' </summary>
    Private Sub btOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOk.Click
        If m_AddDevice Or m_AddDeviceTopologyScan Then
            m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), m_CatalogNode, Nothing, Nothing)
        ElseIf m_CatalogueAdmin Then
            If m_CatalogChanged Then
                If Interact(True) Then
                    For Each catnode As IQuaneVelCatalogueNode In m_ChangedCatNodesHTable.Keys
                        If catnode.Visible <> CType(m_ChangedCatNodesHTable.Item(catnode), Boolean) Then
                            catnode.BeginSetVisible(clsGuid.GetGuid(False), CType(m_ChangedCatNodesHTable.Item(catnode), Boolean), Nothing, Nothing)
                        End If
                    Next
                    Interact(False)
                    'Refresh Device Catalogue user controls (important Retrofit3a hack)
                    If Not IsNothing(m_LoadedDeviceCatalog) Then
                        Try
                            m_LoadedDeviceCatalog.RefreshCatalogue()
                        Catch ex As Exception
                            PWDebug.ShowData(Me, 1, "Device Catalogue Admin Refresh Error: " & ex.Message)
                        End Try
                    End If
                End If
            End If
        End If
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Closes without applying anything, so pending admin edits are dropped.
    ''' </summary>
    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub
#End Region

#Region "Tabs"

    ''' <summary>
    ''' Rebuilds first if a visibility change is pending, then shows the newly active tree's
    ''' content: the root if it has no selection, else its selected node.
    ''' </summary>
    Private Sub tabSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabSort.Click
        Try
            PWDebug.TraceIn()

            If m_bDirty Then
                RefreshCatalogue()
            End If
            If Interact(True) Then

                SelectTab(tabSort.SelectedTab)

                Dim treeview As TreeView = GetActivatedTree()
                If IsNothing(treeview.SelectedNode) Then
                    SelectNode("")
                Else
                    UpdateNode(treeview)
                End If
                Interact(False)
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            Interact(False)
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "regkeys"

    ''' <summary>
    ''' Reads the settings of the current mode's registry section. Defaults are tree shown for the
    ''' plain catalogue and hidden otherwise, and hidden nodes shown only in admin mode. It then
    ''' applies the column layout, menu checks and sort to the grid.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            PWDebug.TraceIn()
            Dim section As String
            Dim defaultshowhidden As String
            Dim defaulttreevisible As String

            If m_DevCatalogue Then
                defaulttreevisible = "1"
            Else
                defaulttreevisible = "0"
            End If
            If m_CatalogueAdmin Then
                defaultshowhidden = "1"
            Else
                defaultshowhidden = "0"
            End If

            If m_AddDevice Or m_AddDeviceTopologyScan Then
                section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\AddDevice"
            Else
                If m_CatalogueAdmin Then
                    section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\CatAdmin"
                Else
                    section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\Catalog"
                End If
            End If

            ' Only admin mode keeps its size. SaveSettings stores it as width "x" height, for
            ' example "600x400"; the part before the x sets Width and the rest in tmp sets Height,
            ' each only when numeric.
            If m_CatalogueAdmin Then
                ' get and set form position

                Dim tmp As String = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "ControlSize", "")
                Dim tmp1 As String = clsStringUtil.NextString(tmp, "x")

                If IsNumeric(tmp1) Then
                    Me.Width = CInt(Val(tmp1))
                End If

                If IsNumeric(tmp) Then
                    Me.Height = CInt(Val(tmp))
                End If

            End If

            ' get and set treeview visibility setting
            If m_DevCatalogue Then
                ' The plain catalogue always starts with the tree shown; other modes use the
                ' stored flag, where 0 means hidden and any other number shown.
                m_TreeViewVisible = True
            Else
                m_TreeViewVisible = Not (CBool(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "TreeViewVisible", defaulttreevisible)) = 0))
            End If
            m_TreeViewWidth = CInt(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "TreeViewWidth", pnlLeft.Width.ToString)))
            ' The stored width is capped at 70 % of the primary screen's working area; on a
            ' 1920-pixel-wide area the cap is 1344.
            m_TreeViewWidth = CInt(Math.Min((Screen.PrimaryScreen.WorkingArea.Width * 0.7), m_TreeViewWidth))


            m_ShowHidden = Not (CBool(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "ShowHiddenDevices", defaultshowhidden)) = 0))
            GetColumnSettings("DevName", section, Nothing)
            GetColumnSettings("Protocol", section, mnColumnProtocol)
            GetColumnSettings("Vendor", section, mnColumnVendor)
            GetColumnSettings("DevGroup", section, mnColumnGroup)
            GetColumnSettings("DevVersion", section, mnColumnDevVersion)
            GetColumnSettings("FDTVersion", section, mnColumnFDTVersion)
            GetColumnSettings("DTMVersion", section, mnColumnDTMVersion)
            m_SortColName = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "SortColName", m_SortColName)
            ' The sort order is stored as the integer value of SortFlags.
            m_SortOrder = CType(CInt(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "SortOrder", CInt(m_SortOrder).ToString))), C1.Win.C1FlexGrid.SortFlags)

            chkShowHidden.Checked = m_ShowHidden

            UpdateMenus()
            flxModule.Sort(m_SortOrder, flxModule.Cols(m_SortColName).SafeIndex)

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Restores one column's width and position, and for optional columns the check of its menu
    ''' item. Defaults are the current values. Visibility is stored as "1"/"0", and the default is
    ''' CInt(True) = -1 or 0; both convert to Boolean as non-zero = True. Position moves apply in
    ''' call order, each one shifting the columns after it.
    ''' </summary>
    Private Sub GetColumnSettings(ByVal ColName As String, ByVal Section As String, ByVal mnItem As MenuItem)
        Dim Col As Column
        Col = flxModule.Cols(ColName)
        Col.Width = CInt(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Width", Col.Width.ToString)))
        Col.Move(CInt(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Index", Col.Index.ToString))))
        If Not IsNothing(mnItem) Then mnItem.Checked = CType(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Visible", CInt(Col.Visible).ToString), Boolean)
    End Sub

    ''' <summary>
    ''' Writes the settings LoadSettings reads, under the same section per mode.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            PWDebug.TraceIn()

            Dim section As String

            If m_AddDevice Or m_AddDeviceTopologyScan Then
                section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\AddDevice"
            Else
                If m_CatalogueAdmin Then
                    section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\CatAdmin"
                Else
                    section = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\Catalog"
                End If
            End If


            ' get and set form position
            If m_CatalogueAdmin Then
                clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "ControlSize", Me.Width & "x" & Me.Height)
            End If

            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "TreeViewVisible", CType(IIf(CBool(m_TreeViewVisible), "1", "0"), String))
            ' While the tree is hidden, the panel width is 0, so the remembered width is saved
            ' instead.
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "TreeViewWidth", CType(IIf(CBool(m_TreeViewVisible), pnlLeft.Width, m_TreeViewWidth), String))
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "ShowHiddenDevices", CType(IIf(CBool(m_ShowHidden), "1", "0"), String))
            SetColumnSettings("DevName", section, Nothing)
            SetColumnSettings("Protocol", section, mnColumnProtocol)
            SetColumnSettings("Vendor", section, mnColumnVendor)
            SetColumnSettings("DevGroup", section, mnColumnGroup)
            SetColumnSettings("DevVersion", section, mnColumnDevVersion)
            SetColumnSettings("FDTVersion", section, mnColumnFDTVersion)
            SetColumnSettings("DTMVersion", section, mnColumnDTMVersion)
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "SortColName", m_SortColName)
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", section, "SortOrder", CInt(m_SortOrder).ToString)

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Saves one column's width, position and, for optional columns, its menu check as "1" or "0".
    ''' </summary>
    Private Sub SetColumnSettings(ByVal ColName As String, ByVal Section As String, ByVal mnItem As MenuItem)
        Dim Col As Column
        Col = flxModule.Cols(ColName)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Width", Col.Width.ToString)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Index", Col.Index.ToString)
        If Not IsNothing(mnItem) Then clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", Section, "Column" & ColName & "Visible", CType(IIf(mnItem.Checked, "1", "0"), String))
    End Sub

#End Region

#Region "Form"

    ''' <summary>
    ''' In admin mode, Enter and Escape in the parent form press OK and Cancel.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            If m_CatalogueAdmin Then
                Me.ParentForm.AcceptButton = btOk
                Me.ParentForm.CancelButton = btCancel
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        MyBase.OnLoad(e)
    End Sub


    ''' <summary>
    ''' Applies the tree visibility and width read by LoadSettings once, at the first visibility
    ''' change of the parent.
    ''' </summary>
    Protected Overrides Sub OnParentVisibleChanged(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()

            MyBase.OnParentVisibleChanged(e)
            If m_TrewViewWidthInit Then   ' to make sure the content width of pnlTreeView is correct 
                m_TrewViewWidthInit = False  ' otherwise treeview is shifted to the left for 4 pixel
                UpdateTreeView()
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

    End Sub

    Private Sub mnModuleInstallUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnModuleInstallUpdate.Click
        MsgBox("Install update not implemented yet!")
    End Sub

    ''' <summary>
    ''' Shared by all instances: the plain catalogue instance sets it while loaded, a second such
    ''' instance replaces it, and admin instances read it after OK.
    ''' </summary>
    Private Shared m_LoadedDeviceCatalog As ctrlDeviceCatalogue = Nothing

#End Region

    ''' <summary>
    ''' Parameterless delegate used with BeginInvoke to queue RefreshCatalogue and AddNode on the UI
    ''' thread.
    ''' </summary>
    Public Delegate Sub ActionDelegate()
    
End Class
