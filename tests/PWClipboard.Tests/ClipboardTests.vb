Imports PWID.Interfaces
Imports PWUtil5
Imports Xunit

''' <summary>
''' The clipboard add-in in the started frame with the FDT device object and the stand-in DTMs.
''' </summary>
Public Class ClipboardTests
    Implements IClassFixture(Of FrameFixture)

    Private ReadOnly m_F As FrameFixture

    Public Sub New(f As FrameFixture)
        m_F = f
    End Sub

    ''' <summary>
    ''' Adds cat at the project's top when parent is Nothing (empty parent id), otherwise under
    ''' parent, and returns the new project node.
    ''' </summary>
    Private Function Add(parent As IQuaneVelProjectNode, cat As IQuaneVelCatalogueNode) As IQuaneVelProjectNode
        Dim p As IQuaneVelProject = m_F.Main.QuaneVelKernel.Project
        Return p.GetProjectNode(p.EndAddProjectNodeFromCatalogue(p.BeginAddProjectNodeFromCatalogue(clsGuid.GetGuid(), If(parent Is Nothing, "", parent.Id), cat.Id, False, False, Nothing, Nothing)))
    End Function

    <Fact>
    Public Sub WindowShowsCopiedNodeAndPasteAddsItToTheProject()
        Dim k As IQuaneVelKernel = m_F.Main.QuaneVelKernel
        ' Gateways are recognised by "gateway" in their name, ignoring case. The catalogue is
        ' scanned only if no such node is present yet.
        Dim isGw As Func(Of IQuaneVelCatalogueNode, Boolean) = Function(c) c.Name.IndexOf("gateway", StringComparison.OrdinalIgnoreCase) >= 0
        If Not k.Catalogue.Collection.Any(isGw) Then k.Action.EndScanDeviceCatalogue(k.Action.BeginScanDeviceCatalogue(clsGuid.GetGuid(), Nothing, Nothing))
        Dim gwcat As IQuaneVelCatalogueNode = k.Catalogue.Collection.First(isGw)
        ' A node that shares the gateway's device object but is not itself a gateway.
        Dim devcat As IQuaneVelCatalogueNode = k.Catalogue.Collection.First(Function(c) c.DeviceObject Is gwcat.DeviceObject AndAlso Not isGw(c))
        ' The gateway's first child serves as the channel, and the device is added under it.
        Dim channel As IQuaneVelProjectNode = Add(Nothing, gwcat).Children(0)
        Dim dev As IQuaneVelProjectNode = Add(channel, devcat)
        ' The device node is put on the kernel's clipboard before the window opens.
        k.Clipboard.EndAddProjectNode(k.Clipboard.BeginAddProjectNode(clsGuid.GetGuid(), dev, Nothing, Nothing))

        ' Tools > &Clipboard opens the window; its tree shows the copied node.
        m_F.OnGui(Function()
                      ' Menu items are matched by their displayed text, including the & access-key
                      ' marker.
                      Dim tools = CType(m_F.Main.MainMenuStrip.Items.Cast(Of ToolStripItem).First(Function(i) i.Text = "&Tools"), ToolStripMenuItem)
                      tools.DropDownItems.Cast(Of ToolStripItem).First(Function(i) i.Text = "&Clipboard").PerformClick()
                      Return True
                  End Function)
        Dim ctrl As Control = m_F.WindowControl("####CLIPBOARDLOAD####")
        Assert.NotNull(ctrl)
        Dim tree As TreeView = CType(m_F.Child(ctrl, "treeProject"), TreeView)
        Assert.Equal(dev.Caption, m_F.WaitFor(Function() m_F.OnGui(Function() If(tree.Nodes.Count > 0, tree.Nodes(0).Text, Nothing))))

        ' Paste adds it below the selected project node.
        k.EndSetSelectedProjectNode(k.BeginSetSelectedProjectNode(clsGuid.GetGuid(), channel, Nothing, Nothing))
        m_F.Click(ctrl, "btPaste")
        ' Two children are expected: the device added earlier and the pasted copy, which must come
        ' second.
        Assert.NotNull(m_F.WaitFor(Function() If(channel.Children.Count = 2, channel, Nothing)))
        Assert.Equal(devcat.Id, channel.Children(1).CatalogueObject.Id)
    End Sub
End Class
