Imports PWID.Enumerations
Imports PWID.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' The device catalogue add-in in the started frame, on the kernel's catalogue of the stand-in DTMs.
''' </summary>
Public Class CatalogueTests
    Implements IClassFixture(Of FrameFixture)

    ''' <summary>
    ''' Id of the catalogue add-in; the Addin property looks it up in the frame each time it is
    ''' read.
    ''' </summary>
    Private Const CADDIN As String = "{4B288AF5-5C9F-4092-A5B5-69E46B101BB5}"
    Private ReadOnly m_F As FrameFixture
    Private ReadOnly m_K As IQuaneVelKernel

    ''' <summary>
    ''' xUnit creates a new instance for each test but shares the fixture, so the scan runs only
    ''' while the kernel's catalogue is still empty. Every test relies on catalogue nodes being
    ''' present.
    ''' </summary>
    Public Sub New(f As FrameFixture)
        m_F = f
        m_K = f.Main.QuaneVelKernel
        If m_K.Catalogue.Collection.Count = 0 Then m_K.Action.EndScanDeviceCatalogue(m_K.Action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), Nothing, Nothing))
    End Sub

    Private ReadOnly Property Addin As Object
        Get
            Return m_F.Main.GetAddin(CADDIN)
        End Get
    End Property

    ''' <summary>The catalogue control of the window with that id (the first catalogue window for "").</summary>
    Private Function Window(id As String, Optional typinfo As String = "") As Control
        ' The lambda returns Nothing until a matching window exists and has its content control,
        ' which the WaitFor calls in this file treat as not yet ready. A window still being built
        ' is therefore waited for instead of failing.
        Return m_F.WaitFor(Function() m_F.OnGui(Function()
                                                    ' Matching Source against the add-in keeps windows
                                                    ' of other add-ins out. typinfo "" selects normal
                                                    ' catalogue windows, and id "" takes the first one
                                                    ' found.
                                                    Dim w As IQuaneVelWindow = m_F.Main.WindowCollection.FirstOrDefault(Function(x) x.Source Is Addin AndAlso x.UiTypInfo = typinfo AndAlso (id = "" OrElse x.Id = id))
                                                    If w Is Nothing OrElse CType(w, Control).Controls.Count = 0 Then Return Nothing
                                                    Return CType(w, Control).Controls(0)
                                                End Function))
    End Function

    Private Function Grid(ctrl As Control) As DataGridView
        ' First throws if the gridData child holds no DataGridView.
        Return m_F.OnGui(Function() m_F.Child(ctrl, "gridData").Controls.OfType(Of DataGridView)().First())
    End Function

    ''' <summary>A gateway at the project's top, its channel selected in the kernel.</summary>
    Private Function NewChannel() As IQuaneVelProjectNode
        ' The first catalogue node that requires no protocol but supports at least one is added at
        ' the project's top. Its first child serves as the channel.
        Dim gw As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.First(Function(c) c.RequiredProtocols.Count = 0 AndAlso c.SupportedProtocols.Count > 0)
        Dim p As IQuaneVelProject = m_K.Project
        ' Children(0) expects the added node to have a child right away. Each test gets its own
        ' new channel, so its Children count starts from what that test adds.
        Dim channel As IQuaneVelProjectNode = p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), "", gw.Id, False, False, Nothing, Nothing))).Children(0)
        ' The channel is selected in the kernel, making it the node that a double-click, drop or
        ' paste adds under.
        m_K.EndSetSelectedProjectNode(m_K.BeginSetSelectedProjectNode(clsGuid.GetGuid(), channel, Nothing, Nothing))
        Return channel
    End Function

    ''' <summary>Selects the root of the vendor tab, whose list shows every visible node.</summary>
    Private Sub ShowAll(ctrl As Control)
        m_F.OnGui(Function()
                      Dim tree As TreeView = CType(m_F.Child(ctrl, "treeCompany"), TreeView)
                      ' Selecting a child first turns the root selection into a real change, so
                      ' the list refreshes even if the root was already selected. This needs a
                      ' root with at least one child.
                      tree.SelectedNode = tree.Nodes(0).Nodes(0)
                      tree.SelectedNode = tree.Nodes(0)
                      Return True
                  End Function)
    End Sub

    ''' <summary>Presses the mouse on the row of cat in the catalogue's list, then double-clicks it if dbl.</summary>
    Private Sub ClickRow(ctrl As Control, cat As IQuaneVelCatalogueNode, Optional dbl As Boolean = True)
        Dim dgv As DataGridView = Grid(ctrl)
        Dim w As IQuaneVelWindow = CType(ctrl.Parent, IQuaneVelWindow)
        ' The catalogue window is brought to the front before its list is driven.
        w.EndShow(w.BeginShow(clsGuid.GetGuid(), Nothing, Nothing))
        ShowAll(ctrl)
        m_F.OnGui(Function()
                      Dim list As Object = m_F.Child(ctrl, "ctrlDeviceList")
                      ' Late-bound assignment (Option Strict Off) on the device list; the grid's
                      ' current cell is read right after as the node's row.
                      list.SelectedItem = cat
                      Dim row As Integer = dgv.CurrentCell.RowIndex
                      ' Moves the current cell off the node's row (to row 1 if the node is on row
                      ' 0, otherwise to row 0), so the press below changes the selection again.
                      ' Example: node on row 3, current cell moves to row 0, the press hits row 3.
                      ' The grid needs at least two rows.
                      dgv.CurrentCell = dgv(1, If(row = 0, 1, 0))
                      ' Centre of the node's column-1 cell in grid client coordinates, which is
                      ' what MouseEventArgs expects.
                      Dim r As Drawing.Rectangle = dgv.GetCellDisplayRectangle(1, row, False)
                      Dim t As Type = GetType(Control)
                      ' OnMouseDown and OnDoubleClick are protected on Control, so they are
                      ' invoked by reflection with NonPublic and Instance. This raises the events
                      ' without moving the system pointer.
                      t.GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgv, New Object() {New MouseEventArgs(MouseButtons.Left, 1, r.X + r.Width \ 2, r.Y + r.Height \ 2, 0)})
                      If dbl Then t.GetMethod("OnDoubleClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dgv, New Object() {EventArgs.Empty})
                      Return True
                  End Function)
    End Sub

    <Fact>
    Public Sub BrowserListsCatalogueNodesUnderTheirTabs()
        Dim ctrl As Control = Window("")
        ' Only visible, non-private nodes are expected in the browser and in the list.
        Dim nodes = m_K.Catalogue.Collection.Where(Function(c) c.Visible AndAlso Not c.PrivateNode).ToList()
        ' Each tuple holds a tree's control name, its tab page text and the labels expected under
        ' the tree's first root. Types follow the protocol counts: none required gives "Treiber",
        ' required but none supported gives "Gerät", both give "Gateway".
        Dim expected = {Tuple.Create("treeCompany", "Hersteller", nodes.Select(Function(c) c.Vendor)),
            Tuple.Create("treeGroup", "Gruppe", nodes.Select(Function(c) c.Group)),
            Tuple.Create("treeTyp", "Typ", nodes.Select(Function(c) If(c.RequiredProtocols.Count = 0, "Treiber", If(c.SupportedProtocols.Count = 0, "Gerät", "Gateway")))),
            Tuple.Create("treeProtocoll", "Protokoll", nodes.SelectMany(Function(c) c.RequiredProtocols.Concat(c.SupportedProtocols)).Select(Function(p) p.Name))}
        ' Nothing is read until the vendor tree has been filled.
        m_F.WaitFor(Function() m_F.OnGui(Function() If(CType(m_F.Child(ctrl, "treeCompany"), TreeView).Nodes.Count > 0, ctrl, Nothing)))
        For Each e In expected
            Dim tree As TreeView = CType(m_F.Child(ctrl, e.Item1), TreeView)
            Assert.Equal(e.Item2, m_F.OnGui(Function() tree.Parent.Text))
            Dim listed As String() = m_F.OnGui(Function() tree.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
            ' Distinct and ordering on both sides compare sets of labels, so a vendor or protocol
            ' shared by several nodes appears once and order does not matter.
            Assert.Equal(e.Item3.Distinct().OrderBy(Function(s) s), listed.OrderBy(Function(s) s))
        Next
        ' The root of the vendor tab lists every visible node.
        ShowAll(ctrl)
        ' The root's list must have exactly one row per visible, non-private node.
        Assert.Equal(nodes.Count, m_F.OnGui(Function() Grid(ctrl).RowCount))
    End Sub

    <Fact>
    Public Sub DoubleClickAddsTheSelectedNodeToTheProject()
        Dim channel As IQuaneVelProjectNode = NewChannel()
        ' The last visible node whose first required protocol equals the channel's first supported
        ' protocol, so it fits under the channel.
        Dim dev As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.Last(Function(c) c.Visible AndAlso c.RequiredProtocols.Count > 0 AndAlso c.RequiredProtocols(0).Id = channel.CatalogueObject.SupportedProtocols(0).Id)
        Dim ctrl As Control = Window("")
        ClickRow(ctrl, dev)
        ' The press selects the node in the kernel; the double-click then adds it under the
        ' selected channel as its only child.
        Assert.Same(dev, m_F.WaitFor(Function() If(m_K.SelectedCatalogueNode Is dev, dev, Nothing)))
        Assert.NotNull(m_F.WaitFor(Function() If(channel.Children.Count = 1, channel, Nothing)))
        Assert.Equal(dev.Id, channel.Children(0).CatalogueObject.Id)
    End Sub

    <Fact>
    Public Sub DragLeavingTheBoxAddsTheDeviceWhereItIsDroppedAndADoubleClickThenAddsOne()
        Dim channel As IQuaneVelProjectNode = NewChannel()
        Dim dev As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.Last(Function(c) c.Visible AndAlso c.RequiredProtocols.Count > 0 AndAlso c.RequiredProtocols(0).Id = channel.CatalogueObject.SupportedProtocols(0).Id)
        ' The project view opened beside the catalogue, which then comes to the front.
        m_F.Main.EndShowWindow(m_F.Main.BeginShowWindow(clsGuid.GetGuid(), CType(m_F.Main.GetAddin("{5BF9A816-4768-474f-98AB-4A82DEDAFE7B}"), IQuaneVelDescriptor), QuaneVelEnumUserinterfaceType.PROJECTVIEW, "", Nothing, Nothing))
        Dim ctrl As Control = Window("")
        Dim w As IQuaneVelWindow = CType(ctrl.Parent, IQuaneVelWindow)
        w.EndShow(w.BeginShow(clsGuid.GetGuid(), Nothing, Nothing))
        ShowAll(ctrl)
        ' On the screen: the device's row in the list, the project view's tab and its gateway row.
        Dim p As Drawing.Point() = m_F.WaitFor(Function() m_F.OnGui(Function()
                                                 Dim list As Object = m_F.Child(ctrl, "ctrlDeviceList")
                                                 list.SelectedItem = dev
                                                 Dim dgv As DataGridView = Grid(ctrl)
                                                 Dim r As Drawing.Rectangle = dgv.GetCellDisplayRectangle(1, dgv.CurrentCell.RowIndex, False)
                                                 Dim view As Control = CType(m_F.Main.WindowCollection.First(Function(x) x.UiTyp = QuaneVelEnumUserinterfaceType.PROJECTVIEW), Control)
                                                 Dim tabs As TabControl = m_F.Main.Controls.OfType(Of TabControl)().Single()
                                                 Dim pv As Object = m_F.Child(view, "gridData")
                                                 ' The search covers rows 1 to Count-1 and skips row
                                                 ' 0; with 5 rows it checks 1 to 4. FirstOrDefault
                                                 ' yields 0 when no row matches, which is why 0 means
                                                 ' not found.
                                                 Dim row As Integer = Enumerable.Range(1, pv.Rows.Count - 1).FirstOrDefault(Function(i) CStr(pv(i, "NODEID")) = channel.Parents(0).Id)
                                                 If row = 0 Then Return Nothing
                                                 ' CellRect is a non-public method of the project
                                                 ' grid, reached by reflection. It gives the first
                                                 ' cell of that row.
                                                 Dim cell As Drawing.Rectangle = pv.GetType().GetMethod("CellRect", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pv, New Object() {row, 0})
                                                 Return {dgv.PointToScreen(New Drawing.Point(r.X + r.Width \ 2, r.Y + r.Height \ 2)), tabs.PointToScreen(tabs.GetTabRect(tabs.TabPages.IndexOf(CType(view.Parent, TabPage))).Location + New Drawing.Size(5, 5)),
                                                     CType(pv, Control).PointToScreen(cell.Location + New Drawing.Size(10, 5))}
                                             End Function))
        Dim xdo As Action(Of String) = Sub(args)
                                           ' xdotool moves the real system pointer, so this drag
                                           ' goes through the system's drag and drop. The tool
                                           ' runs without the shell, and each call waits up to 30
                                           ' seconds for it to exit.
                                           Using x As Process = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False})
                                               x.WaitForExit(30000)
                                           End Using
                                       End Sub
        ' The first move leaves the box around the press; over the tab the project view comes to the front.
        xdo(String.Format("mousemove {0} {1} mousedown 1 mousemove {2} {1} sleep 0.3 mousemove {3} {4} sleep 1.5 mousemove {5} {6} sleep 0.5 mousemove {7} {6} sleep 0.5 mouseup 1", p(0).X, p(0).Y, p(0).X + 20, p(1).X, p(1).Y, p(2).X, p(2).Y, p(2).X + 1))
        Assert.NotNull(m_F.WaitFor(Function() If(channel.Children.Count = 1, channel, Nothing)))
        Assert.Same(dev, channel.Children(0).CatalogueObject)
        ' Back in the catalogue a double-click on the same row adds one device.
        w.EndShow(w.BeginShow(clsGuid.GetGuid(), Nothing, Nothing))
        ' The channel is selected again so the double-click adds under it.
        m_K.EndSetSelectedProjectNode(m_K.BeginSetSelectedProjectNode(clsGuid.GetGuid(), channel, Nothing, Nothing))
        ' Two real clicks 80 ms apart on the device's row.
        xdo(String.Format("mousemove {0} {1} click --repeat 2 --delay 80 1", p(0).X, p(0).Y))
        m_F.WaitFor(Function() If(channel.Children.Count >= 2, channel, Nothing))
        ' After at least two children appear, the pause lets a surplus add show up before the
        ' exact count is asserted.
        Thread.Sleep(1500)
        Assert.Equal(2, channel.Children.Count)
        ' The pointer leaves the window, so the other tests' presses see no move of it.
        xdo("mousemove 1279 1023")
    End Sub

    <Fact>
    Public Sub LowRoleIsRefused()
        Dim channel As IQuaneVelProjectNode = NewChannel()
        Dim dev As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.First(Function(c) c.Visible AndAlso c.RequiredProtocols.Count > 0)
        ' The role is written straight into the kernel's private m_UserRole field. The Finally
        ' block restores Administrator so later tests sharing the fixture keep full rights.
        Dim role As Reflection.FieldInfo = m_K.GetType().GetField("m_UserRole", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        role.SetValue(m_K, QuaneVelEnumUserRole.Maintenance)
        Try
            ' A catalogue window opened for the low role adds nothing; the device menu's entry is disabled.
            Dim id As String = m_F.Main.EndShowWindow(m_F.Main.BeginShowWindow(clsGuid.GetGuid(), CType(Addin, IQuaneVelDescriptor), QuaneVelEnumUserinterfaceType.normal, "", Nothing, Nothing))
            ' Window(id) finds the newly opened window by its id rather than the first catalogue
            ' window.
            ClickRow(Window(id), dev)
            ' No add is expected, so there is no event to wait for; the fixed pause gives any add
            ' time to appear.
            Thread.Sleep(2000)
            Assert.Equal(0, channel.Children.Count)
            Dim k As IQuaneVelAddinKernel = CType(Addin, IQuaneVelAddinKernel)
            ' Only the first entry of the device menu for the channel is checked.
            Assert.False(k.EndGetMenu(k.BeginGetMenu(QuaneVelEnumMenuTyp.Device, channel, Nothing, Nothing))(0).Enabled)
            ' The first catalogue window comes to the front before the new one closes.
            Dim first As IQuaneVelWindow = CType(Window("").Parent, IQuaneVelWindow), own As IQuaneVelWindow = CType(Window(id).Parent, IQuaneVelWindow)
            first.EndShow(first.BeginShow(clsGuid.GetGuid(), Nothing, Nothing))
            own.EndUnload(own.BeginUnload(clsGuid.GetGuid(), Nothing, Nothing))
        Finally
            role.SetValue(m_K, QuaneVelEnumUserRole.Administrator)
        End Try
    End Sub

    <Fact>
    Public Sub AdminOkHidesAnUntickedNode()
        Dim cat As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.First(Function(c) c.Visible)
        Dim k As IQuaneVelAddinKernel = CType(Addin, IQuaneVelAddinKernel)
        ' StartApplication is begun here and ended only after Ok is pressed, so the admin window
        ' can be driven while the call is still running.
        Dim ar As IAsyncResult = k.BeginStartApplication(QuaneVelEnumUserinterfaceType.normal, "####CATALOGUEADMIN####", Nothing, Nothing)
        Dim ctrl As Control = Window("", "####CATALOGUEADMIN####")
        ' dbl False: only the press, which selects the row without adding anything.
        ClickRow(ctrl, cat, False)
        m_F.Click(ctrl, "btUncheck")
        m_F.Click(ctrl, "btOk")
        k.EndStartApplication(ar)
        ' Waits until the node has turned invisible.
        Assert.NotNull(m_F.WaitFor(Function() If(cat.Visible, Nothing, cat)))
        ' Makes the node visible again so other tests sharing the fixture still find it.
        cat.EndSetVisible(cat.BeginSetVisible(clsGuid.GetGuid(), True, Nothing, Nothing))
    End Sub

    <Fact>
    Public Sub ListSelectsIntoTheKernelAfterALanguageChange()
        Dim cat As IQuaneVelCatalogueNode = m_K.Catalogue.Collection.First(Function(c) c.Visible AndAlso Not c.PrivateNode)
        Dim ctrl As Control = Window("")
        Dim lang As IQuaneVelControl = CType(ctrl, IQuaneVelControl)
        ' A second change makes a new list: it still sends its selection to the kernel.
        For Each lcid As Integer In {1033, 1031}
            ' Each language change must report success.
            Assert.True(lang.EndSetLanguage(lang.BeginSetLanguage(lcid, Nothing, Nothing)))
        Next
        ' Clearing the kernel's selection first means the WaitFor below can only succeed through
        ' the list's own selection.
        m_K.EndSetSelectedCatalogueNode(m_K.BeginSetSelectedCatalogueNode(clsGuid.GetGuid(), Nothing, Nothing, Nothing))
        ClickRow(ctrl, cat, False)
        Assert.Same(cat, m_F.WaitFor(Function() If(m_K.SelectedCatalogueNode Is cat, cat, Nothing)))
    End Sub
End Class
