' Presents the kernel's device catalogue as four alternative trees (vendor, group, type and
' protocol) next to a device list, and filters that list by the node chosen in the active tree.
' RefreshCatalogue copies the kernel catalogue into m_CatList under m_LockObject and rebuilds all
' four trees. UpdateNode then filters m_CatList for the selected tree node and passes the result
' to ctrlDeviceList. The same control serves four modes, chosen in OnInitialized: the browsing
' catalogue, two add-device dialogs that list only devices compatible with the selected project
' node, and an admin dialog whose check marks set node visibility on OK. Kernel events that may
' arrive on other threads are moved to the UI thread. Visibility changes only set m_bDirty, and
' the rebuild waits until the next tree, tab or selection event.
Option Explicit On
Imports PWID
Imports System.Collections.ObjectModel
Imports PWID.Classes
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWUtil5
Imports PWUtil5.clsStringUtil
Imports PWUtil5.clsInifile
Imports PWUtil5.clsRegistry

Public Class ctrlDeviceCatalogue

#Region " Variablen "

    ''' <summary>
    ''' Image indexes into imgTree for the fixed icons. Entries from CMAXIMAGE on are vendor icons
    ''' that RefreshCatalogue adds. Values 0 to 3 equal the matching CTYPE_ tags, and
    ''' RefreshCatalogue's path builder relies on this when it compares node tags with these
    ''' constants.
    ''' </summary>
    Const CINTERFACE As Integer = 0
    Const CDEVICE As Integer = 1
    Const CGATEWAY As Integer = 2
    Const CBLOCK As Integer = 3
    Const CGROUP As Integer = 4
    Const CQUANEVEL As Integer = 5
    Const CROOT As Integer = 6
    Const CMAXIMAGE As Integer = 7

    ''' <summary>
    ''' Node kinds stored in each TreeNode.Tag and read back with CInt. SetTreeInfo, UpdateNode and
    ''' SelectNode decide by these tags, and CTYPE_ROOT is also the upper bound of
    ''' m_TypeDescriptionStr.
    ''' </summary>
    Const CTYPE_INTERFACE As Integer = 0
    Const CTYPE_DEVICE As Integer = 1
    Const CTYPE_GATEWAY As Integer = 2
    Const CTYPE_BLOCK As Integer = 3
    Const CTYPE_GROUP As Integer = 4
    Const CTYPE_COMPANY As Integer = 5
    Const CTYPE_PROTOCOL As Integer = 6
    Const CTYPE_ROOT As Integer = 7

    Const BROAD_COL_MINWIDTH As Integer = 100
    Const NARROW_COL_MINWIDTH As Integer = 50

    ''' <summary>
    ''' Heights of pnlModule, chosen in OnInitialized: the admin height in CatalogueAdmin mode, the
    ''' normal height in every other mode.
    ''' </summary>
    Const BOTTOMAREA_NORMAL_HEIGHT As Integer = 56
    Const BOTTOMAREA_ADMIN_HEIGHT As Integer = 49

    ''' <summary>
    ''' Separates the segments of a saved tree path. RefreshCatalogue joins the segments root first,
    ''' and SelectNode splits them to find the node again after a rebuild.
    ''' </summary>
    Const CNODE_PATH_DELIMITER As Char = Chr(13)

    ''' <summary>
    ''' Shared reference to the instance running in Catalogue mode. OnInitialized sets it and
    ''' OnUnload clears it, so an admin-mode instance can rebuild that catalogue in btOk_Click after
    ''' changing visibility.
    ''' </summary>
    Shared m_LoadedDeviceCatalog As ctrlDeviceCatalogue = Nothing
    ''' <summary>
    ''' Language id last applied by OnLanguage. A value of 0 marks the first call, when the device
    ''' list is kept instead of being recreated.
    ''' </summary>
    Dim m_CurrentLCID As Integer = 0
    ''' <summary>
    ''' Guards the swap and the reads of m_CatList: RefreshCatalogue replaces the list, while
    ''' UpdateNode and btOk_Click read it.
    ''' </summary>
    Dim m_LockObject As New Object
    ''' <summary>
    ''' True while this code itself assigns ctrlDeviceList.SelectedItem, so that
    ''' ctrlDeviceList_ItemSelected does not send that selection back to the kernel.
    ''' </summary>
    Dim m_BlockSelectedNode As Boolean = False
    ''' <summary>
    ''' Set by CatalogueNode_OnVisible when a node's visibility changes. The trees are rebuilt at
    ''' the next tree selection, tab click or catalogue-node event, and RefreshCatalogue clears the
    ''' flag again.
    ''' </summary>
    Dim m_bDirty As Boolean = False
    ''' <summary>
    ''' Set when a check mark in the admin list changes. btOk_Click writes visibility back to the
    ''' nodes only while this is True.
    ''' </summary>
    Dim m_CatalogChanged As Boolean = False
    ''' <summary>
    ''' Snapshot of the kernel catalogue, one clsCatalogueItem per node, which keeps the admin check
    ''' state next to its node. It is Nothing until the first refresh.
    ''' </summary>
    Dim m_CatList As List(Of clsCatalogueItem) = Nothing

    Dim m_Mode As enumCtrlMode = enumCtrlMode.Catalogue
    Dim m_TreeViewVisible As Boolean

    ''' <summary>
    ''' Tree width loaded from settings, and while the tree is hidden the width to restore.
    ''' UpdateTreeView sets it to 0 once the width has been applied.
    ''' </summary>
    Dim m_TreeViewWidth As Integer
    Dim m_ShowHidden As Boolean
    ''' <summary>
    ''' When True, only devices whose required protocols match the selected project node are shown.
    ''' It is loaded from settings in Catalogue mode; in the other modes LoadSettings resets it to
    ''' False and its check box is hidden.
    ''' </summary>
    Dim m_OnlyComatible As Boolean = False
    Dim m_AllDevicesStr As String
    Dim m_DriverStr As String
    Dim m_DeviceStr As String
    Dim m_GatewayStr As String
    Dim m_NoDevicesStr As String
    ''' <summary>
    ''' Type descriptions indexed by node tag. SetLanguage fills them and SetTreeInfo shows them.
    ''' </summary>
    Dim m_TypeDescriptionStr(CTYPE_ROOT) As String
    Dim m_Source As clsAddin
    Dim m_PWBO As PWID.Interfaces.IQuaneVelKernel
    Dim m_Language As PWUtil5.clsControlLanguageHelper
    Dim m_NameStr As String

    ''' <summary>
    ''' Protocol names keyed by protocol id, built while the protocol tree is filled.
    ''' GetProtocolIdForTreeNode uses it to map a protocol tree node back to its id.
    ''' </summary>
    Dim m_ColProt As PWUtil5.clsCollection
    Dim m_Section As String = ""
    ''' <summary>
    ''' Privilege flags set in OnInitialized; each is True when the user role is at least the
    ''' matching level. Index 3 allows adding catalogue nodes to the project, and index 4 allows
    ''' showing hidden devices.
    ''' </summary>
    Dim m_UserFlags(5) As Boolean
    ''' <summary>
    ''' Supported protocols of the catalogue object behind the selected project node, or Nothing
    ''' when no project node is selected. UpdateNode uses it for the compatibility filter.
    ''' </summary>
    Dim m_SupoortedProtcol As ReadOnlyCollection(Of QuaneVelProtocol) = Nothing

#End Region

#Region " Windows Form-Designer "

    ''' <summary>
    ''' OnLanguage repeats these four AddHandler calls on each new device list it creates, so a
    ''' handler added here must also be added there.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu
        AddHandler ctrlDeviceList.ItemSelected, AddressOf ctrlDeviceList_ItemSelected
        AddHandler ctrlDeviceList.ItemDblClicked, AddressOf ctrlDeviceList_ItemDblClicked
        AddHandler ctrlDeviceList.ItemCheckedChanged, AddressOf ctrlDeviceList_ItemCheckedChanged
        AddHandler ctrlDeviceList.ItemShowContextMenu, AddressOf ctrlDeviceList_ItemShowContextMenu
    End Sub

#End Region

#Region "Private Methodes"
    ''' <summary>
    ''' Asks the kernel to add catnod under the selected project node, with a new GUID for each
    ''' request. It does nothing without the engineer flag (m_UserFlags(3)) or without a node.
    ''' Errors are reported through PWDebug rather than thrown.
    ''' </summary>
    Private Sub AddNode(ByVal catnod As IQuaneVelCatalogueNode)
        Try
            PWDebug.TraceIn()
            If m_UserFlags(3) AndAlso Not catnod Is Nothing Then
                m_PWBO.UserInterface.Action.ProjectAddCatalogueNode(clsGuid.GetGuid(False), m_PWBO.SelectedProjectNode, catnod)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the tab order of tabSort to the four trees; any other index gives Nothing.
    ''' </summary>
    Private Function GetActivatedTree() As TreeView
        Select Case Me.tabSort.SelectedIndex
            Case 0
                Return Me.treeCompany
            Case 1
                Return Me.treeGroup
            Case 2
                Return Me.treeTyp
            Case 3
                Return Me.treeProtocoll
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Reads the settings for the current mode below m_Section. Each mode has its own registry
    ''' subsection, so the catalogue, the admin dialog and the add-device dialogs keep their sizes
    ''' and options apart. In the admin dialog, hidden devices are shown by default.
    ''' </summary>
    Private Sub LoadSettings()
        Dim regvaldefault As String = "0"
        Dim regvalhiddendefault As String = "0"
        Dim reggetvaldefault As String = "0"
        Dim regsection As String
        ' One subsection per mode; SaveSettings uses the same three strings.
        Select Case m_Mode
            Case enumCtrlMode.Catalogue
                regvaldefault = "1"
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\Catalog"
            Case enumCtrlMode.CatalogueAdmin
                regvalhiddendefault = "1"
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\CatAdmin"
            Case Else
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\AddDevice"
        End Select

        ' Only the admin dialog restores its size. SaveSettings writes the value as width, "x",
        ' height, for example "800x600". Each part is applied only if it is numeric, so a missing
        ' or malformed value keeps the designer size.
        If m_Mode = enumCtrlMode.CatalogueAdmin Then
            Dim widthstr As String
            Dim hightstr As String

            hightstr = GetSettingExt(m_Section, regsection, "ControlSize", "")
            widthstr = NextString(hightstr, "x")
            If IsNumeric(widthstr) Then
                Me.Width = Val(widthstr)
            End If
            If IsNumeric(hightstr) Then
                Me.Height = Val(hightstr)
            End If

        End If
        ' The catalogue always shows its tree when it loads; the dialog modes restore their last
        ' state.
        If m_Mode = enumCtrlMode.Catalogue Then
            m_TreeViewVisible = True
        Else
            m_TreeViewVisible = IIf(Val(GetSettingExt(m_Section, regsection, "TreeViewVisible", regvaldefault)) = 0, False, True)
        End If
        ' The default is the designer width of pnlLeft. The stored width is capped at 70 percent
        ' of the primary screen's working area, for example 1344 for an area 1920 pixels wide.
        m_TreeViewWidth = Val(GetSettingExt(m_Section, regsection, "TreeViewWidth", pnlLeft.Width.ToString))
        m_TreeViewWidth = Math.Min(Screen.PrimaryScreen.WorkingArea.Width * 0.7, m_TreeViewWidth)
        m_ShowHidden = IIf(Val(GetSettingExt(m_Section, regsection, "ShowHiddenDevices", regvalhiddendefault)) = 0, False, True)
        If m_Mode = enumCtrlMode.Catalogue Then
            m_OnlyComatible = IIf(Val(GetSettingExt(m_Section, regsection, "OnlyCompatible", reggetvaldefault)) = 0, False, True)
        Else
            m_OnlyComatible = False
        End If
        ' The list layout is stored in its own subkey, named after the control, below the mode's
        ' section.
        Me.ctrlDeviceList.RestoreLayout(IO.Path.Combine(m_Section, regsection, Me.ctrlDeviceList.Name))
        ' The fields are set before the check boxes, so the CheckedChanged handlers find no
        ' difference and skip a refresh.
        chkShowHidden.Checked = m_ShowHidden
        chkOnlyCompatibleDevices.Checked = m_OnlyComatible
    End Sub

    ''' <summary>
    ''' Writes back what LoadSettings reads, into the same section for the mode; OnUnload calls it.
    ''' </summary>
    Private Sub SaveSettings()
        Dim regsection As String

        Select Case m_Mode
            Case enumCtrlMode.Catalogue
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\Catalog"
            Case enumCtrlMode.CatalogueAdmin
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\CatAdmin"
            Case Else
                regsection = "Settings\{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}\AddDevice"
        End Select
        If m_Mode = enumCtrlMode.CatalogueAdmin Then
            SaveSettingExt(m_Section, regsection, "ControlSize", Me.Width & "x" & Me.Height)
        End If

        SaveSettingExt(m_Section, regsection, "TreeViewVisible", IIf(m_TreeViewVisible, "1", "0"))
        ' While the tree is hidden, pnlLeft is 0 wide, so the width remembered by UpdateTreeView
        ' is saved instead.
        SaveSettingExt(m_Section, regsection, "TreeViewWidth", IIf(m_TreeViewVisible, pnlLeft.Width, m_TreeViewWidth))
        SaveSettingExt(m_Section, regsection, "ShowHiddenDevices", IIf(m_ShowHidden, "1", "0"))
        Me.ctrlDeviceList.SaveLayout(IO.Path.Combine(m_Section, regsection, Me.ctrlDeviceList.Name))
        If m_Mode = enumCtrlMode.Catalogue Then
            SaveSettingExt(m_Section, regsection, "OnlyCompatible", IIf(m_OnlyComatible, "1", "0"))
        End If
    End Sub

    ''' <summary>
    ''' Caches the protocols that the selected project node supports, for UpdateNode's compatibility
    ''' filter. It runs at start-up and on each project-node change from the kernel.
    ''' </summary>
    Private Sub SetSelectedProjectNode()
        Dim projNode As IQuaneVelProjectNode
        projNode = m_PWBO.SelectedProjectNode
        If projNode Is Nothing Then
            m_SupoortedProtcol = Nothing
        Else
            m_SupoortedProtcol = projNode.CatalogueObject.SupportedProtocols
        End If
        ' The list is refiltered here only when the only-compatible option is on. In the
        ' add-device dialogs the new protocols take effect at the next UpdateNode call.
        If m_OnlyComatible Then
            UpdateNode(GetActivatedTree)
        End If
    End Sub

    ''' <summary>
    ''' Fills lblPath with the selected node's full path plus a count, and lblDesc with a text built
    ''' from the node type. visiblenodecount is the number of listed devices. allnodecount is the
    ''' size of the whole catalogue, including private and hidden nodes.
    ''' </summary>
    Private Sub SetTreeInfo(ByVal tree As TreeView, ByVal visiblenodecount As Integer, ByVal allnodecount As Integer)
        If tree.SelectedNode Is Nothing Then
            lblPath.Text = ""
            lblDesc.Text = ""
            Return
        End If

        Dim nodetye As Integer
        Dim selectedNode As TreeNode
        Dim buff As String

        selectedNode = tree.SelectedNode
        buff = selectedNode.FullPath
        ' For example, 12 of 40 listed gives " <path> (12/40 DTMs)", and 40 of 40 gives " <path>
        ' (40 DTMs)". When nothing is listed, no count is added.
        If visiblenodecount > 0 Then
            If visiblenodecount <> allnodecount Then
                buff = buff & " (" & visiblenodecount.ToString & "/" & allnodecount.ToString & " DTMs)"
            Else
                buff = buff & " (" & allnodecount.ToString & " DTMs)"
            End If
        End If
        lblPath.Text = " " & buff
        ToolTip.SetToolTip(lblPath, selectedNode.FullPath)
        ' Tags hold CTYPE_ values, so CInt gives an index into m_TypeDescriptionStr.
        nodetye = CInt(selectedNode.Tag)
        ' The text depends on where the node sits. The root shows its own type text, and other
        ' nodes in the protocol tree get none. A vendor or group directly under the root gets its
        ' name in front, such as "VendorA" plus the company text. Deeper nodes get their parent's
        ' name in front, so a device node under VendorA reads "VendorA" plus the device text.
        If IsNothing(selectedNode.Parent) Then
            buff = Me.m_TypeDescriptionStr(nodetye)
        Else
            If tree Is Me.treeProtocoll Then
                buff = ""

            Else
                buff = Me.m_TypeDescriptionStr(nodetye)
                If CInt(selectedNode.Parent.Tag) = CTYPE_ROOT Then
                    If nodetye = CTYPE_COMPANY Or nodetye = CTYPE_GROUP Then
                        buff = selectedNode.Text & " " & buff
                    End If

                Else
                    If nodetye = CTYPE_GROUP Then
                        buff = selectedNode.Text & " " & buff
                    End If
                    buff = selectedNode.Parent.Text & " " & buff
                End If
            End If
        End If
        lblDesc.Text = buff
        selectedNode = Nothing
    End Sub

    ''' <summary>
    ''' Reloads all texts from the main language, with German fallbacks. It sets the tab titles and,
    ''' in the dialog modes, the window caption, then passes the helper to the device list. The
    ''' trees take their root and group texts from these strings when they are built, so a refresh
    ''' is needed before they show the new language.
    ''' </summary>
    Private Sub SetLanguage(Optional ByVal refreshcatalogueflag As Boolean = True)
        Dim shortname As String
        Dim msg As String = ""

        m_Language.Update()

        shortname = TypeName(Me)

        m_AllDevicesStr = m_Source.MainLanguage.GetString(shortname, "AllDevices", "Alle Geräte")
        m_DriverStr = m_Source.MainLanguage.GetString(shortname, "Driver", "Treiber")
        m_DeviceStr = m_Source.MainLanguage.GetString(shortname, "Device", "Gerät")
        m_GatewayStr = m_Source.MainLanguage.GetString(shortname, "Gateway", "Gateway")
        m_NoDevicesStr = m_Source.MainLanguage.GetString(shortname, "NoDevices", "Keine Geräte zum Auswahl")

        ' Keys are "Type" plus the tag number. Str$ puts a leading space before a positive number
        ' and Trim$ removes it, giving for example "Type3".
        m_TypeDescriptionStr(CTYPE_INTERFACE) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_INTERFACE)), "Treiber")
        m_TypeDescriptionStr(CTYPE_DEVICE) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_DEVICE)), "Gerät(e)")
        m_TypeDescriptionStr(CTYPE_GATEWAY) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_GATEWAY)), "Gateway(s)")
        m_TypeDescriptionStr(CTYPE_BLOCK) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_BLOCK)), "Blockgerät(e)")
        m_TypeDescriptionStr(CTYPE_GROUP) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_GROUP)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_COMPANY) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_COMPANY)), "DTM Komponente(n)")
        m_TypeDescriptionStr(CTYPE_ROOT) = m_Source.MainLanguage.GetString(shortname, "Type" & Trim$(Str$(CTYPE_ROOT)), "Alle Geräte")

        Me.TabPageCompany.Title = m_Source.MainLanguage.GetString(shortname, "TabPageCompany", "Hersteller")
        Me.TabPageTyp.Title = m_Source.MainLanguage.GetString(shortname, "TabPageTyp", "Typ")
        Me.TabPageGroup.Title = m_Source.MainLanguage.GetString(shortname, "TabPageGroup", "Gruppe")
        Me.TabPageProtocol.Title = m_Source.MainLanguage.GetString(shortname, "TabPageProtocol", "Protokoll")
        Select Case m_Mode
            Case enumCtrlMode.AddDevice, enumCtrlMode.AddDeviceTopologyScan
                msg = m_Source.MainLanguage.GetString(shortname, "AddDevice", "Gerät für")
                [Wnd].BeginSetCaption(clsGuid.GetGuid(False), msg, Nothing, Nothing)
            Case enumCtrlMode.CatalogueAdmin
                msg = m_Source.MainLanguage.GetString(shortname, "CatalogueAdmin", "Gerätekatalog Verwaltung")
                [Wnd].BeginSetCaption(clsGuid.GetGuid(False), msg, Nothing, Nothing)

        End Select
        Me.ctrlDeviceList.SetLanguage(m_Language)

        Me.TitleBar1.Text = m_Source.MainLanguage.GetString(shortname, "TitleBar1", "Baum-Ansicht")

        ' Stored for IQuaneVelInfomation_Name.
        m_NameStr = CType(m_Source, IQuaneVelInfomation).Name
        If refreshcatalogueflag Then RefreshCatalogue(False)
    End Sub

    ''' <summary>
    ''' Rebuilds the four trees from m_CatList. It first reloads m_CatList from the kernel when
    ''' forcereload is True or no list exists yet. The selection of the active tree is saved as a
    ''' path before the trees are cleared and restored afterwards. If the path no longer exists,
    ''' selection falls back to the root, and restoring the selection refills the device list.
    ''' </summary>
    Private Sub RefreshCatalogue(ByVal forcereload As Boolean)
        Dim driverCount As Integer
        Dim deviceCount As Integer
        Dim group As Boolean
        Dim grouppath As String
        Dim sourceI As Integer
        Dim destinationI As Integer
        Dim image As System.Drawing.Image
        Dim seenKeys As PWUtil5.clsCollection
        Dim vendorGroups As PWUtil5.clsCollection
        Dim vendorProtocols As PWUtil5.clsCollection
        Dim dreg As PWUtil5.clsCollection
        Dim gatewayCount As Integer
        Dim vendorname As String
        Dim vendorimagefile As String
        Dim catcoll As List(Of clsCatalogueItem)
        Dim rootNode As TreeNode
        Dim compNode As TreeNode
        Dim groupNode As TreeNode
        Dim protocol As QuaneVelProtocol
        Dim protocols As ReadOnlyCollection(Of QuaneVelProtocol)
        Dim idfull As String
        Dim nodecount As Integer
        Dim selectedpath As String
        Dim optshow As Boolean
        Dim currenttreeview As TreeView
        Dim item As clsCatalogueItem
        Dim catnode As IQuaneVelCatalogueNode
        Dim compomentnode As IQuaneVelCatalogueNode
        Dim compnodetype As Integer
        Dim excludenode As Boolean

        Try
            PWDebug.TraceIn()
            catcoll = Nothing
            SyncLock m_LockObject
                ' The first call always loads from the kernel.
                If m_CatList Is Nothing Then forcereload = True
                If forcereload Then
                    ' Handlers were added to the old list's nodes only in Catalogue mode. They are
                    ' removed before the new list adds them again, so a node kept across reloads
                    ' does not end up with two CatalogueNode_OnVisible handlers.
                    catcoll = m_CatList
                    If Not catcoll Is Nothing Then
                        If m_Mode = enumCtrlMode.Catalogue Then
                            For Each item In catcoll
                                RemoveHandler item.Node.SetVisibleEvent, AddressOf CatalogueNode_OnVisible

                            Next
                        End If
                    End If

                    ' A new item is made for every node of the kernel catalogue.
                    m_CatList = New List(Of clsCatalogueItem)
                    For Each catnode In m_PWBO.Catalogue.Collection
                        m_CatList.Add(New clsCatalogueItem(catnode))
                        If m_Mode = enumCtrlMode.Catalogue Then
                            AddHandler catnode.SetVisibleEvent, AddressOf CatalogueNode_OnVisible
                        End If
                    Next


                    ' In admin mode the pending check marks survive a reload: each new item takes
                    ' Checked from the old item with the same node Id. Nodes that are new to the
                    ' catalogue keep whatever value clsCatalogueItem gives them.
                    If m_Mode = enumCtrlMode.CatalogueAdmin AndAlso Not catcoll Is Nothing Then
                        For Each item In m_CatList
                            For Each cunit As clsCatalogueItem In catcoll
                                If cunit.Node.Id = item.Node.Id Then
                                    item.Checked = cunit.Checked
                                    Exit For
                                End If
                            Next
                        Next
                    End If

                End If
                ' From here on, the trees are built from this local reference outside the lock. A
                ' later reload replaces m_CatList, not the list being read here.
                catcoll = m_CatList
            End SyncLock
            ' Drops the vendor icons added by the previous rebuild and keeps the fixed images 0 to
            ' CMAXIMAGE - 1, so the image list does not grow with each refresh.
            With Me.imgTree.Images
                Do While .Count > CMAXIMAGE
                    .RemoveAt(.Count - 1)
                Loop
            End With

            currenttreeview = GetActivatedTree()

            ' Builds the path of the selected node from leaf to root. Type nodes and the root are
            ' stored by tag; vendor, group and protocol nodes by text. Example in the vendor tree,
            ' for the device node under VendorA: first "1", then "VendorA" in front of it, then
            ' the root's "7". This gives "7", "VendorA", "1" and a trailing empty segment, joined
            ' by CNODE_PATH_DELIMITER.
            selectedpath = ""
            If Not IsNothing(currenttreeview) AndAlso Not IsNothing(currenttreeview.SelectedNode) Then
                compNode = currenttreeview.SelectedNode
                nodecount = 0
                Do Until IsNothing(compNode)
                    compnodetype = CInt(compNode.Tag)
                    If compnodetype = CBLOCK Or compnodetype = CDEVICE Or compnodetype = CGATEWAY Or compnodetype = CINTERFACE Or compnodetype = CTYPE_ROOT Then
                        selectedpath = CStr(compNode.Tag) & CNODE_PATH_DELIMITER & selectedpath
                    Else
                        selectedpath = compNode.Text & CNODE_PATH_DELIMITER & selectedpath
                    End If
                    nodecount = nodecount + 1
                    compNode = compNode.Parent
                Loop
            End If
            '**************************************************************************
            '                   D T M    T Y P
            '**************************************************************************

            optshow = m_ShowHidden And (m_UserFlags(4))

            ' Type tree: a root plus up to three children (driver, gateway and device), each
            ' present only if at least one shown node is of that kind.
            Me.treeTyp.Sorted = True
            Me.treeTyp.SuspendLayout()
            With Me.treeTyp.Nodes
                .Clear()
                ' The root text is the current "all devices" string, tagged CTYPE_ROOT; every tree
                ' starts this way.
                rootNode = .Add(Me.m_AllDevicesStr)
                With rootNode
                    .ImageIndex = CROOT
                    .SelectedImageIndex = CROOT
                    .Tag = CTYPE_ROOT
                End With

                With rootNode.Nodes
                    deviceCount = 0
                    driverCount = 0
                    gatewayCount = 0
                    For Each item In catcoll
                        catnode = item.Node
                        excludenode = catnode.PrivateNode
                        ' Private nodes never appear, and hidden ones only when optshow is True. A
                        ' node that both requires and supports protocols is a gateway, one that
                        ' only requires is a device, and one that only supports is a driver. A
                        ' node with neither is not counted.
                        If Not excludenode And (catnode.Visible Or optshow) Then
                            If catnode.RequiredProtocols.Count > 0 Then
                                If catnode.SupportedProtocols.Count > 0 Then
                                    gatewayCount = gatewayCount + 1
                                Else
                                    deviceCount = deviceCount + 1
                                End If
                            Else
                                If catnode.SupportedProtocols.Count > 0 Then
                                    driverCount = driverCount + 1
                                End If
                            End If
                            ' The counts are only tested for being above 0, so the scan can stop
                            ' once all three kinds have been seen.
                            If driverCount > 0 And deviceCount > 0 And gatewayCount > 0 Then
                                Exit For
                            End If
                        End If
                    Next

                    ' Children are added in the order driver, gateway, device, but Sorted = True
                    ' orders them by text.
                    If driverCount > 0 Then
                        groupNode = .Add(m_DriverStr)
                        With groupNode
                            .ImageIndex = CINTERFACE
                            .SelectedImageIndex = CINTERFACE
                            .Tag = CTYPE_INTERFACE
                        End With

                    End If

                    If gatewayCount > 0 Then
                        groupNode = .Add(m_GatewayStr)
                        With groupNode
                            .ImageIndex = CGATEWAY
                            .SelectedImageIndex = CGATEWAY
                            .Tag = CTYPE_GATEWAY
                        End With
                    End If

                    If deviceCount > 0 Then
                        groupNode = .Add(m_DeviceStr)
                        With groupNode
                            .ImageIndex = CDEVICE
                            .SelectedImageIndex = CDEVICE
                            .Tag = CTYPE_DEVICE
                        End With
                    End If
                End With
            End With
            rootNode.Expand()
            Me.treeTyp.ResumeLayout(False)
            '**************************************************************************
            '                   D T M   H E R S T E L L E R
            '**************************************************************************


            Me.treeCompany.Sorted = True
            ' Vendor tree: one node for each vendor of a shown catalogue node, each with driver,
            ' gateway and device children as that vendor's nodes require.
            Me.treeCompany.SuspendLayout()
            With Me.treeCompany.Nodes
                .Clear()
                seenKeys = New PWUtil5.clsCollection
                rootNode = .Add(Me.m_AllDevicesStr)
                With rootNode
                    .ImageIndex = CROOT
                    .SelectedImageIndex = CROOT
                    .Tag = CTYPE_ROOT
                End With
                With rootNode.Nodes
                    ' An index loop is used here because the inner scan starts at the current
                    ' position.
                    For nodecount = 0 To catcoll.Count - 1
                        compomentnode = catcoll.Item(nodecount).Node
                        excludenode = compomentnode.PrivateNode
                        If Not excludenode And (compomentnode.Visible Or optshow) Then
                            ' Only the first visible item of a vendor builds that vendor's node.
                            ' This relies on Add returning True only for a key not yet in seenKeys.
                            group = seenKeys.Add(compomentnode.Vendor, compomentnode.Vendor, Nothing, Nothing)
                            If group Then
                                vendorname = compomentnode.Vendor
                                groupNode = .Add(vendorname)
                                ' The vendor icon is looked up by vendor name in ICONS.INI under
                                ' the kernel path. Without an entry, or if the file fails to load,
                                ' the node gets the fixed CQUANEVEL image.
                                vendorimagefile = GetSettingIni(m_Source.QuaneVel.Path & "ICONS\ICONS.INI", "VENDORICONS", compomentnode.Vendor, "")
                                If vendorimagefile <> "" Then
                                    Try
                                        ' The list keeps a copy, so the file image is released at once.
                                        Using fileimage As Drawing.Image = Drawing.Image.FromFile(m_Source.QuaneVel.Path & "ICONS\" & vendorimagefile)
                                            image = New Drawing.Bitmap(fileimage)
                                        End Using
                                        imgTree.Images.Add(image)
                                        ' The new image is the last in the list, so its index is
                                        ' Count - 1.
                                        sourceI = imgTree.Images.Count - 1
                                    Catch ex As Exception
                                        sourceI = CQUANEVEL
                                    End Try
                                Else
                                    sourceI = CQUANEVEL
                                End If

                                With groupNode
                                    .ImageIndex = sourceI
                                    .SelectedImageIndex = sourceI
                                    .Tag = CTYPE_COMPANY
                                End With

                                ' groupNode is reused below for the children, so the vendor node
                                ' is kept in compNode.
                                compNode = groupNode

                                vendorGroups = New PWUtil5.clsCollection
                                vendorProtocols = New PWUtil5.clsCollection

                                deviceCount = 0
                                driverCount = 0
                                gatewayCount = 0

                                ' The scan starts at the current index: the vendor is new in
                                ' seenKeys here, so no earlier entry of this vendor passed the
                                ' private and hidden test. sourceI is reused as the loop index
                                ' after its image index has been stored on the node.
                                For sourceI = nodecount To catcoll.Count - 1
                                    compomentnode = catcoll.Item(sourceI).Node
                                    If compomentnode.Vendor = vendorname Then
                                        vendorGroups.Add(compomentnode.Group, compomentnode.Group, Nothing, Nothing)
                                        dreg = New PWUtil5.clsCollection
                                        protocols = compomentnode.RequiredProtocols
                                        For destinationI = 0 To protocols.Count - 1
                                            idfull = protocols.Item(destinationI).Name
                                            vendorProtocols.Add(protocols.Item(destinationI), idfull, Nothing, Nothing)
                                        Next
                                        protocols = compomentnode.SupportedProtocols
                                        For destinationI = 0 To protocols.Count - 1
                                            idfull = protocols.Item(destinationI).Name
                                            vendorProtocols.Add(protocols.Item(destinationI), idfull, Nothing, Nothing)
                                        Next

                                        If compomentnode.RequiredProtocols.Count > 0 Then
                                            If compomentnode.SupportedProtocols.Count > 0 Then
                                                gatewayCount = gatewayCount + 1
                                            Else
                                                deviceCount = deviceCount + 1
                                            End If
                                        Else
                                            If compomentnode.SupportedProtocols.Count > 0 Then
                                                driverCount = driverCount + 1
                                            End If
                                        End If

                                        If driverCount > 0 And deviceCount > 0 And gatewayCount > 0 Then
                                            Exit For
                                        End If
                                    End If
                                Next
                                With compNode.Nodes
                                    If driverCount > 0 Then
                                        groupNode = .Add(m_DriverStr)
                                        With groupNode
                                            .ImageIndex = CINTERFACE
                                            .SelectedImageIndex = CINTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With
                                    End If

                                    If gatewayCount > 0 Then
                                        groupNode = .Add(m_GatewayStr)
                                        With groupNode
                                            .ImageIndex = CGATEWAY
                                            .SelectedImageIndex = CGATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If

                                    If deviceCount > 0 Then
                                        groupNode = .Add(m_DeviceStr)
                                        With groupNode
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
            End With
            rootNode.Expand()
            Me.treeCompany.ResumeLayout(False)
            '**************************************************************************
            '                   D T M    P R O T O C O L
            '**************************************************************************

            Me.treeProtocoll.Sorted = True
            ' Protocol tree: one node for each distinct protocol id that a shown node requires or
            ' supports, each with children for the kinds of node found for that protocol.
            Me.treeProtocoll.SuspendLayout()
            With Me.treeProtocoll.Nodes
                .Clear()
                seenKeys = New PWUtil5.clsCollection
                rootNode = .Add(Me.m_AllDevicesStr)
                With rootNode
                    .ImageIndex = CROOT
                    .SelectedImageIndex = CROOT
                    .Tag = CTYPE_ROOT
                End With

                With rootNode.Nodes

                    For Each item In catcoll
                        compomentnode = item.Node
                        excludenode = compomentnode.PrivateNode
                        If Not excludenode And (compomentnode.Visible Or optshow) Then
                            ' seenKeys is keyed by protocol id, so a protocol met on several nodes
                            ' yields a single tree node, as with vendors above.
                            For Each protocol In compomentnode.RequiredProtocols
                                seenKeys.Add(protocol, protocol.Id, Nothing, Nothing)
                            Next

                            For Each protocol In compomentnode.SupportedProtocols
                                seenKeys.Add(protocol, protocol.Id, Nothing, Nothing)
                            Next
                        End If
                    Next

                    ' Rebuilt together with the tree, so GetProtocolIdForTreeNode reads the names
                    ' of the current protocol nodes.
                    Me.m_ColProt = New PWUtil5.clsCollection

                    ' Indexes run from 1 to Count here, as they do in GetProtocolIdForTreeNode.
                    For nodecount = 1 To seenKeys.Count
                        protocol = CType(seenKeys.Item(nodecount, Nothing), QuaneVelProtocol)
                        m_ColProt.Add(protocol.Name, protocol.Id, Nothing, Nothing)
                        groupNode = .Add(protocol.Name)
                        With groupNode
                            .ImageIndex = CGROUP
                            .SelectedImageIndex = CGROUP
                            .Tag = CTYPE_PROTOCOL
                        End With

                        compNode = groupNode

                        deviceCount = 0
                        driverCount = 0
                        gatewayCount = 0

                        ' Each catalogue node is classed against this protocol. Here excludenode
                        ' means the node requires the protocol; such a node counts as a gateway if
                        ' it also supports any protocol, otherwise as a device. A node that does
                        ' not require the protocol but supports it counts as a gateway if it
                        ' requires any protocol, otherwise as a driver. Example: a node requiring
                        ' P1 and supporting P2 is a gateway under both P1 and P2.
                        For Each item In catcoll
                            compomentnode = item.Node
                            excludenode = False
                            For sourceI = 0 To compomentnode.RequiredProtocols.Count - 1
                                If protocol.Id = compomentnode.RequiredProtocols(sourceI).Id Then
                                    excludenode = True
                                    Exit For
                                End If
                            Next

                            If excludenode Then
                                If compomentnode.SupportedProtocols.Count > 0 Then
                                    gatewayCount = gatewayCount + 1
                                Else
                                    deviceCount = deviceCount + 1
                                End If
                            End If

                            If compomentnode.RequiredProtocols.Count = 0 Or Not excludenode Then
                                For sourceI = 0 To compomentnode.SupportedProtocols.Count - 1
                                    If protocol.Id = compomentnode.SupportedProtocols(sourceI).Id Then
                                        If compomentnode.RequiredProtocols.Count > 0 Then
                                            gatewayCount = gatewayCount + 1
                                        Else
                                            driverCount = driverCount + 1
                                        End If
                                        Exit For
                                    End If
                                Next
                            End If
                        Next
                        With compNode.Nodes
                            If driverCount > 0 Then
                                groupNode = .Add(m_DriverStr)
                                With groupNode
                                    .ImageIndex = CINTERFACE
                                    .SelectedImageIndex = CINTERFACE
                                    .Tag = CTYPE_INTERFACE
                                End With
                            End If

                            If gatewayCount > 0 Then
                                groupNode = .Add(m_GatewayStr)
                                With groupNode
                                    .ImageIndex = CGATEWAY
                                    .SelectedImageIndex = CGATEWAY
                                    .Tag = CTYPE_GATEWAY
                                End With
                            End If

                            If deviceCount > 0 Then
                                groupNode = .Add(m_DeviceStr)
                                With groupNode
                                    .ImageIndex = CDEVICE
                                    .SelectedImageIndex = CDEVICE
                                    .Tag = CTYPE_DEVICE
                                End With
                            End If
                        End With
                    Next
                End With
            End With
            rootNode.Expand()
            Me.treeProtocoll.ResumeLayout(False)
            '*************************************************************************
            '             D T M     H E R S T E L L E R   T A G S
            '*************************************************************************

            Me.treeGroup.Sorted = True
            ' Group tree: one node for each group name of a shown node, with kind children counted
            ' over the entries of that group.
            Me.treeGroup.SuspendLayout()
            With Me.treeGroup.Nodes
                .Clear()
                seenKeys = New PWUtil5.clsCollection
                rootNode = .Add(Me.m_AllDevicesStr)
                With rootNode
                    .ImageIndex = CROOT
                    .SelectedImageIndex = CROOT
                    .Tag = CTYPE_ROOT
                End With

                With rootNode.Nodes
                    For Each item In catcoll
                        compomentnode = item.Node
                        excludenode = compomentnode.PrivateNode
                        If Not excludenode And (compomentnode.Visible Or optshow) Then
                            group = seenKeys.Add(compomentnode.Group, compomentnode.Group, Nothing, Nothing)
                            If group Then
                                grouppath = compomentnode.Group
                                groupNode = .Add(grouppath)
                                With groupNode
                                    .ImageIndex = CGROUP
                                    .SelectedImageIndex = CGROUP
                                    .Tag = CTYPE_GROUP
                                End With
                                compNode = groupNode
                                deviceCount = 0
                                driverCount = 0
                                gatewayCount = 0
                                ' Unlike the vendor scan, this count starts at index 0.
                                For sourceI = 0 To catcoll.Count - 1
                                    compomentnode = catcoll.Item(sourceI).Node
                                    If compomentnode.Group = grouppath Then
                                        If compomentnode.RequiredProtocols.Count > 0 Then
                                            If compomentnode.SupportedProtocols.Count > 0 Then
                                                gatewayCount = gatewayCount + 1
                                            Else
                                                deviceCount = deviceCount + 1
                                            End If
                                        Else
                                            If compomentnode.SupportedProtocols.Count > 0 Then
                                                driverCount = driverCount + 1
                                            End If
                                        End If
                                        If driverCount > 0 And deviceCount > 0 And gatewayCount > 0 Then
                                            Exit For
                                        End If
                                    End If
                                Next

                                With compNode.Nodes
                                    If driverCount > 0 Then
                                        groupNode = .Add(m_DriverStr)
                                        With groupNode
                                            .ImageIndex = CINTERFACE
                                            .SelectedImageIndex = CINTERFACE
                                            .Tag = CTYPE_INTERFACE
                                        End With

                                    End If

                                    If gatewayCount > 0 Then
                                        groupNode = .Add(m_GatewayStr)
                                        With groupNode
                                            .ImageIndex = CGATEWAY
                                            .SelectedImageIndex = CGATEWAY
                                            .Tag = CTYPE_GATEWAY
                                        End With
                                    End If

                                    If deviceCount > 0 Then
                                        groupNode = .Add(Me.m_DeviceStr)
                                        With groupNode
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
            End With
            rootNode.Expand()
            Me.treeGroup.ResumeLayout(False)
            ' The add-device dialogs switch to the type tab on every rebuild.
            Select Case m_Mode
                Case enumCtrlMode.AddDevice, enumCtrlMode.AddDeviceTopologyScan
                    Me.tabSort.SelectedTab = Me.TabPageTyp
            End Select

            ' Cleared before the selection is restored, so the AfterSelect that SelectNode raises
            ' does not start another rebuild through Tree_AfterSelect.
            m_bDirty = False

            ' An empty path selects the root, so a selection that has vanished falls back to "all
            ' devices".
            If Not SelectNode(selectedpath) Then
                SelectNode("")
            End If

            ' Shows the kernel's selected catalogue node in the list without sending it back to
            ' the kernel.
            m_BlockSelectedNode = True
            Me.ctrlDeviceList.SelectedItem = m_PWBO.SelectedCatalogueNode
            m_BlockSelectedNode = False
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the active tree along a path built by RefreshCatalogue, selects the node reached and
    ''' refills the device list. Numeric segments match a child by tag and other segments by text;
    ''' the root tag and empty segments leave the position unchanged. Example: "7", "VendorA", "1",
    ''' "" stays at the root, moves to the child "VendorA", then to its child tagged 1. If a segment
    ''' is not found, treenode ends as Nothing, the selection is cleared and False is returned.
    ''' </summary>
    Private Function SelectNode(ByVal path As String) As Boolean
        Dim treenode As TreeNode
        Dim pathitems() As String
        Dim namestr As String
        Dim curtype As Integer
        Dim retval As Boolean
        Dim CurrentTree As TreeView
        Dim nodecount As Integer
        Try
            PWDebug.TraceIn()
            retval = False
            CurrentTree = GetActivatedTree()
            If CurrentTree.GetNodeCount(False) > 0 Then
                pathitems = path.Split(CNODE_PATH_DELIMITER)
                treenode = CurrentTree.Nodes.Item(0)
                For nodecount = 0 To pathitems.Length - 1
                    If IsNumeric(pathitems(nodecount)) Then
                        curtype = Integer.Parse(pathitems(nodecount))
                        If curtype <> CTYPE_ROOT Then
                            treenode = treenode.FirstNode
                            Do Until IsNothing(treenode)
                                If CInt(treenode.Tag) = curtype Then Exit Do
                                treenode = treenode.NextNode
                            Loop
                        End If
                    Else
                        namestr = pathitems(nodecount)
                        If namestr.Length > 0 Then
                            treenode = treenode.FirstNode
                            Do Until IsNothing(treenode)
                                If treenode.Text = namestr Then Exit Do
                                treenode = treenode.NextNode
                            Loop
                        End If
                    End If
                    If IsNothing(treenode) Then Exit For
                Next
                retval = Not IsNothing(treenode)
                ' Assigning SelectedNode raises AfterSelect, which also runs UpdateNode. The check
                ' avoids a redundant assignment when the node is already selected.
                If CurrentTree.SelectedNode IsNot treenode Then
                    CurrentTree.SelectedNode = treenode
                End If
            End If

            ' Runs even when the selection did not change: AfterSelect is then not raised, and the
            ' list must still match the rebuilt catalogue.
            UpdateNode(CurrentTree)
            SelectNode = retval
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Function

    ''' <summary>
    ''' Filters m_CatList by the selected node of tree and by the current options, shows the result
    ''' in ctrlDeviceList and updates the path labels.
    ''' </summary>
    Private Sub UpdateNode(ByRef tree As TreeView)
        Dim idx As Integer
        Dim allnodecount As Integer
        Dim devtype As Integer
        Dim nodetype As Integer
        Dim catcoll As List(Of clsCatalogueItem)
        Dim coll As List(Of clsCatalogueItem)
        Dim selectedvendorname As String
        Dim selectedgroupname As String
        Dim selectedprotocolid As String
        Dim protocols As ReadOnlyCollection(Of QuaneVelProtocol)
        Dim showhidden As Boolean
        Dim showonlycompatible As Boolean
        Dim item As clsCatalogueItem
        Dim catnode As IQuaneVelCatalogueNode
        Dim excludenode As Boolean

        Dim prot1 As QuaneVelProtocol 'Protocol from selected project node
        Dim prot2 As QuaneVelProtocol 'Protocol from searched node


        Try
            PWDebug.TraceIn()
            allnodecount = 0
            coll = New List(Of clsCatalogueItem)
            SyncLock m_LockObject
                catcoll = m_CatList
                ' Needs both a selection and a loaded list; otherwise coll stays empty and an
                ' empty list is passed on.
                If Not tree.SelectedNode Is Nothing AndAlso Not catcoll Is Nothing Then

                    showonlycompatible = m_OnlyComatible

                    ' Hidden nodes pass only with the show-hidden option and the flag at index 4.
                    showhidden = m_ShowHidden And (m_UserFlags(4))
                    selectedvendorname = ""
                    selectedgroupname = ""
                    devtype = -1
                    selectedprotocolid = ""

                    protocols = m_SupoortedProtcol

                    ' Reads the filter from the selected node and its parent. A vendor, group or
                    ' protocol node sets that filter, and a type node sets devtype. The parent of
                    ' a type node adds the vendor, group or protocol it sits under. Example: a
                    ' gateway node under vendor VendorA gives devtype 2 and vendor "VendorA". The
                    ' root sets nothing, so every shown node passes.
                    With tree.SelectedNode
                        Dim parentType As Integer = 0
                        nodetype = CInt(.Tag)
                        If Not .Parent Is Nothing Then
                            parentType = CInt(.Parent.Tag)
                            If parentType = CTYPE_ROOT Then
                                If nodetype = CTYPE_COMPANY Then
                                    selectedvendorname = .Text
                                ElseIf nodetype = CTYPE_GROUP Then
                                    selectedgroupname = .Text
                                ElseIf nodetype = CTYPE_PROTOCOL Then
                                    selectedprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode)
                                Else
                                    devtype = nodetype
                                End If
                            Else
                                If nodetype = CTYPE_GROUP Then
                                    selectedgroupname = .Text
                                ElseIf nodetype = CTYPE_PROTOCOL Then
                                    selectedprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode)
                                Else
                                    devtype = nodetype
                                End If
                                If parentType = CTYPE_COMPANY Then
                                    selectedvendorname = .Parent.Text
                                ElseIf parentType = CTYPE_GROUP Then
                                    selectedgroupname = .Parent.Text
                                ElseIf parentType = CTYPE_PROTOCOL Then
                                    selectedprotocolid = GetProtocolIdForTreeNode(tree.SelectedNode.Parent)
                                End If
                            End If
                        End If
                    End With

                    ' allnodecount is the full catalogue size, shown next to the filtered count.
                    allnodecount = catcoll.Count
                    For Each item In catcoll
                        catnode = item.Node
                        ' Each item passes the filters in turn, and excludenode carries the result
                        ' from one filter to the next. Private nodes never pass.
                        excludenode = catnode.PrivateNode OrElse (Not catnode.Visible AndAlso Not showhidden)
                        If Not excludenode Then
                            ' A protocol filter keeps nodes that support or require the protocol
                            ' id, compared without regard to case.
                            If selectedprotocolid <> "" Then
                                excludenode = True
                                For idx = 0 To catnode.SupportedProtocols.Count - 1
                                    If selectedprotocolid.Equals(catnode.SupportedProtocols(idx).Id, StringComparison.InvariantCultureIgnoreCase) Then
                                        excludenode = False
                                        Exit For
                                    End If
                                Next
                                If excludenode Then
                                    For idx = 0 To catnode.RequiredProtocols.Count - 1
                                        If selectedprotocolid.Equals(catnode.RequiredProtocols(idx).Id, StringComparison.InvariantCultureIgnoreCase) Then
                                            excludenode = False
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        If Not excludenode Then
                            excludenode = True
                            ' Vendor names are compared ignoring case; group names are compared
                            ' exactly.
                            If selectedvendorname = "" OrElse String.Compare(selectedvendorname, catnode.Vendor, True) = 0 Then
                                If selectedgroupname = "" OrElse selectedgroupname = catnode.Group Then
                                    idx = -1
                                    ' The same kind rules as in the trees: requiring and
                                    ' supporting makes a gateway, requiring only makes a device,
                                    ' supporting only makes a driver.
                                    If catnode.RequiredProtocols.Count > 0 Then
                                        If catnode.SupportedProtocols.Count > 0 Then
                                            idx = CTYPE_GATEWAY
                                        Else
                                            idx = CTYPE_DEVICE
                                        End If
                                    Else
                                        If catnode.SupportedProtocols.Count > 0 Then
                                            idx = CTYPE_INTERFACE
                                        End If
                                    End If
                                    If devtype >= 0 And idx >= 0 Then
                                        If idx = devtype Then
                                            excludenode = False
                                        End If
                                    Else
                                        excludenode = False
                                    End If
                                End If
                            End If
                        End If

                        ' The add-device dialogs always filter for compatibility; the catalogue
                        ' does so only with the option on. Example: a project node supporting P1
                        ' and P2 keeps a node requiring P2 and drops a node requiring only P3.
                        ' With no project node selected, only nodes that require no protocol are
                        ' kept.
                        If Not excludenode Then
                            If (m_Mode = enumCtrlMode.AddDevice OrElse _
                                m_Mode = enumCtrlMode.AddDeviceTopologyScan) OrElse _
                                showonlycompatible Then

                                If Not protocols Is Nothing Then
                                    excludenode = True

                                    'If one of the project node's supported protocols is
                                    'required by the searched node then display it.
                                    For Each prot1 In protocols
                                        For Each prot2 In catnode.RequiredProtocols
                                            If prot1.Id = prot2.Id Then
                                                excludenode = False
                                                Exit For
                                            End If
                                        Next
                                        If Not excludenode Then Exit For
                                    Next
                                Else
                                    excludenode = catnode.RequiredProtocols.Count <> 0
                                End If
                            End If
                        End If

                        If Not excludenode Then
                            coll.Add(item)
                        End If
                    Next
                End If
            End SyncLock
            ' The list is filled outside the lock, from the new local collection.
            Me.ctrlDeviceList.SetDeviceList(coll)
            SetTreeInfo(tree, coll.Count, allnodecount)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Finds the protocol id behind a protocol tree node. Names need not be unique, so the node's
    ''' position among same-named siblings, counting from 1, picks the entry at the same position
    ''' among same-named entries of m_ColProt. Example: for the second of two sibling nodes named
    ''' "Bus", the id of the second "Bus" entry is returned. If nothing matches it returns an empty
    ''' string, which UpdateNode treats as no protocol filter.
    ''' </summary>
    Private Function GetProtocolIdForTreeNode(ByVal protNode As TreeNode) As String
        Dim protocolNodes As Integer = 0
        For Each node As TreeNode In protNode.Parent.Nodes
            If node.Text = protNode.Text Then
                protocolNodes = protocolNodes + 1
                If node Is protNode Then Exit For
            End If
        Next

        For i As Integer = 1 To m_ColProt.Count
            If CStr(m_ColProt.Item(i, Nothing)) = protNode.Text Then
                protocolNodes = protocolNodes - 1
                If protocolNodes = 0 Then
                    Return m_ColProt.Key(i)
                End If
            End If
        Next

        Return ""
    End Function

#End Region

#Region "Overrides PWUtil5.ctrlPWBase"

    ''' <summary>
    ''' In the dialog modes, Enter and Escape on the parent form trigger OK and Cancel.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            If m_Mode <> enumCtrlMode.Catalogue Then
                Me.ParentForm.AcceptButton = Me.btOk
                Me.ParentForm.CancelButton = Me.btCancel
            End If

            'Will loose focus to one of the tabs if not setting focus.
            Me.ctrlDeviceList.Select()
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Runs only if the base agrees to unload. It saves the settings, removes the node and kernel
    ''' handlers, and in Catalogue mode clears the shared catalogue reference. Removing a handler
    ''' that was never added has no effect, so the node loop runs in every mode. Returns whether
    ''' unloading went ahead.
    ''' </summary>
    Protected Overrides Function OnUnload() As Boolean
        Dim retval As Boolean = False
        Dim catItem As clsCatalogueItem
        Try
            PWDebug.TraceIn()
            If MyBase.OnUnload Then
                SaveSettings()
                SyncLock m_LockObject
                    If Not m_CatList Is Nothing Then
                        For Each catItem In m_CatList
                            RemoveHandler catItem.Node.SetVisibleEvent, AddressOf CatalogueNode_OnVisible
                        Next
                    End If
                End SyncLock
                m_Source = Nothing
                If m_Mode = enumCtrlMode.Catalogue Then
                    m_LoadedDeviceCatalog = Nothing
                End If
                RemoveHandler m_PWBO.Action.ScanDeviceCatalogueEvent, AddressOf Action_ScanDeviceCatalogue
                RemoveHandler m_PWBO.SetSelectedCatalogueNodeEvent, AddressOf Kernel_OnSelectCatalogueNode
                RemoveHandler m_PWBO.SetSelectedProjectNodeEvent, AddressOf Kernel_SetSelectedProjectNodeEvent
                retval = True
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return retval
    End Function

    ''' <summary>
    ''' Applies the new language, reloads the texts and rebuilds the trees. On every call after the
    ''' first, the device list is replaced by a new instance that is wired and set up like the first
    ''' one, then refilled from the active tree.
    ''' </summary>
    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()
            MyBase.OnLanguage()
            ' The base Language is handed to the main language before SetLanguage reads strings
            ' from it, so the texts come in the new language.
            m_Source.MainLanguage.SetLanguageLcid(MyBase.Language, False)
            SetLanguage()
            If m_CurrentLCID <> 0 Then
                'Should check the complete UC should be exchanged
                'But this could lead to complete different flickering behavior than realy needed.
                pnlList.SuspendLayout()

                ' The old list is removed from pnlList and disposed before its replacement is
                ' added to the same panel, with layout suspended in between.
                pnlList.Controls.Remove(ctrlDeviceList)
                ctrlDeviceList.Dispose()
                ctrlDeviceList = New NORMERA.ctrlDeviceList()
                With ctrlDeviceList
                    .Dock = DockStyle.Fill
                    AddHandler .ItemSelected, AddressOf ctrlDeviceList_ItemSelected
                    AddHandler .ItemDblClicked, AddressOf ctrlDeviceList_ItemDblClicked
                    AddHandler .ItemCheckedChanged, AddressOf ctrlDeviceList_ItemCheckedChanged
                    AddHandler .ItemShowContextMenu, AddressOf ctrlDeviceList_ItemShowContextMenu
                    .SetMode(m_Mode, m_UserFlags(3))
                    .SetLanguage(m_Language)
                    pnlList.Controls.Add(ctrlDeviceList)
                End With
                pnlList.ResumeLayout()

                ' The new list starts empty, so it is filled from the active tree's selection.
                UpdateNode(GetActivatedTree)
            End If
            m_CurrentLCID = Me.Language
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the tree state loaded by LoadSettings once, on the first visibility change of the
    ''' parent. m_TrewViewWidthInit prevents it from running again.
    ''' </summary>
    Protected Overrides Sub OnParentVisibleChanged(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            MyBase.OnParentVisibleChanged(e)
            If m_TrewViewWidthInit Then
                m_TrewViewWidthInit = False
                UpdateTreeView()
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One fixed identifier per mode; Catalogue and any mode not listed share the last one.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_Id() As String
        Get
            Select Case m_Mode
                Case enumCtrlMode.AddDevice
                    Return "{2B9452B1-1C0B-4836-8E30-DA78F9175F59}"
                Case enumCtrlMode.AddDeviceTopologyScan
                    Return "{1BD0A45A-5983-4c56-B1A8-74795FA37088}"
                Case enumCtrlMode.CatalogueAdmin
                    Return "{4EFCDD6B-1DF9-4EE6-8040-BD733F7CA97A}"
                Case Else
                    Return "{BE1C0D03-51CB-4727-8CE7-3ABE197A13A2}"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Set by SetLanguage from the name of the source add-in.
    ''' </summary>
    Public Overrides ReadOnly Property IQuaneVelInfomation_Name() As String
        Get
            Return m_NameStr
        End Get
    End Property

#End Region

#Region "Kernel Events"

    ''' <summary>
    ''' The kernel's catalogue scan event may be raised off the UI thread. BeginInvoke posts a
    ''' forced reload to the control's thread and returns at once.
    ''' </summary>
    Private Sub Action_ScanDeviceCatalogue(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs)
        Try
            PWDebug.TraceIn()
            Me.BeginInvoke(New Action(Of Boolean)(AddressOf RefreshCatalogue), True)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "ctrlPWBase"

    ''' <summary>
    ''' Sets up the control once the base has initialised: resolves the add-in, the kernel and the
    ''' settings path, computes the privilege flags and picks the mode. It then loads settings,
    ''' hooks kernel events, shows the parts each mode needs and builds the catalogue. Order
    ''' matters: LoadSettings needs m_Section and m_Mode, and SetLanguage needs m_Language.
    ''' SetSelectedProjectNode runs before the first rebuild in SetLanguage, so the compatibility
    ''' filter already has the project node's protocols.
    ''' </summary>
    Protected Overrides Function OnInitialized() As Boolean
        Dim retval As Boolean = False
        Dim CurrentTypInfo As String
        Try
            PWDebug.TraceIn()
            If MyBase.OnInitialized Then
                CurrentTypInfo = ""
                If TypeOf UiTypInfo Is String Then
                    CurrentTypInfo = UiTypInfo
                End If
                ' Source is cast to clsAddin; m_PWBO and m_Section come from its UI kernel.
                m_Source = CType(Source, clsAddin)
                m_PWBO = m_Source.PWPOUiKernel.QuaneVelKernel
                m_Section = m_Source.PWPOUiKernel.SystemInformation.CurrentUserRegistryPath

                m_UserFlags(0) = (m_PWBO.UserRole >= EnumUserPrivilege.EnumPrivilege_Viewer)
                m_UserFlags(1) = (m_PWBO.UserRole >= EnumUserPrivilege.EnumPrivilege_Operator)
                m_UserFlags(2) = (m_PWBO.UserRole >= EnumUserPrivilege.EnumPrivilege_Maintainer)
                m_UserFlags(3) = (m_PWBO.UserRole >= EnumUserPrivilege.EnumPrivilege_Engineer)
                m_UserFlags(4) = (m_PWBO.UserRole >= EnumUserPrivilege.EnumPrivilege_Fitter)
                ' Any UiTypInfo other than the three markers, including none, gives the browsing
                ' catalogue, which registers itself in m_LoadedDeviceCatalog.
                Select Case CurrentTypInfo
                    Case "####ADDDEVICE####"
                        m_Mode = enumCtrlMode.AddDevice
                    Case "####ADDDEVICETOPOLOGYSCAN####"
                        m_Mode = enumCtrlMode.AddDeviceTopologyScan
                    Case "####CATALOGUEADMIN####"
                        m_Mode = enumCtrlMode.CatalogueAdmin
                    Case Else
                        m_Mode = enumCtrlMode.Catalogue
                        m_LoadedDeviceCatalog = Me
                End Select

                ' The list receives the mode and the engineer flag before LoadSettings restores
                ' its layout.
                ctrlDeviceList.SetMode(m_Mode, m_UserFlags(3))

                LoadSettings()
                m_Language = New PWUtil5.clsControlLanguageHelper(m_Source.MainLanguage, Me, ToolTip)

                AddHandler CType(m_PWBO, IQuaneVelAction).ScanDeviceCatalogueEvent, AddressOf Action_ScanDeviceCatalogue
                AddHandler m_PWBO.SetSelectedCatalogueNodeEvent, AddressOf Kernel_OnSelectCatalogueNode
                AddHandler m_PWBO.SetSelectedProjectNodeEvent, AddressOf Kernel_SetSelectedProjectNodeEvent
                ' Visibility by mode: the only-compatible option appears only in the catalogue, OK
                ' and Cancel only in the dialogs, the check buttons only in the admin dialog, and
                ' the description panel only in the add-device dialogs.
                chkOnlyCompatibleDevices.Visible = m_Mode = enumCtrlMode.Catalogue
                pnlShowHidden.Visible = m_UserFlags(4) 'Service or better
                pnlButtons.Visible = m_Mode <> enumCtrlMode.Catalogue
                lblModule.Visible = m_Mode <> enumCtrlMode.CatalogueAdmin
                lblDesc.Visible = m_Mode <> enumCtrlMode.CatalogueAdmin
                btCheck.Visible = m_Mode = enumCtrlMode.CatalogueAdmin
                btUncheck.Visible = m_Mode = enumCtrlMode.CatalogueAdmin
                btCheckAll.Visible = m_Mode = enumCtrlMode.CatalogueAdmin
                btUncheckAll.Visible = m_Mode = enumCtrlMode.CatalogueAdmin
                pnlDesc.Visible = m_Mode = enumCtrlMode.AddDevice Or m_Mode = enumCtrlMode.AddDeviceTopologyScan
                pnlModule.Visible = m_Mode <> enumCtrlMode.Catalogue
                ' Height of the bottom area, depending on the mode.
                pnlModule.Height = IIf(m_Mode = enumCtrlMode.CatalogueAdmin, BOTTOMAREA_ADMIN_HEIGHT, BOTTOMAREA_NORMAL_HEIGHT)
                SetSelectedProjectNode()
                SetLanguage()

                retval = True
            End If

            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return retval
    End Function

#End Region

#Region "QuaneVel Events"

    ''' <summary>
    ''' When called from another thread, it posts itself to the UI thread with the same arguments.
    ''' It is ignored once the control is disposed or has no handle, because BeginInvoke requires a
    ''' handle.
    ''' </summary>
    Private Sub Kernel_SetSelectedProjectNodeEvent(ByVal sender As Object, ByVal e As QuaneVelEventActionProjectNodeArgs)
        Try
            PWDebug.TraceIn()
            If IsDisposed = False AndAlso IsHandleCreated Then
                If InvokeRequired Then
                    [BeginInvoke](New EventHandler(Of QuaneVelEventActionProjectNodeArgs)(AddressOf Kernel_SetSelectedProjectNodeEvent), sender, e)
                Else
                    SetSelectedProjectNode()
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Same thread handling as the project-node event. A pending visibility change is rebuilt
    ''' first, then the list shows the kernel's newly selected node without sending it back through
    ''' ctrlDeviceList_ItemSelected.
    ''' </summary>
    Private Sub Kernel_OnSelectCatalogueNode(ByVal sender As Object, ByVal e As QuaneVelEventActionCatalogueNodeArgs)

        Try
            PWDebug.TraceIn()
            If IsDisposed = False AndAlso IsHandleCreated Then
                If InvokeRequired Then
                    [BeginInvoke](New EventHandler(Of QuaneVelEventActionCatalogueNodeArgs)(AddressOf Kernel_OnSelectCatalogueNode), sender, e)
                Else
                    ' m_bDirty is set by CatalogueNode_OnVisible; the rebuild runs here, on the UI
                    ' thread.
                    If m_bDirty Then
                        RefreshCatalogue(False)
                    End If
                    m_BlockSelectedNode = True
                    Me.ctrlDeviceList.SelectedItem = m_PWBO.SelectedCatalogueNode
                    m_BlockSelectedNode = False
                End If
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only marks the trees as stale; the rebuild waits for the next tree, tab or selection event.
    ''' It is attached to each node in Catalogue mode only.
    ''' </summary>
    Public Sub CatalogueNode_OnVisible(ByVal sender As Object, ByVal e As QuaneVelEventActionBaseArgs)
        Try
            PWDebug.TraceIn()
            m_bDirty = True
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "ctrlDeviceList Events"
    'Called on change from selected node in list
    Private Sub ctrlDeviceList_ItemSelected(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim selectedcatalogueNode As IQuaneVelCatalogueNode

        Try
            PWDebug.TraceIn()
            selectedcatalogueNode = ctrlDeviceList.SelectedItem
            ' Only a selection made by the user in Catalogue mode is sent to the kernel, and only
            ' if it differs from the kernel's current node.
            If Not m_BlockSelectedNode Then
                Select Case m_Mode
                    Case enumCtrlMode.Catalogue
                        If m_PWBO.SelectedCatalogueNode IsNot selectedcatalogueNode Then
                            m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), selectedcatalogueNode, Nothing, Nothing)
                        End If
                End Select
            End If
            ' The module label is hidden in the admin dialog. Elsewhere it shows the selected
            ' node's description, or the "no devices" text when nothing is selected.
            If Me.lblModule.Visible Then
                If IsNothing(selectedcatalogueNode) Then
                    Me.lblModule.Text = m_NoDevicesStr
                Else
                    Me.lblModule.Text = selectedcatalogueNode.Description

                End If
            End If

            ' Single check and uncheck act on the selected item, so they are disabled when there
            ' is none.
            btCheck.Enabled = Not IsNothing(selectedcatalogueNode)
            btUncheck.Enabled = Not IsNothing(selectedcatalogueNode)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
    ' Called on Doubleclick on selected node in list
    Private Sub ctrlDeviceList_ItemDblClicked(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            If Not ctrlDeviceList.SelectedItem Is Nothing Then
                ' A double-click confirms the add-device dialogs as OK would. In the catalogue it
                ' adds the node through AddNode, posted with BeginInvoke so that it runs after the
                ' click handling has finished.
                Select Case m_Mode
                    Case enumCtrlMode.AddDevice, enumCtrlMode.AddDeviceTopologyScan
                        Me.btOk_Click(sender, e)
                    Case enumCtrlMode.Catalogue
                        BeginInvoke(New Action(Of IQuaneVelCatalogueNode)(AddressOf AddNode), ctrlDeviceList.SelectedItem)
                End Select
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ' Called on change of check field from one node in list
    Private Sub ctrlDeviceList_ItemCheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' Read and reset by btOk_Click in admin mode.
        m_CatalogChanged = True
    End Sub

    ' Called on show context menue of node in list
    Private Sub ctrlDeviceList_ItemShowContextMenu(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim catalogueNode As IQuaneVelCatalogueNode
        Dim flag As Boolean
        Dim mnItem As System.Windows.Forms.MenuItem
        Dim popcontextmen As System.Windows.Forms.ContextMenu
        Dim projectNode As IQuaneVelProjectNode
        Dim descriptor As IQuaneVelControlInformation
        Dim retasyn As System.IAsyncResult
        Dim excnt As System.Exception
        Dim projectcatalogueNode As IQuaneVelCatalogueNode
        Dim requiredprotocolcnt As Integer
        Dim selectedrequiredprotocolcnt As Integer
        Dim ex As System.Exception


        Try
            PWDebug.TraceIn()


            ' The context menu appears only in the catalogue and only when an item is selected.
            ' Info is enabled when the node offers its info dialog, and Add follows the same
            ' compatibility rule as the list filter.
            If m_Mode = enumCtrlMode.Catalogue AndAlso Not ctrlDeviceList.SelectedItem Is Nothing Then
                catalogueNode = ctrlDeviceList.SelectedItem
                projectNode = m_PWBO.SelectedProjectNode

                popcontextmen = New System.Windows.Forms.ContextMenu
                flag = False
                descriptor = TryCast(catalogueNode, IQuaneVelControlInformation)
                If Not descriptor Is Nothing Then
                    ' Info is enabled only if the node returns a result for the DTMInfoDialog
                    ' query; an exception from the query leaves it disabled.
                    retasyn = descriptor.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType.DTMInfoDialog, "", Nothing, Nothing)
                    If Not retasyn Is Nothing Then
                        Try
                            flag = Not (descriptor.EndGetUserInterfaceInfo(retasyn) Is Nothing)
                        Catch excnt
                        End Try
                    End If
                End If

                mnItem = New System.Windows.Forms.MenuItem(Me.m_Language.GetString("mnModuleInfo", "&Info"), AddressOf mnModuleInfo_Click)
                mnItem.Enabled = flag
                popcontextmen.MenuItems.Add(mnItem)

                flag = m_UserFlags(3)

                ' Adding requires the engineer flag. Without a project node, only nodes that
                ' require no protocol can be added. With a project node, one required protocol
                ' must match a protocol supported by the project node's catalogue object. Example:
                ' required P2 against supported P1 and P2 enables Add. A project node without a
                ' catalogue object disables it.
                If flag Then
                    If projectNode Is Nothing Then
                        If catalogueNode.RequiredProtocols.Count > 0 Then
                            flag = False

                        End If
                    Else
                        projectcatalogueNode = projectNode.CatalogueObject
                        flag = False
                        If Not projectcatalogueNode Is Nothing Then
                            For requiredprotocolcnt = 0 To catalogueNode.RequiredProtocols.Count - 1
                                For selectedrequiredprotocolcnt = 0 To projectcatalogueNode.SupportedProtocols.Count - 1
                                    If catalogueNode.RequiredProtocols(requiredprotocolcnt).Id = projectcatalogueNode.SupportedProtocols(selectedrequiredprotocolcnt).Id Then
                                        flag = True
                                        Exit For
                                    End If
                                Next
                                If flag Then Exit For
                            Next
                        End If
                    End If
                End If
                mnItem = New System.Windows.Forms.MenuItem(Me.m_Language.GetString("mnModuleAdd", "&Hinzufügen"), AddressOf mnModuleAdd_Click)
                mnItem.Enabled = flag
                popcontextmen.MenuItems.Add(mnItem)

                ' Shown at the mouse position relative to the list.
                popcontextmen.Show(ctrlDeviceList, e.Location)
            End If
            PWDebug.TraceOut()
        Catch ex
            PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

#Region "Tree view Events"

    ''' <summary>
    ''' Shared by all four trees: it rebuilds first if visibility has changed, then filters the list
    ''' for the tree that raised the event.
    ''' </summary>
    Private Sub Tree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles treeCompany.AfterSelect, treeGroup.AfterSelect, treeTyp.AfterSelect, treeProtocoll.AfterSelect
        Try
            PWDebug.TraceIn()
            If m_bDirty Then
                RefreshCatalogue(False)
            End If
            UpdateNode(CType(sender, TreeView))
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the node under the pointer on any mouse button, so a right-click also moves the
    ''' selection and refreshes the list through AfterSelect.
    ''' </summary>
    Private Sub TreeMouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles treeCompany.MouseDown, treeGroup.MouseDown, treeTyp.MouseDown, treeProtocoll.MouseDown
        Dim tree As TreeView = CType(sender, TreeView)
        Dim node As TreeNode = tree.GetNodeAt(New Point(e.X, e.Y))

        If node IsNot Nothing Then
            tree.SelectedNode = node
        End If
    End Sub

#End Region

#Region "Width Handler"

    ''' <summary>
    ''' Shared by the splitter button and the title bar button.
    ''' </summary>
    Private Sub ShowTreeView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btShowTreeView.Click, TitleBar1.ButtonClick
        m_TreeViewVisible = Not m_TreeViewVisible
        UpdateTreeView()
    End Sub

    ''' <summary>
    ''' True until OnParentVisibleChanged has applied the tree state once.
    ''' </summary>
    Private m_TrewViewWidthInit As Boolean = True
    ''' <summary>
    ''' Shows or hides the tree panel. While the tree is hidden, m_TreeViewWidth holds the width to
    ''' restore. It is set to 0 once applied, so a later hide stores the width the panel has at that
    ''' time. Example: hiding a panel 250 wide stores 250 and sets the width to 0; showing it again
    ''' restores 250.
    ''' </summary>
    Private Sub UpdateTreeView()
        splitVertical.Enabled = m_TreeViewVisible
        If m_TreeViewVisible Then
            If (m_TreeViewWidth > 0) Then
                pnlLeft.Width = m_TreeViewWidth
                m_TreeViewWidth = 0
            End If
            pnlTree.Visible = True
        Else
            If (m_TreeViewWidth = 0) Then
                m_TreeViewWidth = pnlLeft.Width
            End If
            pnlLeft.Width = 0
            pnlTree.Visible = False
        End If
        ' The title bar arrow and the button image follow the tree state.
        TitleBar1.ArrowButton = CType(CInt(IIf(m_TreeViewVisible, CType(3, Crownwood.DotNetMagic.Controls.ArrowButton), CType(4, Crownwood.DotNetMagic.Controls.ArrowButton))), Crownwood.DotNetMagic.Controls.ArrowButton)
        btShowTreeView.ImageIndex = CInt(IIf(m_TreeViewVisible, 0, 1))
    End Sub
#End Region

#Region "ctrlCatalogue Events"

    ''' <summary>
    ''' Opens the selected node's info dialog modally through AsyncActionHelper.
    ''' </summary>
    Private Sub mnModuleInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            AsyncActionHelper.ShowModalWindow(m_Source.PWPOUiKernel, ctrlDeviceList.SelectedItem, QuaneVelEnumUserinterfaceType.DTMInfoDialog, "", Nothing)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the same path as a double-click in the catalogue, but calls AddNode directly instead
    ''' of posting it.
    ''' </summary>
    Private Sub mnModuleAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()
            AddNode(ctrlDeviceList.SelectedItem)
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Compares first, so setting the box from LoadSettings does not rebuild. A real change
    ''' rebuilds all trees, because hidden nodes decide which tree nodes exist.
    ''' </summary>
    Private Sub chkShowHidden_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowHidden.CheckedChanged
        Try
            PWDebug.TraceIn()
            If m_ShowHidden <> chkShowHidden.Checked Then
                m_ShowHidden = chkShowHidden.Checked
                RefreshCatalogue(False)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A change only refilters the list; the trees do not depend on compatibility.
    ''' </summary>
    Private Sub chkOnlyCompatibleDevices_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOnlyCompatibleDevices.CheckedChanged
        Try
            PWDebug.TraceIn()
            If m_OnlyComatible <> chkOnlyCompatibleDevices.Checked Then
                m_OnlyComatible = chkOnlyCompatibleDevices.Checked
                UpdateNode(GetActivatedTree)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' In the add-device dialogs, the selected node is handed to the kernel as the result, even
    ''' when it is Nothing. In the admin dialog, if marks changed, each node whose mark differs from
    ''' its visibility is told to change it, and the browsing catalogue, if loaded, is rebuilt. The
    ''' window is unloaded in every mode.
    ''' </summary>
    Private Sub btOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOk.Click
        Dim nodlist As List(Of clsCatalogueItem)
        Select Case m_Mode
            Case enumCtrlMode.AddDevice, enumCtrlMode.AddDeviceTopologyScan
                m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), ctrlDeviceList.SelectedItem, Nothing, Nothing)
            Case enumCtrlMode.CatalogueAdmin
                If m_CatalogChanged Then
                    m_CatalogChanged = False
                    nodlist = Nothing
                    SyncLock m_LockObject
                        ' The list reference is taken under the lock and used outside it.
                        nodlist = m_CatList
                    End SyncLock
                    If Not nodlist Is Nothing Then
                        For Each cunit As clsCatalogueItem In nodlist
                            If cunit.Checked <> cunit.Node.Visible Then
                                cunit.Node.BeginSetVisible(clsGuid.GetGuid(False), cunit.Checked, Nothing, Nothing)
                            End If
                        Next

                        ' Rebuilds the trees of the open browsing catalogue from its own list,
                        ' without a forced reload.
                        If Not m_LoadedDeviceCatalog Is Nothing Then
                            m_LoadedDeviceCatalog.RefreshCatalogue(False)
                        End If
                    End If
                End If
        End Select
        [Wnd].BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Cancel sets the kernel's selected catalogue node to Nothing, then unloads the window.
    ''' </summary>
    Private Sub btCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCancel.Click
        m_PWBO.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)
        [Wnd].BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Shared by the four check buttons of the admin dialog. The marks change only in m_CatList
    ''' until OK writes them back to the nodes.
    ''' </summary>
    Private Sub btCheckUncheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btCheckAll.Click, btUncheck.Click, btUncheckAll.Click, btCheck.Click
        Dim checkValue As Boolean
        Dim checkall As Boolean
        Dim catnode As IQuaneVelCatalogueNode
        Dim nodlist As List(Of clsCatalogueItem)
        Try
            PWDebug.TraceIn()
            nodlist = m_CatList
            If Not nodlist Is Nothing Then
                ' checkValue holds the value to assign: True for btCheck and btCheckAll, False for
                ' the two remove buttons. checkall is True for the two "all" buttons.
                checkValue = (sender Is btCheck) Or (sender Is btCheckAll)
                ' Example: btUncheck gives checkValue False and checkall False, so only the
                ' selected item is unmarked; btCheckAll gives True and True.
                checkall = Not (sender Is btCheck) And Not (sender Is btUncheck)
                If checkall Then
                    For Each catItem As clsCatalogueItem In nodlist
                        catItem.Checked = checkValue
                    Next
                Else
                    catnode = ctrlDeviceList.SelectedItem
                    If Not catnode Is Nothing Then
                        For Each catItem As clsCatalogueItem In nodlist
                            ' The selected item is found by node Id.
                            If catItem.Node.Id = catnode.Id Then
                                catItem.Checked = checkValue
                                Exit For
                            End If
                        Next
                    End If

                End If

                'Refresh
                UpdateNode(GetActivatedTree)
                ' Set after the list is refreshed, so OK applies the new marks.
                m_CatalogChanged = True
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

    End Sub

#End Region

#Region "Tabpage Handler"

    ''' <summary>
    ''' Switching tabs shows the new tree's selection. A tree with no selection yet selects its
    ''' root, and that selection refills the list.
    ''' </summary>
    Private Sub tabSort_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabSort.Click
        Try
            PWDebug.TraceIn()
            If m_bDirty Then
                RefreshCatalogue(False)
            End If
            Dim currenttreeview As TreeView
            currenttreeview = GetActivatedTree()
            If IsNothing(currenttreeview.SelectedNode) Then
                SelectNode("")
            Else
                UpdateNode(currenttreeview)
            End If
            PWDebug.TraceOut()
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

End Class
