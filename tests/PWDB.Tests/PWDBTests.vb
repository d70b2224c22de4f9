Imports System.Collections.ObjectModel
Imports System.Threading
Imports Moq
Imports PWID.Enumerations
Imports PWID.EventArgs
Imports PWID.Interfaces
Imports PWID.Intern.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' PWDB as the kernel joins it (BeginInitialise, AddPersistentObject, SaveData, LoadData followed by
''' the action provider's StartAction, templates, PW4). Kernel, frame and device object are
''' stand-ins (Moq); the device rebuilds nodes from their stored data as the device object does.
''' </summary>
Public Class PWDBTests
    Implements IDisposable

    ''' <summary>
    ''' Id of the mocked device object; project nodes made by Add report it as their catalogue
    ''' entry's device object id.
    ''' </summary>
    Private Const DEV As String = "{D9E8F758-745C-4729-B2A4-27BB838FA48D}"
    ''' <summary>
    ''' A new directory per test instance under the temp path. It is both the data path and the
    ''' template path of the mocked system information, and Dispose deletes it.
    ''' </summary>
    Private ReadOnly m_Dir As String = IO.Path.Combine(IO.Path.GetTempPath(), "PWDBTests" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Messages As New List(Of String)
    ''' <summary>
    ''' Every progress value reported to the mocked progress window, in order; its count is what
    ''' m_CancelAfter is compared with.
    ''' </summary>
    Private ReadOnly m_Progress As New List(Of Single)
    ''' <summary>
    ''' Live lists that the mocked project and plant read on each call, so nodes added later are
    ''' still found by id.
    ''' </summary>
    Private ReadOnly m_Projects As New List(Of IQuaneVelProjectNode)
    Private ReadOnly m_Plants As New List(Of IQuaneVelPlantNode)
    ''' <summary>Nodes the device and the plant rebuilt on load: id, parent id, the stored item.</summary>
    Private ReadOnly m_Created As New List(Of Tuple(Of String, String, IQuaneVelPersistentDataItem))
    Private m_Role As QuaneVelEnumUserRole = QuaneVelEnumUserRole.Administrator
    ''' <summary>
    ''' -1 never equals a count, so progress is not cancelled unless a test sets a positive value.
    ''' </summary>
    Private m_CancelAfter As Integer = -1
    ''' <summary>
    ''' The path the mocked file dialog returns.
    ''' </summary>
    Private m_Dialog As String = ""
    Private m_Device As Mock(Of IQuaneVelDeviceInt)
    Private m_Db As PWDB.clsPWDB
    Private m_DbInt As IQuaneVelDatabaseInt
    Private m_P1 As IQuaneVelPersistentDataItem

    ''' <summary>
    ''' xUnit creates a new instance per test, so each test starts with its own database and
    ''' directory.
    ''' </summary>
    Public Sub New()
        IO.Directory.CreateDirectory(m_Dir)
        m_Db = New PWDB.clsPWDB()
        m_DbInt = m_Db
        Assert.True(m_DbInt.EndInitialise(m_DbInt.BeginInitialise(NewKernel(), Nothing, Nothing)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The data is reset before the directory holding its files is deleted.
        m_DbInt.EndResetData(m_DbInt.BeginResetData("", Nothing, Nothing))
        IO.Directory.Delete(m_Dir, True)
    End Sub

    ''' <summary>
    ''' Wraps value in an already completed async result, so the End call that receives it returns
    ''' at once.
    ''' </summary>
    Private Shared Function Done(Of T)(value As T) As IAsyncResult
        Dim ar As New AsyncResult(Of T)(Nothing, Nothing)
        ar.SetAsCompleted(value, True)
        Return ar
    End Function

    ''' <summary>
    ''' One mock implements T and IQuaneVelDescriptor, with Id and ObjectTyp set up on the added
    ''' interface.
    ''' </summary>
    Private Shared Function Node(Of T As Class)(id As String, typ As QuaneVelEnumObjectTyp) As Mock(Of T)
        Dim m As New Mock(Of T)
        m.As(Of IQuaneVelDescriptor)().Setup(Function(d) d.Id).Returns(id)
        m.As(Of IQuaneVelDescriptor)().Setup(Function(d) d.ObjectTyp).Returns(typ)
        Return m
    End Function

    Private Function NewKernel() As IQuaneVelKernel
        ' DefaultValue.Mock makes members that are not set up return mocks instead of Nothing, so
        ' chained calls do not fail.
        Dim sys As New Mock(Of IQuaneVelSystemInformation) With {.DefaultValue = DefaultValue.Mock}
        sys.Setup(Function(s) s.Path).Returns(m_Dir)
        sys.Setup(Function(s) s.TemplatePath).Returns(m_Dir)
        Dim wnd As New Mock(Of IQuaneVelWindow)
        Dim cts As New CancellationTokenSource()
        ' Each progress report is recorded. When the count reaches m_CancelAfter, the token is
        ' cancelled; m_CancelAfter = 3 cancels on the third report.
        wnd.Setup(Function(w) w.BeginProgress(It.IsAny(Of Single), It.IsAny(Of String), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Callback(Sub(p As Single, t As String, cb As AsyncCallback, st As Object)
                          m_Progress.Add(p)
                          If m_Progress.Count = m_CancelAfter Then cts.Cancel()
                      End Sub).Returns(Function() Done(True))
        ' The cancellation token is exposed through the window's second interface, and the lambda
        ' reads it on each call.
        wnd.As(Of IQuaneVelWindow1)().Setup(Function(w) w.ProgressCancellationToken).Returns(Function() cts.Token)
        Dim ui As New Mock(Of IQuaneVelUIKernel) With {.DefaultValue = DefaultValue.Mock}
        ui.Setup(Function(u) u.SystemInformation).Returns(sys.Object)
        ui.Setup(Function(u) u.Language).Returns(1031)
        ' Showing a progress window at once calls the listener with the mocked window, as if the
        ' window had opened.
        ui.Setup(Function(u) u.BeginShowProgressWindow(It.IsAny(Of String), It.IsAny(Of Object), It.IsAny(Of String), It.IsAny(Of EventHandler(Of QuaneVelEventWindowArgs)), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Returns(Function(g As String, s As Object, t As String, l As EventHandler(Of QuaneVelEventWindowArgs), cb As AsyncCallback, st As Object)
                         l(s, New QuaneVelEventWindowArgs(g, wnd.Object))
                         Return Done(True)
                     End Function)
        ' Each message box records its text and answers Ok.
        ui.Setup(Function(u) u.BeginShowMessageBox(It.IsAny(Of String), It.IsAny(Of IQuaneVelDescriptor), It.IsAny(Of String), It.IsAny(Of String), It.IsAny(Of QuaneVelEnumMessageTypes), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Callback(Sub(g As String, s As IQuaneVelDescriptor, text As String, c As String, b As QuaneVelEnumMessageTypes, cb As AsyncCallback, st As Object) m_Messages.Add(text)) _
            .Returns(Function() Done(QuaneVelEnumMessageReturn.Ok))
        ' The file dialogs: the person picks m_Dialog.
        ui.Setup(Function(u) u.GUIThreadInvoker.Invoke(It.IsAny(Of [Delegate]), It.IsAny(Of Object()))).Returns(Function() m_Dialog)

        m_Device = Node(Of IQuaneVelDeviceInt)(DEV, QuaneVelEnumObjectTyp.Device)
        ' A rebuilt project node is a new mock named after the item's Name. It is recorded with
        ' its parent's id (empty at the top) and the stored item.
        m_Device.Setup(Function(d) d.BeginCreateNodeFromBlob(It.IsAny(Of IQuaneVelProjectNode), It.IsAny(Of IQuaneVelPersistentDataItem), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Returns(Function(p As IQuaneVelProjectNode, data As IQuaneVelPersistentDataItem, cb As AsyncCallback, st As Object)
                         Dim n = Node(Of IQuaneVelProjectNode)(data.Name, QuaneVelEnumObjectTyp.Project).Object
                         m_Projects.Add(n)
                         m_Created.Add(Tuple.Create(data.Name, If(p Is Nothing, "", DirectCast(p, IQuaneVelDescriptor).Id), data))
                         Return Done(n)
                     End Function)
        m_Device.Setup(Function(d) d.EndCreateNodeFromBlob(It.IsAny(Of IAsyncResult))).Returns(Function(ar As IAsyncResult) CType(ar, AsyncResult(Of IQuaneVelProjectNode)).EndInvoke())
        ' A PW4 import copies the raw data string into the item's Value when an item is given.
        m_Device.Setup(Function(d) d.BeginCreatePersistentObjectFromPW4Data(It.IsAny(Of IQuaneVelPersistentDataItem), It.IsAny(Of String), It.IsAny(Of String), It.IsAny(Of String), It.IsAny(Of String), It.IsAny(Of ReadOnlyCollection(Of String)), It.IsAny(Of String), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Returns(Function(item As IQuaneVelPersistentDataItem, id As String, pid As String, pdtm As String, ch As String, children As ReadOnlyCollection(Of String), data As String, cb As AsyncCallback, st As Object)
                         If item IsNot Nothing Then item.Value = data
                         Return Done(True)
                     End Function)
        m_Device.Setup(Function(d) d.EndCreatePersistentObjectFromPW4Data(It.IsAny(Of IAsyncResult))).Returns(True)

        Dim project As New Mock(Of IQuaneVelProject)
        ' The lambda is evaluated on each call, so the current list content is returned.
        project.Setup(Function(p) p.Collection).Returns(Function() m_Projects.AsReadOnly())
        project.Setup(Function(p) p.GetProjectNode(It.IsAny(Of String))).Returns(Function(id As String) m_Projects.Find(Function(n) DirectCast(n, IQuaneVelDescriptor).Id = id))
        Dim plant As New Mock(Of IQuaneVelPlant)
        plant.Setup(Function(p) p.Collection).Returns(Function() m_Plants.AsReadOnly())
        plant.Setup(Function(p) p.GetPlantNode(It.IsAny(Of String))).Returns(Function(id As String) m_Plants.Find(Function(n) DirectCast(n, IQuaneVelDescriptor).Id = id))

        Dim kernel As New Mock(Of IQuaneVelKernel) With {.DefaultValue = DefaultValue.Mock}
        kernel.Setup(Function(k) k.UserInterface).Returns(ui.Object)
        kernel.Setup(Function(k) k.UserRole).Returns(Function() m_Role)
        kernel.Setup(Function(k) k.Project).Returns(project.Object)
        kernel.Setup(Function(k) k.Plant).Returns(plant.Object)
        Dim kint = kernel.As(Of IQuaneVelKernelInt)()
        ' The kernel knows exactly one device object, the mocked one.
        kint.Setup(Function(k) k.DeviceObjectCollection).Returns(New List(Of IQuaneVelDeviceInt) From {m_Device.Object}.AsReadOnly())
        ' Plant nodes are rebuilt by the kernel, not the device, and recorded in the same list.
        kint.Setup(Function(k) k.BeginCreatePlantNodeFromBlob(It.IsAny(Of IQuaneVelPlantNode), It.IsAny(Of IQuaneVelPersistentDataItem), It.IsAny(Of AsyncCallback), It.IsAny(Of Object))) _
            .Returns(Function(p As IQuaneVelPlantNode, data As IQuaneVelPersistentDataItem, cb As AsyncCallback, st As Object)
                         Dim n = Node(Of IQuaneVelPlantNode)(data.Name, QuaneVelEnumObjectTyp.Plant).Object
                         m_Plants.Add(n)
                         m_Created.Add(Tuple.Create(data.Name, If(p Is Nothing, "", DirectCast(p, IQuaneVelDescriptor).Id), data))
                         Return Done(n)
                     End Function)
        kint.Setup(Function(k) k.EndCreatePlantNodeFromBlob(It.IsAny(Of IAsyncResult))).Returns(Function(ar As IAsyncResult) CType(ar, AsyncResult(Of IQuaneVelPlantNode)).EndInvoke())
        Return kernel.Object
    End Function

    ''' <summary>
    ''' Registers a node with the database under parent and returns its data item. Plant nodes get
    ''' their Parent set; project nodes report DEV as their device object id. Both go into the live
    ''' lists so id lookups find them.
    ''' </summary>
    Private Function Add(id As String, typ As QuaneVelEnumObjectTyp, parent As IQuaneVelDescriptor) As IQuaneVelPersistentDataItem
        Dim n As IQuaneVelDescriptor
        If typ = QuaneVelEnumObjectTyp.Plant Then
            Dim p = Node(Of IQuaneVelPlantNode)(id, typ)
            If parent IsNot Nothing Then p.Setup(Function(x) x.Parent).Returns(DirectCast(parent, IQuaneVelPlantNode))
            m_Plants.Add(p.Object)
            n = p.Object
        Else
            Dim p = Node(Of IQuaneVelProjectNode)(id, typ)
            p.Setup(Function(x) x.CatalogueObject.DeviceObject.Id).Returns(DEV)
            m_Projects.Add(p.Object)
            n = p.Object
        End If
        Return m_DbInt.EndAddPersistentObject(m_DbInt.BeginAddPersistentObject(n, parent, Nothing, Nothing))
    End Function

    ''' <summary>The device, two project nodes with data and a setting each, and a plant node.</summary>
    Private Sub MakeProject(caption As String)
        ' The device object is stored first, at the top, so P1 can be stored under it.
        Dim dev = m_DbInt.EndAddPersistentObject(m_DbInt.BeginAddPersistentObject(m_Device.Object, Nothing, Nothing))
        dev.Value = "device data"
        m_P1 = Add("P1", QuaneVelEnumObjectTyp.Project, m_Device.Object)
        m_P1.Value = "blob P1"
        m_P1.AddItem("Caption", caption)
        ' m_Projects(0) is P1, so P2 is stored under P1.
        Dim p2 = Add("P2", QuaneVelEnumObjectTyp.Project, DirectCast(m_Projects(0), IQuaneVelDescriptor))
        p2.Value = 42
        p2.AddItem("Icon", New Byte() {1, 2, 3})
        Dim a1 = Add("A1", QuaneVelEnumObjectTyp.Plant, Nothing)
        a1.Value = "Halle 1"
    End Sub

    Private Function Save(name As String) As Boolean
        Return m_DbInt.EndSaveData(m_DbInt.BeginSaveData(name, Nothing, Nothing))
    End Function

    ''' <summary>New project, then open name as the kernel does: LoadData/LoadTemplate, then StartAction.</summary>
    Private Function Open(name As String, Optional template As Boolean = False) As Boolean
        ' Resetting and clearing the lists means m_Created holds only the nodes rebuilt by this
        ' open.
        m_DbInt.EndResetData(m_DbInt.BeginResetData("", Nothing, Nothing))
        m_Projects.Clear() : m_Plants.Clear() : m_Created.Clear()
        If template Then
            Assert.True(m_DbInt.EndLoadTemplate(m_DbInt.BeginLoadTemplate(name, Nothing, Nothing)))
        Else
            Assert.True(m_DbInt.EndLoadData(m_DbInt.BeginLoadData(name, Nothing, Nothing)))
        End If
        Dim ap = DirectCast(m_Db, IQuaneVelAsyncActionProvider)
        ' StartAction is called last, after the load.
        Return ap.EndStartAction(ap.BeginStartAction(Nothing, Nothing))
    End Function

    Private Sub AssertProject(caption As String)
        ' Expected order is P1, P2, A1. P1 comes with no parent id even though it was stored under
        ' the device, P2 comes under P1, and A1 is a plant at the top.
        Assert.Equal({"P1", "P2", "A1"}, m_Created.Select(Function(c) c.Item1).ToArray())
        Assert.Equal({"", "P1", ""}, m_Created.Select(Function(c) c.Item2).ToArray())
        Assert.Equal("blob P1", m_Created(0).Item3.Value)
        Assert.Equal(caption, m_Created(0).Item3.GetItem("Caption").Value)
        Assert.Equal(42, m_Created(1).Item3.Value)
        Assert.Equal(New Byte() {1, 2, 3}, DirectCast(m_Created(1).Item3.GetItem("Icon").Value, Byte()))
        Assert.Equal("Halle 1", m_Created(2).Item3.Value)
    End Sub

    <Fact>
    Public Sub SavedPW5OpensWithSameNodesAndData()
        Dim f = IO.Path.Combine(m_Dir, "anlage.PW5")
        MakeProject("Pumpe")
        Assert.True(Save(f))
        Assert.True(IO.File.Exists(f))
        ' Saving must report progress at least once.
        Assert.True(m_Progress.Count > 0)
        Assert.True(Open(f))
        AssertProject("Pumpe")
    End Sub

    <Fact>
    Public Sub CancelledSaveKeepsTheOldFile()
        Dim f = IO.Path.Combine(m_Dir, "anlage.PW5")
        MakeProject("alt")
        Assert.True(Save(f))
        m_P1.GetItem("Caption").Value = "neu"
        m_Progress.Clear()
        ' The third progress report, during the second save, cancels it. That save must fail and
        ' the file must still open with "alt".
        m_CancelAfter = 3
        Assert.False(Save(f))
        m_CancelAfter = -1
        Assert.True(Open(f))
        AssertProject("alt")
    End Sub

    <Fact>
    Public Sub LowRoleMayNotOverwrite()
        Dim f = IO.Path.Combine(m_Dir, "anlage.PW5")
        MakeProject("Pumpe")
        Assert.True(Save(f))
        Dim before = IO.File.ReadAllBytes(f)
        m_Role = QuaneVelEnumUserRole.Maintenance
        m_Dialog = f
        ' An empty name takes the path from the dialog, which returns the existing file. With the
        ' Maintenance role both saves must fail with one message each, and the file's bytes must
        ' not change.
        Assert.False(Save(""))
        Assert.False(m_DbInt.EndSaveTemplate(m_DbInt.BeginSaveTemplate(f, Nothing, Nothing)))
        Assert.Equal(2, m_Messages.Count)
        Assert.Contains("überschreiben", m_Messages(0))
        Assert.Equal(before, IO.File.ReadAllBytes(f))
    End Sub

    <Fact>
    Public Sub TemplateRoundTrip()
        Dim f = IO.Path.Combine(m_Dir, "vorlage.TP5")
        MakeProject("Vorlage")
        Assert.True(m_DbInt.EndSaveTemplate(m_DbInt.BeginSaveTemplate(f, Nothing, Nothing)))
        Assert.True(Open(f, True))
        AssertProject("Vorlage")
    End Sub

    <Fact>
    Public Sub PlantChildBeforeItsParentOpens()
        Dim f = IO.Path.Combine(m_Dir, "anlage.PW5")
        Add("A1", QuaneVelEnumObjectTyp.Plant, Nothing)
        Add("A2", QuaneVelEnumObjectTyp.Plant, DirectCast(m_Plants(0), IQuaneVelDescriptor))
        ' Reversing the live plant list puts A2 before its parent A1, yet the open must still
        ' rebuild A1 first.
        m_Plants.Reverse()
        Assert.True(Save(f))
        Assert.True(Open(f))
        Assert.Equal({"A1", "A2"}, m_Created.Select(Function(c) c.Item1).ToArray())
        Assert.Equal({"", "A1"}, m_Created.Select(Function(c) c.Item2).ToArray())
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub PW4ProjectOpens(childFirst As Boolean)
        Dim f = IO.Path.Combine(m_Dir, "alt.PW4")
        Dim typ = CInt(QuaneVelEnumObjectTyp.iQuaneVelObjectTypDataItem)
        ' N1's parent is an id no node in the file has, so it comes in at the top; N2's parent is
        ' N1.
        Dim n1 = "<ProjectNode><NodeId>N1</NodeId><NodeTypeId>" & typ & "</NodeTypeId><ParentNode>{CB6A241B-5376-4394-A6E3-EA0CEB7A5223}</ParentNode><NodeCaption>Koppler</NodeCaption><NodeData><Data>d1</Data></NodeData></ProjectNode>"
        Dim n2 = "<ProjectNode><NodeId>N2</NodeId><NodeTypeId>" & typ & "</NodeTypeId><ParentNode>N1</ParentNode><NodeCaption>Kanal</NodeCaption><NodeData><Data>d2</Data></NodeData></ProjectNode>"
        ' The creator id written into the file is the database's own descriptor id.
        IO.File.WriteAllText(f,
            "<QuaneVelProject><QuaneVel><CreatorId>" & DirectCast(m_Db, IQuaneVelDescriptor).Id & "</CreatorId><Version>3</Version></QuaneVel><ProjectNodes>" &
            If(childFirst, n2 & n1, n1 & n2) &
            "</ProjectNodes></QuaneVelProject>")
        Assert.True(Open(f))
        ' Whichever order the file lists them in, N1 must be rebuilt before N2.
        Assert.Equal({"N1", "N2"}, m_Created.Select(Function(c) c.Item1).ToArray())
        Assert.Equal("d1", m_Created(0).Item3.Value)
        Assert.Equal("d2", m_Created(1).Item3.Value)
    End Sub
End Class
