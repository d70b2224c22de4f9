Imports System.Collections.ObjectModel
Imports System.Threading
Imports PWID
Imports PWID.Interfaces
Imports PWID.Enumerations
Imports PWID.Exceptions
Imports PWID.Classes
Imports PWID.EventArgs
Imports PWUtil5
Imports PWUtil5.Resources
Imports PWID.Intern.Interfaces

''' <summary>
''' Implements all the kernel interfaces on one object. The properties Action, Catalogue, Diagnosis,
''' ErrorHandler, LoadAction and Log all return Me, so a caller holding any of these interfaces
''' talks to this same instance and its shared state.
''' </summary>
Public Class clsPWBO
    Inherits clsPWBase
    Implements IQuaneVelKernel
    Implements IQuaneVelKernelInt
    Implements IQuaneVelErrorHandler
    Implements IQuaneVelLog
    Implements IQuaneVelControlInformation
    Implements IQuaneVelLoadAction
    Implements IQuaneVelAction
    Implements IQuaneVelDiagnosis
    Implements IQuaneVelCatalogue

    ''' <summary>
    ''' Name of the language description file handed to clsLanguage at start-up. MainLanguage reads
    ''' localized strings through it, such as the title of the project load action.
    ''' </summary>
    Const LANGDESFILE = "PWBOLNG"

    ''' <summary>
    ''' Compared as a string with the Version attribute of QUANEVEL.CAT at start-up and after a
    ''' failed scan. Any other value makes the file unusable: start-up then scans, and a failed
    ''' scan leaves the catalogue empty.
    ''' </summary>
    Const CCATALOGUE_VERSION = "53"

    ''' <summary>
    ''' Element and attribute names written into QUANEVEL.CAT by CatalogueSave. The start-up and
    ''' scan-restore paths read the version with the literal path QuaneVelCatalogue/QuaneVel/Version
    ''' rather than with these constants, so a rename here must be matched in those strings or the
    ''' version check fails on every file.
    ''' </summary>
    Const CCAT_ROOT = "QuaneVelCatalogue"
    Const CCAT_MAIN = "QuaneVel"
    Const CCAT_VERSION = "Version"
    Const CCAT_CREATORVERSION = "CreatorVersion"
    Const CCAT_CREATOR = "Creator"

    ''' <summary>
    ''' Attribute that links a stored catalogue node to the device object with the same Id.
    ''' LoadDeviceCatalogue uses it to find the device that can rebuild the node from its blob.
    ''' </summary>
    Const CXML_DEVICEOBJECTID = "DeviceObjectId"

    ''' <summary>
    ''' Folder the open dialog starts in. It begins at the user's documents folder and then follows
    ''' the folder of the last project file chosen; templates do not move it.
    ''' </summary>
    Private m_LastDirectory As String
    ''' <summary>
    ''' Guards only the lazy creation of m_CatStateRestore, so two threads cannot each build their
    ''' own instance.
    ''' </summary>
    Private m_LockObject As New Object
    ''' <summary>
    ''' Extra persistent data by descriptor Id, stored in QUANEVEL.CAT under AdditionalNodes.
    ''' </summary>
    Private m_PersDataCol As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Log entries, stored only while LogEvent has a subscriber. Readers get a copy through
    ''' Collection, and the list is its own lock object.
    ''' </summary>
    Private m_LogCol As List(Of QuaneVelLogDescriptor)
    ''' <summary>
    ''' Queue of error entries waiting to be moved into m_ErrorCol. ErrorLog_BeginAdd fills it and
    ''' ActionErrorLog_Add drains it under the list's own lock, so entries reach m_ErrorCol in the
    ''' order they were queued.
    ''' </summary>
    Private m_OpenErrorList As New List(Of clsErrorItem)
    ''' <summary>
    ''' Error entries exposed through the error handler's Collection property. The list also serves
    ''' as its own lock object.
    ''' </summary>
    Private m_ErrorCol As New List(Of QuaneVelErrorDescriptor)

#Region "Kernel Object ..."
    ''' <summary>
    ''' Current selection in each view. Each one is written only by its ActionSetSelected method,
    ''' and a node of Nothing clears it.
    ''' </summary>
    Private m_SelectedClipboardNode As IQuaneVelClipboardNode
    Private m_SelectedProjectNode As IQuaneVelProjectNode
    Private m_SelectedPlantNode As IQuaneVelPlantNode
    ''' <summary>
    ''' True while ActionProject unloads and loads a project; see BlockSelectedProjectNode for what
    ''' happens when it returns to False.
    ''' </summary>
    Private m_SelectedProjectNodeBlocked As Boolean
    Private m_SelectedCatalogueNode As IQuaneVelCatalogueNode

    ''' <summary>
    ''' Created near the end of a successful start-up. Before then, the Clipboard, Project and Plant
    ''' properties return Nothing.
    ''' </summary>
    Private m_Clipboard As IQuaneVelClipboard
    Private m_Project As IQuaneVelProject
    Private m_Plant As IQuaneVelPlant
    ''' <summary>
    ''' Copied from PWUA once after login. PrepareUnloadProject reads the live PWUA.UserRole instead
    ''' of this copy.
    ''' </summary>
    Private m_UserRole As QuaneVelEnumUserRole

    ''' <summary>
    ''' Device objects that loaded and initialised at start-up, in the order the registry lists
    ''' them. This order fixes the order of the catalogue scan and of every request sent to all
    ''' devices.
    ''' </summary>
    Private m_DOCol As List(Of IQuaneVelDeviceInt)

    ''' <summary>
    ''' Live device catalogue, also used as its own lock. Its contents are replaced wholesale only
    ''' at the end of a successful scan or when the file is loaded.
    ''' </summary>
    Private m_CatalogueCol As List(Of IQuaneVelCatalogueNode)
    ''' <summary>
    ''' Set by CatalogueNode_Changed and cleared by a successful CatalogueSave. ActionTerminate
    ''' writes the catalogue only when it is True.
    ''' </summary>
    Private m_CatalogueChanged As Boolean
    ''' <summary>
    ''' Counts, one-based, how many devices have been asked during a scan. After the request to
    ''' device k-1 it holds k. A value above m_DOCol.Count means every device has answered.
    ''' </summary>
    Private m_DoColPos As Integer
    ''' <summary>
    ''' Nodes gathered from the devices during a running scan. They replace m_CatalogueCol only if
    ''' every device answered without cancel.
    ''' </summary>
    Private m_CatalogueScanCol As List(Of IQuaneVelCatalogueNode)
    ''' <summary>
    ''' Result of the running scan, or Nothing when no scan runs. m_ScanLockObject guards the
    ''' check-and-set that stops two scans from overlapping.
    ''' </summary>
    Private m_ScanDevCatResult As AsyncResult(Of Boolean) = Nothing
    Private m_ScanLockObject As New Object
    ''' <summary>
    ''' Invoke id of the running scan. The chain repeats it in the ScanDeviceCatalogueEvent raised
    ''' when the scan finishes.
    ''' </summary>
    Private m_ScanInvokeId As String = ""
    ''' <summary>
    ''' Token passed to BeginScanDeviceCatalogue. Each device's BeginGetCatalogueNodes receives it
    ''' in turn.
    ''' </summary>
    Private m_ScanDevCatCancelToken As CancellationToken

    ''' <summary>
    ''' Providers that run after a project or template has been loaded from the database, in the
    ''' order they were added.
    ''' </summary>
    Private m_LoadActionCol As List(Of IQuaneVelAsyncActionProvider)
    ''' <summary>
    ''' Holds the transaction invoke id of the latest project or template load.
    ''' </summary>
    Private m_LoadActionReference As String

    ''' <summary>
    ''' Reply of the save dialog. PrepareUnloadProject presets it to CSAVE_CANCEL and the dialog
    ''' writes it through AskChangedState, so a dialog that writes nothing counts as cancel.
    ''' </summary>
    Private m_AskChangeState As Integer
    Private m_CatStateRestore As clsCatalogueStateRestore = Nothing

    ''' <summary>
    ''' Created on first use under m_LockObject. CatalogueSave and the end of a scan hand it the
    ''' catalogue lists.
    ''' </summary>
    Private ReadOnly Property CatStateRestore As clsCatalogueStateRestore
        Get
            SyncLock m_LockObject
                If m_CatStateRestore Is Nothing Then
                    m_CatStateRestore = New clsCatalogueStateRestore
                End If
                CatStateRestore = m_CatStateRestore
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Non-empty exactly while a diagnosis run is active, which is what Active reports. It is also
    ''' the lock used both to claim a run and to cancel one.
    ''' </summary>
    Private m_DiagnosisProjectNodeList As List(Of IQuaneVelProjectNode) = Nothing
    ''' <summary>
    ''' Polled by the running diagnosis. Only ActionCancelDiagnosisUpdate sets it, and only a run
    ''' that claims the node list resets it.
    ''' </summary>
    Private m_DiagnosisUpdateCancel As Boolean = False
#End Region

#Region "Log ..."
    ''' <summary>
    ''' Combined delegate of the LogEvent subscribers. A non-Nothing value means logging is active,
    ''' which is what LogActive reports and what ActionLogAdd checks before storing an entry.
    ''' </summary>
    Private m_LogEvent As EventHandler(Of QuaneVelEventLogDescriptorArgs) = Nothing
    ''' <summary>
    ''' Created at start-up only when the registry value UpdateManager is YES. It is disposed at
    ''' terminate.
    ''' </summary>
    Private m_UpdateManager As Global.PWBO.UpdateManager.clsPWUpdateManager = Nothing
#End Region

    ''' <summary>
    ''' Chooses what ActionProject does after unloading: NewProject loads nothing, while the other
    ''' two load a project file or a template through PWDBInt.
    ''' </summary>
    Private Enum enumProjectActionType As Integer
        NewProject = 0
        OpenProject = 1
        OpenTemplate = 2
    End Enum

    ''' <summary>
    ''' Publishes the new instance in the shared variables PWBO, PWBOError, PWBOInt, PWBOAction and
    ''' PWBOPriv, so other components, and this class itself, reach the kernel through them. A
    ''' second instance would replace the first in all five.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_PersDataCol = New Dictionary(Of String, String)
        m_DiagnosisProjectNodeList = New List(Of IQuaneVelProjectNode)
        m_LoadActionCol = New List(Of IQuaneVelAsyncActionProvider)
        m_LogCol = New List(Of QuaneVelLogDescriptor)
        PWBO = Me
        PWBOError = Me
        PWBOInt = Me
        PWBOAction = Me
        PWBOPriv = Me

        m_DOCol = New List(Of IQuaneVelDeviceInt)
        m_CatalogueCol = New List(Of IQuaneVelCatalogueNode)
        m_LastDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Sub

    ''' <summary>
    ''' Empties the error list, under its lock, only on an explicit dispose. Both ways it drops the
    ''' project, plant, clipboard and collections and clears the five shared kernel references, so
    ''' afterwards those variables no longer point at this object.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        If disposing Then
            SyncLock m_ErrorCol
                m_ErrorCol.Clear()
            End SyncLock
        End If
        m_LogCol = Nothing
        m_Project = Nothing
        m_Plant = Nothing
        m_Clipboard = Nothing
        PWBO = Nothing
        PWBOError = Nothing
        PWBOInt = Nothing
        PWBOAction = Nothing
        PWBOPriv = Nothing
        m_DOCol = Nothing
        m_CatalogueCol = Nothing
        m_PersDataCol = Nothing
        Return MyBase.Dispose(disposing)
    End Function

    ''' <summary>
    ''' Opens a transaction under a fresh invoke id of its own, not the caller's, and returns it.
    ''' The caller must pass that id to DoTransactionEnd so listeners can pair the start and end
    ''' events.
    ''' </summary>
    Friend Function DoTransactionStart() As String
        Dim invokeid As String = clsGuid.GetGuid(False)
        Dim args As New QuaneVelEventBeforeActionBaseArgs(invokeid)
        RaiseEvent TransactionStartEvent(Me, args)
        Return invokeid
    End Function

    ''' <summary>
    ''' Closes the transaction opened by DoTransactionStart. The success flag tells listeners
    ''' whether the work inside it succeeded.
    ''' </summary>
    Friend Sub DoTransactionEnd(ByVal invokeid As String, ByVal success As Boolean)
        Dim args As New QuaneVelEventActionBaseArgs(invokeid, success, Nothing)
        RaiseEvent TransactionEndEvent(Me, args)
    End Sub

#Region "Kernel Object ..."
    ''' <summary>
    ''' Only a change of value has any effect. Going from True to False keeps m_SelectedProjectNode
    ''' if it is still one of the nodes in Project.Collection, otherwise clears it, and then
    ''' announces the kept or cleared selection with SetSelectedProjectNodeEvent. ActionProject sets
    ''' it True before unloading and False after loading.
    ''' </summary>
    Friend WriteOnly Property BlockSelectedProjectNode As Boolean
        Set(value As Boolean)
            If m_SelectedProjectNodeBlocked = value Then
                Exit Property
            End If
            m_SelectedProjectNodeBlocked = value
            If Not value Then
                ' Check, if m_SelectedProjectNode is on the tree that must be shown
                Dim nodecol As ReadOnlyCollection(Of IQuaneVelProjectNode) = Project.Collection
                Dim i As Integer
                ' When no node matches, the loop runs to its end and leaves i equal to Count, and
                ' the test below relies on that. Example: with 3 nodes and no match, i ends at 3
                ' and the selection is cleared; with an empty project, i stays 0, which also
                ' clears it.
                For i = 0 To nodecol.Count - 1
                    If nodecol(i) Is m_SelectedProjectNode Then
                        Exit For
                    End If
                Next
                If i >= nodecol.Count Then
                    m_SelectedProjectNode = Nothing
                End If
                Dim args As New QuaneVelEventActionProjectNodeArgs("", True, Nothing, m_SelectedProjectNode)
                ' An exception from a listener is dropped, because this setter runs inside
                ' ActionProject between the load and the end of the transaction.
                Try
                    RaiseEvent SetSelectedProjectNodeEvent(Me, args)
                Catch
                End Try
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written by the save dialog to report Yes, No or Cancel back to PrepareUnloadProject.
    ''' </summary>
    Friend WriteOnly Property AskChangedState As Integer
        Set(value As Integer)
            m_AskChangeState = value
        End Set
    End Property

    ''' <summary>
    ''' Writes QUANEVEL.CAT into the common settings folder. The root holds a QuaneVel element
    ''' with Id, CreatorVersion and Version, then an AdditionalNodes list built from
    ''' m_PersDataCol. After that comes a Nodes list with one element per catalogue node,
    ''' carrying Id, Version, DeviceObjectId and an optional NodeData/Data blob. Readers check
    ''' only Version against CCATALOGUE_VERSION, so any change to this layout needs a new
    ''' version string.
    ''' </summary>
    Private Sub CatalogueSave()
        PWDebug.TraceIn()
        ' Opening the writer creates the file and truncates any old one before the document is
        ' built. The Finally below closes it even when building throws.
        Dim xmlWriter As New Xml.XmlTextWriter(QuaneVelSystemInformation.CommonAppSettingsPath & "QUANEVEL.CAT", Nothing)
        Try
            xmlWriter.Formatting = Xml.Formatting.Indented
            xmlWriter.Indentation = 2

            Dim xmlDoc As New Xml.XmlDocument
            Dim invokeResult As IAsyncResult = Nothing

            Dim rootNode As Xml.XmlElement
            Dim MainNode As Xml.XmlElement
            Dim NodeData As Xml.XmlElement
            Dim xmlAttribut As Xml.XmlAttribute
            Dim descriptor As IQuaneVelDescriptor
            Dim DeviceObject As IQuaneVelDevice
            Dim catNodeInt As IQuaneVelCatalogueNodeInt
            Dim data As String
            Dim i As Integer
            Dim xmlList_Nodes As Xml.XmlElement, xmlDiagNode As Xml.XmlElement

            ' The QuaneVel element carries the kernel's own Id. CreatorVersion holds the kernel
            ' descriptor's Version, while the Version attribute carries CCATALOGUE_VERSION, which
            ' is the only value readers check.
            descriptor = PWBO
            rootNode = xmlDoc.CreateElement(CCAT_ROOT)
            xmlDoc.AppendChild(rootNode)

            'Create Main Node
            MainNode = xmlDoc.CreateElement(CCAT_MAIN)
            xmlAttribut = xmlDoc.CreateAttribute("Id")
            xmlAttribut.Value = descriptor.Id
            MainNode.Attributes.Append(xmlAttribut)
            xmlAttribut = xmlDoc.CreateAttribute(CCAT_CREATORVERSION)
            xmlAttribut.Value = descriptor.Version
            MainNode.Attributes.Append(xmlAttribut)
            xmlAttribut = xmlDoc.CreateAttribute(CCAT_VERSION)
            xmlAttribut.Value = CCATALOGUE_VERSION
            MainNode.Attributes.Append(xmlAttribut)
            rootNode.AppendChild(MainNode)

            xmlDiagNode = xmlDoc.CreateElement("AdditionalNodes")
            rootNode.AppendChild(xmlDiagNode)

            ' Start-up reads these children in order and takes each Id attribute and its
            ' NodeData/Data, so the element names themselves are not used when reading.
            SyncLock (m_PersDataCol)
                For Each item As KeyValuePair(Of String, String) In m_PersDataCol
                    MainNode = xmlDoc.CreateElement("Node" & (i + 1).ToString)
                    xmlDiagNode.AppendChild(MainNode)
                    xmlAttribut = xmlDoc.CreateAttribute("Id")
                    xmlAttribut.Value = item.Key
                    MainNode.Attributes.Append(xmlAttribut)
                    NodeData = xmlDoc.CreateElement("NodeData")
                    xmlAttribut = xmlDoc.CreateAttribute("Data")
                    xmlAttribut.Value = item.Value
                    NodeData.Attributes.Append(xmlAttribut)
                    MainNode.AppendChild(NodeData)
                Next
            End SyncLock

            xmlList_Nodes = xmlDoc.CreateElement("Nodes")
            rootNode.AppendChild(xmlList_Nodes)

            ' Catalogue nodes are numbered Node1, Node2 and so on. LoadDeviceCatalogue walks them
            ' by order and attributes, not by name.
            i = 1
            SyncLock m_CatalogueCol
                ' Hands the current catalogue to CatStateRestore while the catalogue lock is held,
                ' so the list cannot change between that call and the write.
                CatStateRestore.UpdateStateListe(m_CatalogueCol)
                For Each catnode As IQuaneVelCatalogueNode In m_CatalogueCol
                    'Do not work with i = (0 .. Count - 1), because COM Consumer may remove element within loop
                    descriptor = catnode
                    MainNode = xmlDoc.CreateElement("Node" & i.ToString)
                    xmlList_Nodes.AppendChild(MainNode)
                    i = i + 1
                    xmlAttribut = xmlDoc.CreateAttribute("Id")
                    xmlAttribut.Value = descriptor.Id
                    MainNode.Attributes.Append(xmlAttribut)
                    xmlAttribut = xmlDoc.CreateAttribute(CCAT_VERSION)
                    xmlAttribut.Value = descriptor.Version
                    MainNode.Attributes.Append(xmlAttribut)

                    ' The device's Id written here is what LoadDeviceCatalogue later matches
                    ' against the loaded devices to rebuild this node.
                    DeviceObject = catnode.DeviceObject
                    descriptor = DeviceObject
                    xmlAttribut = xmlDoc.CreateAttribute(CXML_DEVICEOBJECTID)
                    xmlAttribut.Value = descriptor.Id
                    MainNode.Attributes.Append(xmlAttribut)

                    catNodeInt = CType(catnode, IQuaneVelCatalogueNodeInt)
                    ' A node that returns no async result gets no NodeData element, but its Id,
                    ' Version and DeviceObjectId are still written. End waits inline while the
                    ' catalogue lock is held, so a slow node delays the whole save and every
                    ' reader of the catalogue.
                    invokeResult = catNodeInt.BeginGetPersistentData(Nothing, Nothing)
                    If Not (invokeResult Is Nothing) Then
                        data = catNodeInt.EndGetPersistentData(invokeResult)
                        NodeData = xmlDoc.CreateElement("NodeData")
                        xmlAttribut = xmlDoc.CreateAttribute("Data")
                        xmlAttribut.Value = data
                        NodeData.Attributes.Append(xmlAttribut)
                        MainNode.AppendChild(NodeData)
                    End If
                Next
            End SyncLock

            xmlDoc.Save(xmlWriter)

        Finally
            xmlWriter.Close()
        End Try
        ' Reached only when the save succeeded, because an exception above leaves the method after
        ' the Finally. Widening access lets other users rewrite the file, and clearing
        ' m_CatalogueChanged records that the file now matches memory.
        clsFile.AllowAllAccess(QuaneVelSystemInformation.CommonAppSettingsPath & "QUANEVEL.CAT")
        m_CatalogueChanged = False
        PWDebug.TraceOut(Nothing)
    End Sub

    ''' <summary>
    ''' Rebuilds the catalogue from a parsed QUANEVEL.CAT. The list is cleared first, so passing
    ''' Nothing leaves the catalogue empty. For each Node element, the loaded device with the
    ''' matching Id recreates the node from its stored blob. Nodes whose device is not loaded, and
    ''' nodes the device does not return, are skipped without a message.
    ''' </summary>
    Private Sub LoadDeviceCatalogue(ByVal devcatxml As clsXml)
        SyncLock m_CatalogueCol
            m_CatalogueCol.Clear()
        End SyncLock

        If Not (devcatxml Is Nothing) Then
            Dim xmlList_Nodes As Xml.XmlElement, xmlList_Node As Xml.XmlElement
            Dim deviceobjectid As String
            Dim deviceobject As IQuaneVelDeviceInt
            Dim searchresult As IAsyncResult
            Dim catalogueNode As IQuaneVelCatalogueNode
            Dim catalogueNodeData As Xml.XmlElement
            Dim data As String
            Dim i As Integer, Count As Integer

            xmlList_Nodes = devcatxml.GetFirstElement("QuaneVelCatalogue/Nodes", Nothing)
            xmlList_Node = devcatxml.GetFirstChildElement(xmlList_Nodes)
            Count = 0
            Do While Not (xmlList_Node Is Nothing)
                Count = Count + 1
                deviceobjectid = devcatxml.GetInformationByElement(xmlList_Node, CXML_DEVICEOBJECTID, "")
                deviceobject = Nothing
                ' Linear search by Id, where the first device with a matching Id wins. Example: a
                ' node with DeviceObjectId X and devices [A, X] is rebuilt by the device at index
                ' 1.
                For i = 0 To m_DOCol.Count - 1
                    If m_DOCol.Item(i).Id = deviceobjectid Then
                        deviceobject = m_DOCol.Item(i)
                        Exit For
                    End If
                Next
                If Not (deviceobject Is Nothing) Then
                    catalogueNodeData = devcatxml.GetFirstElement("NodeData", xmlList_Node)
                    data = devcatxml.GetInformation("Data", catalogueNodeData, "")
                    searchresult = deviceobject.BeginCreateCatalogueNodeFromBlob(data, Nothing, Nothing)
                    If Not (searchresult Is Nothing) Then
                        catalogueNode = deviceobject.EndCreateCatalogueNodeFromBlob(searchresult)
                        If Not (catalogueNode Is Nothing) Then
                            ' Subscribing here makes any later change to the node set
                            ' m_CatalogueChanged, which triggers the save at terminate.
                            AddHandler catalogueNode.ChangedEvent, AddressOf CatalogueNode_Changed
                            SyncLock m_CatalogueCol
                                m_CatalogueCol.Add(catalogueNode)
                            End SyncLock
                        End If
                    End If
                End If
                xmlList_Node = devcatxml.GetNextElement(xmlList_Node)
            Loop
            devcatxml = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs on the GUI thread; ActionProject calls it through GUIThreadInvoker. It returns the
    ''' chosen path, or an empty string when the user cancels, which ActionProject treats as abort.
    ''' </summary>
    Private Function OpenFileDialog() As String

        Dim fname As String = ""
        Using dlg As New System.Windows.Forms.OpenFileDialog
            With dlg
                .InitialDirectory = m_LastDirectory
                .Filter = "QuaneVel|*.PW5;*.PW4|QuaneVel Template|*.TP5;*.TPW"
                If .ShowDialog = System.Windows.Forms.DialogResult.OK Then
                    fname = .FileName
                    If fname <> "" Then
                        ' Picking a template does not move the starting folder, so the next dialog
                        ' still opens where the last project file was.
                        If Not (clsFile.IsTemplateExtension(clsFile.GetExtension(fname))) Then
                            m_LastDirectory = clsFile.GetPath(fname)
                        End If
                    End If
                End If
            End With
        End Using
        Return fname
    End Function

    ''' <summary>
    ''' Readies the current project to be replaced and returns True when the caller may go on. Roles
    ''' below Engineer skip all steps and get True. Otherwise the steps run in this order: close
    ''' every window showing a project node, disconnect the project, and, if the project or plant
    ''' changed and mode is AskForSave, ask the user and maybe save. Any failing step returns False
    ''' and leaves the project loaded.
    ''' </summary>
    Private Function PrepareUnloadProject(ByVal mode As QuaneVelEnumSaveMode, ByVal verbose As Boolean) As Boolean
        Dim result As Boolean = False

        ' The comparison relies on the order of the role values, so every role ranked at or above
        ' Engineer goes through the full unload.
        If PWUA.UserRole >= QuaneVelEnumUserRole.Engineer Then
            Dim nodeWindows As ReadOnlyCollection(Of IQuaneVelWindow) = PWPOUiKernel.WindowCollection
            Dim invokeresult As IAsyncResult = Nothing

            result = True
            ' The first window that refuses to close stops the loop with a message naming its
            ' caption. Windows closed before it stay closed.
            For Each wnd As IQuaneVelWindow In nodeWindows
                If TypeOf (wnd.Source) Is IQuaneVelProjectNode Then
                    If Not (AsyncActionHelper.UnloadWindow(wnd)) Then
                        ShowMessage(MSG_CLOSE_WINDOW_NOT_POSSIBLE, QuaneVelEnumMessageTypes.Information, CLng(0), wnd.Caption)
                        result = False
                        Exit For
                    End If
                End If
            Next

            If result Then
                result = False
                ' Disconnects with an empty node Id and the caller's verbose flag. An exception
                ' from End is dropped and counts as False, which stops the unload.
                invokeresult = PWBO.Project.BeginDisconnectNode(clsGuid.GetGuid(False), "", verbose, Nothing, Nothing)
                If Not (invokeresult Is Nothing) Then
                    Try
                        result = PWBO.Project.EndDisconnectNode(invokeresult)
                    Catch ex As Exception
                    End Try
                End If
            End If

            If result Then
                CType(PWBO.Project, clsProject).TriggerChange()
                If PWBO.Project.Changed Or PWBO.Plant.Changed Then
                    ' With any mode other than AskForSave, changes are discarded without a
                    ' question and the unload goes on.
                    If mode = QuaneVelEnumSaveMode.AskForSave Then
                        m_AskChangeState = CSAVE_CANCEL
                        ' Blocks until the modal dialog closes. ActionGetUserInterfaceInfo maps
                        ' the marker string to the ctrlChanged control, and the dialog reports the
                        ' choice through AskChangedState.
                        AsyncActionHelper.ShowModalWindow(PWPOUiKernel, Me, QuaneVelEnumUserinterfaceType.Information, "######SAVEDIALOG#######", Nothing)
                        Select Case m_AskChangeState
                            Case CSAVE_CANCEL
                                result = False
                            Case CSAVE_NO
                                result = True
                            Case CSAVE_YES
                                Dim projectname As String
                                ' The ProjectImport role saves with an empty name instead of the
                                ' project's own name.
                                If PWUA.UserRole = QuaneVelEnumUserRole.ProjectImport Then
                                    projectname = ""
                                Else
                                    projectname = PWBO.Project.Name
                                End If
                                ' Runs a full save in its own transaction. result takes the
                                ' outcome of the save, so a failed save keeps the project loaded.
                                invokeresult = BeginSaveProject(clsGuid.GetGuid(False), projectname, False, Nothing, Nothing)
                                If Not (invokeresult Is Nothing) Then
                                    result = EndSaveProject(invokeresult)
                                End If
                        End Select
                    End If
                End If
            End If

        Else
            result = True
        End If
        Return result
    End Function

    ''' <summary>
    ''' One step of the scan chain. Each call stores the nodes the previous device returned, then
    ''' either asks the next device, whose callback Device_GetCatalogueNodes calls back in here, or
    ''' ends the scan. Example with 2 devices: the first call raises m_DoColPos to 1 and asks device
    ''' 0; its answer raises it to 2 and asks device 1; that answer raises it to 3, above 2, so the
    ''' scan ends. With no devices, the first call ends the scan at once.
    ''' </summary>
    Private Sub ReadNextDeviceCatalogue(ByVal nodes As ReadOnlyCollection(Of IQuaneVelCatalogueNode), ByVal cancel As Boolean)
        Try
            PWDebug.TraceIn()
            m_DoColPos += 1

            If Not (nodes Is Nothing) Then
                ' Handlers are attached as the nodes arrive, before anyone knows whether the scan
                ' will succeed.
                For Each node As IQuaneVelCatalogueNode In nodes
                    AddHandler node.ChangedEvent, AddressOf CatalogueNode_Changed
                    m_CatalogueScanCol.Add(node)
                Next
            End If

            ' A cancel from any device ends the chain at once, and the remaining devices are never
            ' asked.
            If m_DoColPos > m_DOCol.Count Or cancel Then
                If Not (cancel) Then
                    ' CatStateRestore receives the old list and the scanned list before the swap
                    ' replaces the old one.
                    CatStateRestore.UpdateStateListe(m_CatalogueCol)
                    CatStateRestore.UpdateDeviceCatalogue(m_CatalogueScanCol)
                    ' The swap runs under the catalogue lock, so CatalogueCollection returns
                    ' either the old list or the new one, never a half-filled list.
                    SyncLock m_CatalogueCol
                        m_CatalogueCol.Clear()
                        For Each node As IQuaneVelCatalogueNode In m_CatalogueScanCol
                            m_CatalogueCol.Add(node)
                        Next
                        m_CatalogueScanCol = Nothing
                    End SyncLock

                    ' Writes the new catalogue while QUANEVEL.CAT.SAV still exists;
                    ' FinishDeviceCatalogueScan deletes the backup right after.
                    CatalogueSave()
                End If
                ' Tells every device the outcome and then keeps or restores the file. On cancel,
                ' it moves the backup back and reloads the catalogue from it.
                FinishDeviceCatalogueScan(Not cancel)
                Try
                    RaiseEvent ScanDeviceCatalogueEvent(Me, New QuaneVelEventActionBaseArgs(m_ScanInvokeId, Not cancel, Nothing))
                Catch
                End Try
                ' Completing the stored result ends the wait of the caller's
                ' EndScanDeviceCatalogue, and clearing the field lets a new scan start.
                m_ScanDevCatResult.SetAsCompleted(Not cancel, False)
                m_ScanDevCatResult = Nothing
            Else
                ' The device itself travels as the async state, so Device_GetCatalogueNodes knows
                ' which device to call End on.
                m_DOCol(m_DoColPos - 1).BeginGetCatalogueNodes(m_ScanDevCatCancelToken, AddressOf Device_GetCatalogueNodes, m_DOCol(m_DoColPos - 1))
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            ' Any exception here, including one from the request to a device, ends the scan with
            ' that exception. This path does not call FinishDeviceCatalogueScan and raises no
            ' ScanDeviceCatalogueEvent.
            PWDebug.ShowException(ex)
            m_ScanDevCatResult.SetAsCompleted(ex, False)
            m_ScanDevCatResult = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ends a scan for all devices and settles QUANEVEL.CAT. On success it deletes the backup
    ''' QUANEVEL.CAT.SAV made when the scan began. On failure it deletes the current file, moves the
    ''' backup back, and reloads the catalogue from it if the file parses and has the current
    ''' version; otherwise the catalogue is left empty.
    ''' </summary>
    Private Sub FinishDeviceCatalogueScan(ByVal success As Boolean)
        Dim fname As String
        Dim fname_save As String
        Dim invonkeresult As IAsyncResult
        Dim DeviceObject As IQuaneVelDeviceInt
        Dim doc As clsXml

        Try
            PWDebug.TraceIn()

            fname = System.IO.Path.Combine(QuaneVelSystemInformation.CommonAppSettingsPath, "QUANEVEL.CAT")
            fname_save = fname & ".SAV"

            ' Every device hears the outcome in m_DOCol order, and each End is awaited before the
            ' next device is told.
            For Each DeviceObject In m_DOCol
                invonkeresult = DeviceObject.BeginCatalogueScanFinished(Nothing, Nothing, success)
                If Not (invonkeresult Is Nothing) Then
                    DeviceObject.EndCatalogueScanFinished(invonkeresult)
                End If
            Next
            If success Then
                If System.IO.File.Exists(fname_save) Then
                    Kill(fname_save)
                End If
            Else
                doc = Nothing
                Try
                    ' File.Move does not overwrite an existing target, so the current file is
                    ' deleted first.
                    If System.IO.File.Exists(fname) Then
                        System.IO.File.Delete(fname)
                    End If
                    ' If no catalogue file existed when the scan began, there is no backup; doc
                    ' stays Nothing and the catalogue ends up empty.
                    If System.IO.File.Exists(fname_save) Then
                        System.IO.File.Move(fname_save, fname)
                        ' The file of last run saved
                        doc = New clsXml
                        Try
                            doc.Load(QuaneVelSystemInformation.CommonAppSettingsPath & "QUANEVEL.CAT")
                        Catch loadEx As Exception
                            doc = Nothing
                        End Try
                        If Not (doc Is Nothing) Then
                            Dim data As String
                            data = doc.GetInformation("QuaneVelCatalogue/QuaneVel/Version", Nothing, "")
                            ' A backup written with another catalogue version is not loaded, which
                            ' leaves the catalogue empty.
                            If data <> CCATALOGUE_VERSION Then
                                doc = Nothing
                            End If
                        End If
                    End If
                Catch ex2 As Exception
                    PWDebug.ShowException(ex2)
                End Try
                ' Runs even after an exception during the restore, using whatever doc holds at
                ' that point.
                LoadDeviceCatalogue(doc)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region
#Region "IQuaneVelAction ..."

    Public Event KillSaveCopyEvent As EventHandler(Of QuaneVelEventActionProjectArgs) Implements IQuaneVelAction.KillSaveCopyEvent

    ''' <summary>
    ''' Deletes the hidden safe copy that ActionSaveProject writes when safecopy is True. The path
    ''' is built the same way: the given name, else the project name, else SAFECOPY.PW5 in the
    ''' common settings folder, with ~$ put in front of the file name. A file that does not exist
    ''' still counts as success.
    ''' </summary>
    Private Sub ActionKillSaveCopy(ByVal state As Object)
        Dim args As QuaneVelEventActionProjectArgs
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of String)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim name As String
        Dim path, save As String

        Try
            PWDebug.TraceIn()

            ok = False
            paramresult = CType(state, ActionParameterResult1(Of String))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                name = paramresult.Result1
                If name = "" Then
                    name = m_Project.Name
                    If name = "" Then
                        name = QuaneVelSystemInformation.CommonAppSettingsPath & "SAFECOPY.PW5"
                    End If
                End If
                path = System.IO.Path.GetDirectoryName(name)
                save = System.IO.Path.GetFileName(name)
                ' Example: C:\Data\Line1.PW5 becomes C:\Data\~$Line1.PW5. The event below reports
                ' the name as the caller passed it, not this derived path.
                name = path & "\" & "~$" & save

                If System.IO.File.Exists(name) Then
                    System.IO.File.Delete(name)
                End If
                ok = True
            Catch e As Exception
                ex = e
            End Try

            args = New QuaneVelEventActionProjectArgs(paramresult.InvokeId, ok, ex, paramresult.Result1)
            ' Listeners are told before the async result completes, so they run before the
            ' caller's End returns.
            RaiseEvent KillSaveCopyEvent(Me, args)

            If ex Is Nothing Then
                result.SetAsCompleted(ok, False)
            Else
                result.SetAsCompleted(ex, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex2 As Exception
            PWDebug.ShowException(ex2)
        End Try
    End Sub

    ''' <summary>
    ''' Passing an empty name targets the safe copy of the current project.
    ''' </summary>
    Public Function BeginKillSaveCopy(ByVal invokeid As String, ByVal name As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginKillSaveCopy
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), invokeid, name), AddressOf ActionKillSaveCopy)
    End Function

    Public Function EndKillSaveCopy(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndKillSaveCopy
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Shared body of new project, open project and open template. First it raises the Before
    ''' event, gets a file name from a dialog if needed, and unloads the old project through
    ''' PrepareUnloadProject. Then, inside one transaction, it destroys each device's project data,
    ''' clears the plant, loads the file or template, and runs the load action providers. The
    ''' selected project node stays blocked during that work, and the closing event reports the
    ''' final name and outcome.
    ''' </summary>
    Private Sub ActionProject(ByVal state As Object)
        Dim actiontype As enumProjectActionType
        Dim errormode As QuaneVelEnumErrorMode
        Dim ex As Exception
        Dim savemode As QuaneVelEnumSaveMode
        Dim paramresult As ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)
        Dim name As String
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim args As QuaneVelEventBeforeActionProjectArgs
        Dim rtfm As Boolean
        Dim invObj As IAsyncResult
        Dim loaddatafromdb As Boolean
        Dim invokeid As String
        Dim DeviceObject As IQuaneVelDeviceInt
        Dim destroyproject As Boolean
        Dim reason As String
        Dim actionprovider As IQuaneVelAsyncActionProvider

        Try
            PWDebug.TraceIn()

            ok = False
            paramresult = CType(state, ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType))

            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing
            name = paramresult.Result1
            savemode = paramresult.Result2
            errormode = paramresult.Result3
            actiontype = paramresult.Result4

            Try
                rtfm = True
                ' When ConfirmOpenRtfm is set, the mode keeps only its low four bits and rtfm
                ' becomes False. The unload then disconnects without verbose, and the load
                ' providers run directly instead of through the UI progress action.
                If (savemode And QuaneVelEnumSaveMode.ConfirmOpenRtfm) = QuaneVelEnumSaveMode.ConfirmOpenRtfm Then
                    savemode = savemode And CType(15, QuaneVelEnumSaveMode)
                    rtfm = False
                End If

                args = New QuaneVelEventBeforeActionProjectArgs(paramresult.InvokeId, name)
                Select Case actiontype
                    Case enumProjectActionType.NewProject
                        RaiseEvent BeforeNewProjectEvent(Me, args)
                    Case Else
                        RaiseEvent BeforeOpenProjectEvent(Me, args)
                End Select

                ' Load operations open a file dialog, if name is not set
                If actiontype <> enumProjectActionType.NewProject AndAlso name = "" Then
                    ' An open without a name asks the user on the GUI thread. An empty answer
                    ' means cancel: the rest is skipped and the old project stays loaded.
                    name = CStr(PWPOUiKernel.GUIThreadInvoker.Invoke(New Func(Of String)(AddressOf OpenFileDialog)))
                    ok = name <> ""
                Else
                    ' No open dialog action -> no cancel is possible
                    ok = True
                End If

                If ok Then
                    ' Prepare execution
                    ok = PrepareUnloadProject(savemode, rtfm)
                End If

                If ok Then
                    invokeid = DoTransactionStart()
                    loaddatafromdb = False

                    ' Blocked before the devices unload, so the remembered selection is checked
                    ' only once the new project is in place.
                    PWBOPriv.BlockSelectedProjectNode = True

                    ' Do the work ...
                    Try
                        ' Unload *
                        For Each DeviceObject In m_DOCol
                            destroyproject = False
                            Do
                                Try
                                    invObj = DeviceObject.BeginDestroyProject(destroyproject, Nothing, Nothing)
                                    If Not (invObj Is Nothing) Then
                                        ok = DeviceObject.EndDestroyProject(invObj)
                                    Else
                                        ok = False
                                    End If
                                Catch ex2 As QuaneVelExceptionFunctionAlreadyRunning
                                    ok = False
                                    ex = ex2
                                    Exit Do
                                Catch ex3 As Exception
                                    ex = ex3
                                    ok = False
                                End Try

                                If Not ok Then      ' Fehler beim ENTLADEN eines DO ...
                                    If Not destroyproject Then     ' Kein Verbose-Modus ...
                                        Select Case errormode
                                            Case QuaneVelEnumErrorMode.[continue]
                                                destroyproject = True
                                            Case QuaneVelEnumErrorMode.stop
                                                If ex Is Nothing Then
                                                    ex = New QuaneVelException("PWDO destroy project returned false.")
                                                End If
                                                Exit Do
                                            Case Else
                                                reason = ""
                                                If ex Is Nothing Then
                                                    reason = "PWDO destroy project returned false."
                                                Else
                                                    reason = ex.Message
                                                End If
                                                If ShowMessage(MSG_CLOSE_PROJECT_NOT_POSSIBLE, QuaneVelEnumMessageTypes.YesNo Or QuaneVelEnumMessageTypes.Information, CLng(0), reason) <> QuaneVelEnumMessageReturn.Yes Then
                                                    Exit Do
                                                End If
                                                destroyproject = True
                                        End Select
                                    Else
                                        ok = True
                                    End If
                                End If
                                If ok Then
                                    ex = Nothing
                                    Exit Do
                                End If
                            Loop
                            ' The first device that could not be unloaded stops the loop. Later
                            ' devices keep their project data, and nothing is loaded.
                            If Not ok Then
                                Exit For
                            End If
                        Next
                        If ok Then
                            ' RemoveAllNodes is skipped for an empty plant, so its result can only
                            ' fail the run when the plant has nodes.
                            If PWBO.Plant.Collection.Count > 0 Then
                                ok = CType(PWBO.Plant, clsPlant).RemoveAllNodes
                            End If
                        End If

                        If ok Then
                            ' Reset ChangeFlag
                            CType(m_Project, clsProject).SetChangeFlag(False)

                            Select Case actiontype
                                Case enumProjectActionType.OpenProject
                                    ' The file name goes straight to the database. loaddatafromdb
                                    ' is set whether or not loading succeeded; it only decides
                                    ' whether load actions follow.
                                    invObj = PWDBInt.BeginLoadData(name, Nothing, Nothing)
                                    If invObj Is Nothing Then
                                        ok = False
                                    Else
                                        ok = PWDBInt.EndLoadData(invObj)
                                    End If
                                    loaddatafromdb = True

                                Case enumProjectActionType.OpenTemplate
                                    invObj = PWDBInt.BeginLoadTemplate(name, Nothing, Nothing)
                                    If invObj Is Nothing Then
                                        ok = False
                                    Else
                                        ok = PWDBInt.EndLoadTemplate(invObj)
                                    End If
                                    loaddatafromdb = True
                            End Select

                            If ok Then
                                If loaddatafromdb Then
                                    ' StartProjectLoad pairs with the EndProjectLoad below, which
                                    ' runs for every open or template action that reaches the
                                    ' transaction, whether it succeeded or not.
                                    CType(PWBO.Project, clsProject).StartProjectLoad()
                                    m_LoadActionReference = invokeid
                                    If rtfm Then
                                        Dim title As String

                                        title = MainLanguage.GetString("clsPWBO", "LoadActionTitle", "Lade Projekt")
                                        ' With rtfm, the UI kernel runs all providers under one
                                        ' titled progress action. The German text is the fallback
                                        ' when the language file has no entry.
                                        invObj = PWPOUiKernel.BeginStartAsyncAction(invokeid, title, m_LoadActionCol.AsReadOnly, Nothing, Nothing)
                                        If invObj Is Nothing Then
                                            ok = False
                                        Else
                                            ok = PWPOUiKernel.EndStartAsyncAction(invObj)
                                        End If
                                    Else
                                        ' Without the UI, providers run one after another and the
                                        ' first failure stops the rest.
                                        For Each actionprovider In m_LoadActionCol
                                            invObj = actionprovider.BeginStartAction(Nothing, Nothing)
                                            If Not (invObj Is Nothing) Then
                                                Try
                                                    ok = actionprovider.EndStartAction(invObj)
                                                Catch ex4 As Exception
                                                    ex = ex4
                                                    ok = False
                                                End Try
                                            Else
                                                ok = False
                                            End If
                                            If Not (ok) Then Exit For
                                        Next
                                    End If
                                End If
                            End If
                        End If
                    Catch ex5 As Exception
                        ' An exception anywhere in the transaction body still reaches the unblock
                        ' and DoTransactionEnd below, so the selection is re-checked and the
                        ' transaction is closed.
                        ex = ex5
                        ok = False
                    End Try

                    PWBOPriv.BlockSelectedProjectNode = False

                    DoTransactionEnd(invokeid, ok)

                    ' After a successful new project, the name is stored, both change flags are
                    ' reset, both selections are cleared, and the database is reset under the new
                    ' name. After a failed open or template load, the project is left without a
                    ' name.
                    Select Case actiontype
                        Case enumProjectActionType.NewProject
                            If ok Then
                                Dim clp As clsProject

                                clp = CType(PWBO.Project, clsProject)
                                clp.ProjectName = name
                                clp.SetChangeFlag(False)
                                clp = Nothing
                                ' A node of Nothing clears the selection and raises its event.
                                ' These requests are started but not awaited.
                                PWBO.BeginSetSelectedProjectNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)
                                PWBO.BeginSetSelectedPlantNode(clsGuid.GetGuid(False), Nothing, Nothing, Nothing)
                                CType(PWBO.Plant, clsPlant).SetChangeFlag(False)
                                invObj = PWDBInt.BeginResetData(name, Nothing, Nothing)
                                If Not (invObj Is Nothing) Then
                                    Try
                                        PWDBInt.EndResetData(invObj)
                                    Catch ex6 As Exception
                                        ' A failed reset is only traced; the new project still
                                        ' counts as created.
                                        PWDebug.ShowData(Me, 1, "Error calling PWDBInt.EndResetData Error: " & ex6.Message)
                                    End Try
                                End If
                            End If
                        Case Else
                            Dim clp As clsProject

                            clp = CType(PWBO.Project, clsProject)
                            If Not (ok) Then clp.ProjectName = ""
                            clp.EndProjectLoad()
                            clp = Nothing
                    End Select

                End If

            Catch ex7 As Exception
                ex = ex7
            End Try

            ' The closing event is raised on every path past parameter unpacking, including a
            ' cancelled dialog and a refused unload. Both report ok False with no exception.
            Select Case actiontype
                Case enumProjectActionType.NewProject
                    RaiseEvent NewProjectEvent(Me, New QuaneVelEventActionProjectArgs(paramresult.InvokeId, ok, ex, name))
                Case Else
                    RaiseEvent OpenProjectEvent(Me, New QuaneVelEventActionProjectArgs(paramresult.InvokeId, ok, ex, name))
            End Select

            ' An exception takes precedence over ok: the caller's End then receives the exception
            ' instead of a Boolean.
            If ex Is Nothing Then
                result.SetAsCompleted(ok, False)
            Else
                result.SetAsCompleted(ex, False)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex8 As Exception
            PWDebug.ShowException(ex8)
        End Try
    End Sub

    Public Event OpenProjectEvent As EventHandler(Of QuaneVelEventActionProjectArgs) Implements IQuaneVelAction.OpenProjectEvent
    Public Event BeforeOpenProjectEvent As EventHandler(Of QuaneVelEventBeforeActionProjectArgs) Implements IQuaneVelAction.BeforeOpenProjectEvent

    ''' <summary>
    ''' The overloads without an error mode use continue, so a device that will not unload its
    ''' project is forced.
    ''' </summary>
    Public Function BeginOpenProject(ByVal invokeid As String, ByVal name As String, ByVal mode As QuaneVelEnumSaveMode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginOpenProject
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, mode, QuaneVelEnumErrorMode.[continue], enumProjectActionType.OpenProject), AddressOf ActionProject)
    End Function

    Public Function BeginOpenProject(ByVal invokeid As String, ByVal name As String, ByVal mode As QuaneVelEnumSaveMode, ByVal errormode As QuaneVelEnumErrorMode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginOpenProject
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, mode, errormode, enumProjectActionType.OpenProject), AddressOf ActionProject)
    End Function

    Public Function EndOpenProject(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndOpenProject
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event BeforeSaveProjectEvent As EventHandler(Of QuaneVelEventBeforeActionProjectSaveArgs) Implements IQuaneVelAction.BeforeSaveProjectEvent

    Public Function BeginOpenTemplate(ByVal invokeid As String, ByVal name As String, ByVal mode As QuaneVelEnumSaveMode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginOpenTemplate
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, mode, QuaneVelEnumErrorMode.[continue], enumProjectActionType.OpenTemplate), AddressOf ActionProject)
    End Function

    Public Function EndOpenTemplate(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndOpenTemplate
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event NewProjectEvent As EventHandler(Of QuaneVelEventActionProjectArgs) Implements IQuaneVelAction.NewProjectEvent
    Public Event BeforeNewProjectEvent As EventHandler(Of QuaneVelEventBeforeActionProjectArgs) Implements IQuaneVelAction.BeforeNewProjectEvent

    Public Function BeginNewProject(ByVal invokeid As String, ByVal name As String, ByVal mode As QuaneVelEnumSaveMode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginNewProject
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, mode, QuaneVelEnumErrorMode.[continue], enumProjectActionType.NewProject), AddressOf ActionProject)
    End Function

    Public Function BeginNewProject(ByVal invokeid As String, ByVal name As String, ByVal mode As QuaneVelEnumSaveMode, ByVal errormode As QuaneVelEnumErrorMode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginNewProject
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of String, QuaneVelEnumSaveMode, QuaneVelEnumErrorMode, enumProjectActionType)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, mode, errormode, enumProjectActionType.NewProject), AddressOf ActionProject)
    End Function

    Public Function EndNewProject(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndNewProject
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event SaveProjectEvent As EventHandler(Of QuaneVelEventActionProjectSaveArgs) Implements IQuaneVelAction.SaveProjectEvent

    ''' <summary>
    ''' Saves the project through PWDBInt inside a transaction. With safecopy, the name becomes the
    ''' hidden ~$ copy next to the project file, or SAFECOPY.PW5 in the common settings folder for
    ''' an unnamed project; ActionKillSaveCopy removes that copy. The Before and closing events both
    ''' carry the derived name.
    ''' </summary>
    Private Sub ActionSaveProject(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult2(Of String, Boolean)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim args As QuaneVelEventActionProjectSaveArgs
        Dim name As String
        Dim invokeresult As IAsyncResult
        Dim invokeid As String
        Dim path, save As String

        Try
            PWDebug.TraceIn()

            ok = False
            paramresult = CType(state, ActionParameterResult2(Of String, Boolean))

            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing
            name = paramresult.Result1
            invokeid = ""

            Try
                invokeresult = Nothing
                ' The transaction opens before anything else so the Finally can close it. invokeid
                ' starts empty, so a failure inside DoTransactionStart still ends with an empty
                ' id.
                invokeid = DoTransactionStart()

                If paramresult.Result2 Then
                    If name = "" Then
                        name = m_Project.Name
                        If name = "" Then name = QuaneVelSystemInformation.CommonAppSettingsPath & "SAFECOPY.PW5"
                    End If
                    path = System.IO.Path.GetDirectoryName(name)
                    save = System.IO.Path.GetFileName(name)
                    name = path & "\" & "~$" & save
                End If

                RaiseEvent BeforeSaveProjectEvent(Me, New QuaneVelEventBeforeActionProjectSaveArgs(paramresult.InvokeId, name, paramresult.Result2))

                invokeresult = PWDBInt.BeginSaveData(name, Nothing, Nothing)
                If invokeresult Is Nothing Then
                    ok = False
                Else
                    ok = PWDBInt.EndSaveData(invokeresult)
                End If
                If ok And paramresult.Result2 Then
                    ' hide project-file
                    Try
                        ' Hiding is best effort; an error here does not turn the save into a
                        ' failure.
                        System.IO.File.SetAttributes(name, System.IO.File.GetAttributes(name) + System.IO.FileAttributes.Hidden)
                    Catch ex4 As Exception
                    End Try
                End If

            Catch ex2 As Exception
                ' Bad error -> Save performed, but XML-File not created !!!
                ex = ex2
            Finally
                ' Runs on both success and exception, with ok still False after an exception.
                DoTransactionEnd(invokeid, ok)
            End Try

            args = New QuaneVelEventActionProjectSaveArgs(paramresult.InvokeId, ok, ex, name, paramresult.Result2)
            RaiseEvent SaveProjectEvent(Me, args)

            If ex Is Nothing Then
                result.SetAsCompleted(ok, False)
            Else
                result.SetAsCompleted(ex, False)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    ''' <summary>
    ''' safecopy True writes only the ~$ copy and leaves the project's own file untouched.
    ''' </summary>
    Public Function BeginSaveProject(ByVal invokeid As String, ByVal name As String, ByVal safecopy As Boolean, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginSaveProject
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of String, Boolean)(New AsyncResult(Of Boolean)(callback, state), invokeid, name, safecopy), AddressOf ActionSaveProject)
    End Function

    Public Function EndSaveProject(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndSaveProject
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Works like ActionSaveProject but for templates: there is no safe copy, and the name is
    ''' passed on as given.
    ''' </summary>
    Private Sub ActionSaveTemplate(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of String)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim args As QuaneVelEventActionProjectSaveArgs
        Dim invokeresult As IAsyncResult
        Dim invokeid As String

        Try
            PWDebug.TraceIn()

            ok = False
            paramresult = CType(state, ActionParameterResult1(Of String))

            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing
            invokeid = ""

            Try
                invokeresult = Nothing
                invokeid = DoTransactionStart()

                ' The Before event reports safecopy False, since templates never get a safe copy.
                RaiseEvent BeforeSaveProjectEvent(Me, New QuaneVelEventBeforeActionProjectSaveArgs(paramresult.InvokeId, paramresult.Result1, False))

                invokeresult = PWDBInt.BeginSaveTemplate(paramresult.Result1, Nothing, Nothing)
                If invokeresult Is Nothing Then
                    ok = False
                Else
                    ok = PWDBInt.EndSaveTemplate(invokeresult)
                End If
            Catch ex2 As Exception
                ' Bad error -> Save performed, but XML-File not created !!!
                ex = ex2
            Finally
                DoTransactionEnd(invokeid, ok)
            End Try

            args = New QuaneVelEventActionProjectSaveArgs(paramresult.InvokeId, ok, ex, paramresult.Result1, False)
            RaiseEvent SaveProjectEvent(Me, args)

            If ex Is Nothing Then
                result.SetAsCompleted(ok, False)
            Else
                result.SetAsCompleted(ex, False)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSaveTemplate(ByVal invokeid As String, ByVal name As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginSaveTemplate
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), invokeid, name), AddressOf ActionSaveTemplate)
    End Function

    Public Function EndSaveTemplate(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndSaveTemplate
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event BeforeScanDeviceCatalogueEvent As EventHandler(Of QuaneVelEventBeforeActionBaseArgs) Implements IQuaneVelAction.BeforeScanDeviceCatalogueEvent

    ''' <summary>
    ''' Starts a device catalogue scan and returns while the scan goes on through the device
    ''' callbacks. It refuses a second scan, lets listeners veto, backs up QUANEVEL.CAT to
    ''' QUANEVEL.CAT.SAV, and hands over to ReadNextDeviceCatalogue, which completes the result when
    ''' the last device answers. Only the failure paths complete the result here.
    ''' </summary>
    Private Sub ActionScanDeviceCatalogue(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of CancellationToken)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim cancel As Boolean
        Dim args As QuaneVelEventCancelBaseArgs
        Dim fname As String
        Dim intfile As Integer
        Dim scanstarted As Boolean

        Try
            PWDebug.TraceIn()
            ok = False
            paramresult = CType(state, ActionParameterResult1(Of CancellationToken))

            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            scanstarted = False
            SyncLock m_ScanLockObject
                ' The check and the set happen under one lock, so of two concurrent calls exactly
                ' one scans and the other completes with an exception.
                If Not (m_ScanDevCatResult Is Nothing) Then
                    ex = New Exception("Scan catalogue already running")
                Else
                    m_ScanDevCatResult = result
                End If
            End SyncLock
            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
                PWDebug.TraceOut(Nothing)
                Exit Sub
            End If

            Try
                cancel = False
                args = New QuaneVelEventCancelBaseArgs(paramresult.InvokeId)
                ' Device objects can veto the scan through args.Cancel. The veto is reported
                ' as QuaneVelExceptionValidCancel.
                RaiseEvent ScanDeviceCatalogueValidEvent(Me, args)
                If args.Cancel Then
                    cancel = True
                    ex = New QuaneVelExceptionValidCancel
                End If

                If Not cancel Then
                    fname = System.IO.Path.Combine(QuaneVelSystemInformation.CommonAppSettingsPath, "QUANEVEL.CAT")
                    If System.IO.File.Exists(fname) Then
                        ' Opening for append with read-write access and closing again checks
                        ' whether another process holds the file. The copy then overwrites any
                        ' older .SAV file. When no catalogue file exists, no backup is made.
                        intfile = FreeFile()
                        Try
                            FileOpen(intfile, fname, OpenMode.Append, OpenAccess.ReadWrite)
                            FileClose(intfile)
                            System.IO.File.Copy(fname, fname & ".SAV", True)
                        Catch
                            cancel = True
                        End Try
                    End If
                    ' A blocked file ends the run with False and no exception after the message,
                    ' and no scan events are raised.
                    If cancel Then
                        ' Catalogue file is blocked -> Show message
                        ShowMessage(MSG_UPDATE_DEVICECATALOG_NOTPOSSIBLE, QuaneVelEnumMessageTypes.Information, CLng(0), "")
                    Else
                        RaiseEvent BeforeScanDeviceCatalogueEvent(Me, New QuaneVelEventBeforeActionBaseArgs(paramresult.InvokeId))

                        scanstarted = True
                        ' The scan state is set up before the first step, because
                        ' ReadNextDeviceCatalogue and the device callbacks read these fields.
                        m_CatalogueScanCol = New List(Of IQuaneVelCatalogueNode)
                        m_DoColPos = 0
                        m_ScanDevCatResult = result
                        m_ScanInvokeId = paramresult.InvokeId
                        m_ScanDevCatCancelToken = paramresult.Result1
                        ' Start search on first device-object ...
                        ReadNextDeviceCatalogue(Nothing, False)
                        ' From here on, the chain owns the result, so nothing below completes it,
                        ' even if the chain has already finished.
                        ok = True
                    End If
                End If
            Catch ex2 As Exception
                ok = False
                ex = ex2
            End Try

            ' Reached on a veto, a blocked file or an exception.
            ' FinishDeviceCatalogueScan(False) restores the backup and ScanDeviceCatalogueEvent
            ' is raised only when the scan had begun, matching BeforeScanDeviceCatalogueEvent,
            ' which was raised only then.
            If Not ok Then
                m_ScanDevCatResult = Nothing
                If scanstarted Then FinishDeviceCatalogueScan(ok)
                If scanstarted Then
                    Try
                        RaiseEvent ScanDeviceCatalogueEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))
                    Catch
                    End Try
                End If
                ' A veto completes with QuaneVelExceptionValidCancel, while a blocked file
                ' completes with False.
                If ex Is Nothing Then
                    result.SetAsCompleted(ok, False)
                Else
                    result.SetAsCompleted(ex, False)
                End If
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    ''' <summary>
    ''' Uses CancellationToken.None, so the scan can end early only when a device returns no nodes
    ''' or throws.
    ''' </summary>
    Public Function BeginScanDeviceCatalogue(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginScanDeviceCatalogue
        Return Me.BeginScanDeviceCatalogue(invokeid, CancellationToken.None, callback, state)
    End Function

    ''' <summary>
    ''' Each device in turn receives the token. How a device reacts to it is the device's own
    ''' affair; Nothing or any exception from it ends the scan as cancelled.
    ''' </summary>
    Public Function BeginScanDeviceCatalogue(ByVal invokeid As String, ByVal canceltoken As CancellationToken, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelAction.BeginScanDeviceCatalogue
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of CancellationToken)(New AsyncResult(Of Boolean)(callback, state), invokeid, canceltoken), AddressOf ActionScanDeviceCatalogue)
    End Function

    Public Function EndScanDeviceCatalogue(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelAction.EndScanDeviceCatalogue
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function
    Public Event ScanDeviceCatalogueEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelAction.ScanDeviceCatalogueEvent
    ' Sent to DOs before scanning begins ... DO stops current search ...
    Public Event ScanDeviceCatalogueValidEvent As EventHandler(Of QuaneVelEventCancelBaseArgs) Implements IQuaneVelAction.ScanDeviceCatalogueValidEvent

    ''' <summary>
    ''' Tells the UI which control to show for a marker string. Only the Information type with the
    ''' save or progress marker yields a control; every other request completes with Nothing.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String)
        Dim result As AsyncResult(Of QuaneVelUserInterfaceInformation)
        Dim uiInfo As QuaneVelUserInterfaceInformation
        Dim strCtrl, typinfo As String

        Try
            PWDebug.TraceIn()

            paramresult = CType(state, ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String))

            result = CType(paramresult.AsyncResult, AsyncResult(Of QuaneVelUserInterfaceInformation))
            ex = Nothing

            uiInfo = Nothing
            Try
                typinfo = ""
                strCtrl = ""

                ' A Nothing string fails the TypeOf test, so typinfo stays empty and no control is
                ' chosen.
                If TypeOf (paramresult.Result2) Is String Then
                    typinfo = paramresult.Result2
                End If

                Select Case paramresult.Result1
                    Case QuaneVelEnumUserinterfaceType.Information
                        Select Case typinfo
                            Case "######SAVEDIALOG#######"
                                strCtrl = "ctrlChanged"
                            Case "######PROGRESSDIALOG#######"
                                strCtrl = "ctrlProgress"
                        End Select
                End Select

                If strCtrl <> "" Then
                    uiInfo = New QuaneVelUserInterfaceInformation(strCtrl)
                End If

            Catch ex2 As Exception
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(uiInfo, False)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    ''' <summary>
    ''' Private, so it is reachable only through IQuaneVelControlInformation. The invoke id is
    ''' always empty.
    ''' </summary>
    Private Function BeginGetUserInterfaceInfo(ByVal typ As QuaneVelEnumUserinterfaceType, ByVal typinfo As String, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelControlInformation.BeginGetUserInterfaceInfo
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of QuaneVelEnumUserinterfaceType, String)(New AsyncResult(Of QuaneVelUserInterfaceInformation)(callback, state), "", typ, typinfo), AddressOf ActionGetUserInterfaceInfo)
    End Function

    Private Function EndGetUserInterfaceInfo(ByVal asyncResult As System.IAsyncResult) As QuaneVelUserInterfaceInformation Implements IQuaneVelControlInformation.EndGetUserInterfaceInfo
        Return AsyncResultFactory.EndAction(Of QuaneVelUserInterfaceInformation)(asyncResult)
    End Function

    ''' <summary>
    ''' Fixed Id of the kernel. CatalogueSave writes it as the Id of the QuaneVel element.
    ''' </summary>
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_id() As String
        Get
            Return "{48A2E6A0-2924-4231-A03F-1B170560BD1C}"
        End Get
    End Property

    Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As QuaneVelEnumObjectTyp
        Get
            Return QuaneVelEnumObjectTyp.kernal
        End Get
    End Property

    ''' <summary>
    ''' Callback for each device's BeginGetCatalogueNodes. A Nothing list or any exception turns
    ''' into a cancel; a user cancel is not traced as an error but still cancels. Either way, the
    ''' chain continues in ReadNextDeviceCatalogue, which ends the scan on cancel.
    ''' </summary>
    Private Sub Device_GetCatalogueNodes(ByVal result As IAsyncResult)
        Dim cancel As Boolean = False
        Dim catnodes As ReadOnlyCollection(Of IQuaneVelCatalogueNode) = Nothing
        Try
            Dim device As IQuaneVelDeviceInt = CType(result.AsyncState, IQuaneVelDeviceInt)
            catnodes = device.EndGetCatalogueNodes(result)
            If catnodes Is Nothing Then
                cancel = True
            End If
        Catch ex As Exception
            If TypeOf (ex) IsNot QuaneVelExceptionUserCancel Then
                PWDebug.ShowException(ex)
            End If
            cancel = True
        End Try
        ReadNextDeviceCatalogue(catnodes, cancel)
    End Sub

    ''' <summary>
    ''' True only while a diagnosis run holds m_DiagnosisProjectNodeList.
    ''' </summary>
    Public ReadOnly Property Active As Boolean Implements IQuaneVelDiagnosis.Active
        Get
            Return m_DiagnosisProjectNodeList.Count > 0
        End Get
    End Property
    Public Event ActiveEvent As EventHandler(Of QuaneVelEventBaseArgs) Implements IQuaneVelDiagnosis.ActiveEvent

    ''' <summary>
    ''' Runs one diagnosis pass, or repeated passes, over the given project nodes. Only one run
    ''' may be active at a time. The first caller fills m_DiagnosisProjectNodeList and owns it;
    ''' a second caller fails with QuaneVelExceptionFunctionAlreadyRunning. An empty node list
    ''' passes the check but leaves the list empty, so Active stays False and another run is not
    ''' blocked.
    ''' </summary>
    Private Sub ActionDiagnosisUpdate(ByVal state As Object)
        Dim ex As Exception
        Dim cycleTime As Integer
        Dim paramresult As ActionParameterResult3(Of ReadOnlyCollection(Of IQuaneVelProjectNode), Boolean, Integer)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim ownerStartet As Boolean
        Dim projectNodesConnected As List(Of IQuaneVelProjectNode)
        Dim diagnosisCycle As Integer, cycleStartTime As Date
        Dim loopcycle As Boolean
        Dim diagnosisDataItem As QuaneVelDiagnosisDataItem
        Dim connectOk As Boolean
        Dim diag As IQuaneVelProjectNodeDiagnosisInt
        Dim lazyConnect As Boolean
        Dim nodeRef As IQuaneVelProjectNode, disconnectNode As IQuaneVelProjectNode
        Dim index As Integer
        Dim invObj As IAsyncResult
        Dim newParentNodes As List(Of IQuaneVelProjectNode)
        Dim nodeNew As IQuaneVelProjectNode
        Dim invObj2 As IAsyncResult
        Dim invObj3 As IAsyncResult
        Dim PNC As ReadOnlyCollection(Of IQuaneVelProjectNode)
        Dim cycleTimeSpan As TimeSpan
        Dim nodediag As IQuaneVelProjectNodeDiagnosis

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult3(Of ReadOnlyCollection(Of IQuaneVelProjectNode), Boolean, Integer))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing
            PNC = paramresult.Result1
            loopcycle = paramresult.Result2
            cycleTime = paramresult.Result3

            ownerStartet = False
            Try
                SyncLock m_DiagnosisProjectNodeList
                    ok = m_DiagnosisProjectNodeList.Count = 0
                    If ok Then
                        ' The caller's nodes are copied into the shared list, which marks the run
                        ' as active.
                        m_DiagnosisProjectNodeList.AddRange(PNC)
                        m_DiagnosisUpdateCancel = False
                        ownerStartet = True
                    Else
                        ex = New QuaneVelExceptionFunctionAlreadyRunning
                    End If
                End SyncLock

                If ok Then
                    ' Update Diagnosis
                    projectNodesConnected = New List(Of IQuaneVelProjectNode)
                    ' Each iteration is one pass over all nodes. It repeats only when loopcycle is
                    ' set, and ends on cancel, on an error, or after a single pass.
                    Do
                        diagnosisCycle = 0
                        cycleStartTime = Date.Now
                        ' The first node of each pass skips the trimming below, so connections
                        ' made in one pass stay open into the next.
                        lazyConnect = True

                        Try
                            For Each nodeRef In PNC
                                ' Nodes without IQuaneVelProjectNodeDiagnosisInt still go through
                                ' connecting and are reported as unknown.
                                diag = TryCast(nodeRef, IQuaneVelProjectNodeDiagnosisInt)

                                diagnosisDataItem = Nothing     ' Enable RedCross check
                                connectOk = True

                                ' Raised for each node before any connect or disconnect for it.
                                RaiseEvent BeforeStartProjectnodeDiagnosisUpdateEvent(Me, New QuaneVelEventProjectNodeArgs(nodeRef))

                                ' Keeps projectNodesConnected as the chain of open connections
                                ' leading to the current node. Working back from the end, every
                                ' connected node that is neither the current node nor its parent
                                ' (a Module parent is replaced by the Module's own parent) is
                                ' removed and disconnected. Example: with [A, B, C] connected and
                                ' a next node D whose parent is B, C is disconnected and removed,
                                ' and B stops the trim, leaving [A, B].
                                If projectNodesConnected.Count > 0 And Not lazyConnect Then
                                    disconnectNode = Nothing
                                    ' A node without parents leaves disconnectNode as Nothing, so
                                    ' the trim stops only at the node itself.
                                    If nodeRef.Parents.Count > 0 Then
                                        disconnectNode = nodeRef.Parents.Item(0)
                                        If disconnectNode.NodeTyp = QuaneVelEnumProjectNodeTyp.Module Then
                                            disconnectNode = disconnectNode.Parents(0)
                                        End If
                                    End If
                                    For index = projectNodesConnected.Count - 1 To 0 Step -1
                                        nodeNew = projectNodesConnected(index)
                                        If nodeNew Is disconnectNode Or nodeNew Is nodeRef Then Exit For
                                        projectNodesConnected.Remove(nodeNew)
                                        Try
                                            ' A failed disconnect is only traced; the node has
                                            ' already left the list.
                                            invObj = m_Project.BeginDisconnectNode(clsGuid.GetGuid(False), nodeNew.Id, False, Nothing, Nothing)
                                            If Not (invObj Is Nothing) Then
                                                m_Project.EndDisconnectNode(invObj)
                                            End If
                                        Catch ex2 As Exception
                                            PWDebug.ShowData(Me, 1, "Diagnosis DisconnectNode failed: " & ex2.Message)
                                        End Try
                                    Next
                                End If

                                ' An offline or partial node must be connected before its data can
                                ' be read. Climbing from the node and skipping Module levels,
                                ' every offline or partial ancestor not yet connected is
                                ' collected, root first. Example: with chain A > B > D, A and B
                                ' already connected and D offline, the list is [D]; with all three
                                ' offline and none connected, it is [A, B, D].
                                If (nodeRef.OnlineState = QuaneVelEnumNodeOnlineState.Offline) Or (nodeRef.OnlineState = QuaneVelEnumNodeOnlineState.Partial) Then
                                    disconnectNode = nodeRef
                                    newParentNodes = New List(Of IQuaneVelProjectNode)
                                    Do While Not (disconnectNode Is Nothing)
                                        If (disconnectNode.OnlineState = QuaneVelEnumNodeOnlineState.Offline) Or (disconnectNode.OnlineState = QuaneVelEnumNodeOnlineState.Partial) Then
                                            If Not (projectNodesConnected.Contains(disconnectNode)) Then
                                                ' Inserting at the front while climbing gives
                                                ' root-first order, matching the order of
                                                ' projectNodesConnected.
                                                newParentNodes.Insert(0, disconnectNode)
                                            End If
                                        End If
                                        If disconnectNode.Parents.Count > 0 Then
                                            disconnectNode = disconnectNode.Parents(0)
                                            If disconnectNode.NodeTyp = QuaneVelEnumProjectNodeTyp.Module Then
                                                disconnectNode = disconnectNode.Parents(0)
                                            End If
                                        Else
                                            disconnectNode = Nothing
                                        End If
                                    Loop
                                    For Each disconnectNode In newParentNodes
                                        projectNodesConnected.Add(disconnectNode)
                                    Next

                                    ' Daten holen ...
                                    invObj = m_Project.BeginConnectNode(clsGuid.GetGuid(False), nodeRef.Id, False, False, Nothing, Nothing)
                                    If Not (invObj Is Nothing) Then
                                        connectOk = m_Project.EndConnectNode(invObj)
                                    Else
                                        connectOk = False
                                    End If
                                End If

                                ' Every outcome yields a data item: no diagnosis interface gives
                                ' unknown, a Begin that returns Nothing gives Failure, an End that
                                ' throws gives the node's last known state when it has one, and a
                                ' failed connect gives unknown.
                                If connectOk Then
                                    If diag Is Nothing Then
                                        diagnosisDataItem = New QuaneVelDiagnosisDataItem(nodeRef, QuaneVelEnumProjectNodeDiagnosisState.unknown, Date.Now)
                                    Else
                                        invObj2 = diag.BeginUpdateDiagnosisData(Nothing, Nothing)
                                        If invObj2 Is Nothing Then
                                            diagnosisDataItem = New QuaneVelDiagnosisDataItem(nodeRef, QuaneVelEnumProjectNodeDiagnosisState.Failure, Date.Now)
                                        Else
                                            ' Busy-waits, yielding the time slice, until the node
                                            ' finishes or a cancel arrives.
                                            Do While Not (invObj2.IsCompleted) And Not (m_DiagnosisUpdateCancel)
                                                System.Threading.Thread.Sleep(0)
                                            Loop
                                            If invObj2.IsCompleted Then
                                                Try
                                                    diagnosisDataItem = diag.EndUpdateDiagnosisData(invObj2)
                                                Catch ex3 As Exception
                                                    nodediag = TryCast(nodeRef, IQuaneVelProjectNodeDiagnosis)
                                                    PWDebug.ShowData(nodeRef, 1, "UpdateDiagnosisData Error: " & ex3.Message)
                                                    If nodediag IsNot Nothing Then
                                                        diagnosisDataItem = New QuaneVelDiagnosisDataItem(nodeRef, nodediag.State, nodediag.TimeStamp)
                                                    Else
                                                        diagnosisDataItem = New QuaneVelDiagnosisDataItem(nodeRef, QuaneVelEnumProjectNodeDiagnosisState.unknown, Date.Now)
                                                    End If
                                                End Try
                                            ElseIf m_DiagnosisUpdateCancel Then
                                                ' On cancel, the node's request is cancelled and End
                                                ' is not called, so this node yields no data item
                                                ' and no event.
                                                diag.CancelUpdateDiagnosisData(invObj2)
                                            End If
                                        End If
                                    End If
                                Else
                                    PWDebug.ShowData(nodeRef, 1, "UpdateDiagnosisData Error: Connect failed")
                                    diagnosisDataItem = New QuaneVelDiagnosisDataItem(nodeRef, QuaneVelEnumProjectNodeDiagnosisState.unknown, Date.Now)
                                End If

                                ' diagnosisDataItem starts as Nothing for each node, so this event
                                ' fires only for nodes that produced an item.
                                If diagnosisDataItem IsNot Nothing Then
                                    ' Ergebniswert des Knotens ...
                                    RaiseEvent ProjectNodeDiagnosisUpdateEvent(Me, New QuaneVelEventDiagnosisDataItemArgs(diagnosisDataItem))
                                End If

                                ' On Cancel, disconnect modules ...
                                If m_DiagnosisUpdateCancel Then
                                    ' The Exit Do below leaves the whole pass loop. It skips
                                    ' DiagnosisUpdateCycleFinishedEvent for this pass and goes
                                    ' straight to the final disconnect.
                                    ex = New QuaneVelExceptionActionCancelled
                                    ok = False
                                    Exit Do
                                End If

                                ' From the second node of a pass onward, trimming runs before each
                                ' node.
                                lazyConnect = False
                            Next

                            cycleTimeSpan = Date.Now - cycleStartTime
                            ' diagnosisCycle is the length of the pass in milliseconds. It stays 0
                            ' when the pass ended in an exception.
                            diagnosisCycle = CInt(cycleTimeSpan.TotalMilliseconds)
                        Catch ex4 As Exception
                            ' Fehler in der Update Data Routine -> Zyklus unterbrechen ...
                            PWDebug.ShowData(Me, 1, "UpdateDiagnosisData Cycle Error: " & ex4.Message)
                            ex = ex4
                            ok = False
                        End Try

                        ' Raised after each pass that was not cancelled inside the node loop, with
                        ' ok False when the pass failed.
                        RaiseEvent DiagnosisUpdateCycleFinishedEvent(Me, New QuaneVelEventActionUpdateCyleFinishArgs(paramresult.InvokeId, ok, ex, PNC, diagnosisCycle, cycleTime))

                        If ok = False Then Exit Do              ' Cycle Error or cancel diagnosis update
                        If Not loopcycle Then Exit Do           ' Non cyclic update finished -> exit do

                        If loopcycle Then    ' Zyklisches Lesen, aber MinZykluszeit unterschritten -> Wait ...
                            cycleTimeSpan = Date.Now - cycleStartTime
                            ' Pads short passes up to the minimum cycle time in 1 ms sleeps,
                            ' checking for cancel. Example: with cycleTime 500, a 120 ms pass
                            ' waits about 380 ms, while a 600 ms pass starts the next one at once.
                            Do While cycleTimeSpan.TotalMilliseconds < cycleTime
                                If m_DiagnosisUpdateCancel Then
                                    ex = New QuaneVelExceptionActionCancelled
                                    ok = False
                                    Exit Do
                                End If
                                Thread.Sleep(1)
                                cycleTimeSpan = Date.Now - cycleStartTime
                            Loop
                            If ok = False Then Exit Do
                        End If

                    Loop

                    ' Cleanup Handling for Mainanwendung ...
                    If projectNodesConnected.Count > 0 Then
                        ' Only the first entry, the topmost node connected, is disconnected at the
                        ' end. A failure here is only traced.
                        Try
                            invObj3 = m_Project.BeginDisconnectNode(clsGuid.GetGuid(False), projectNodesConnected(0).Id, False, Nothing, Nothing)
                            If Not (invObj3 Is Nothing) Then
                                m_Project.EndDisconnectNode(invObj3)
                            End If
                        Catch ex5 As Exception
                            PWDebug.ShowData(Me, 1, "Diagnosis DisconnectNode failed: " & ex5.Message)
                        End Try
                    End If
                End If

            Catch ex6 As Exception
                ex = ex6
                ok = False
            End Try

            Try
                ' Listener exceptions are dropped, so the run still releases its claim and
                ' completes the result.
                RaiseEvent DiagnosisUpdateEvent(Me, New QuaneVelEventActionDiagnosisUpdateArgs(paramresult.InvokeId, ok, ex, PNC, loopcycle, cycleTime))
            Catch
            End Try

            ' Only the run that claimed the list clears it, so a refused second run cannot end the
            ' active run's claim.
            If ownerStartet Then
                SyncLock m_DiagnosisProjectNodeList
                    m_DiagnosisProjectNodeList.Clear()
                End SyncLock
            End If

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex7 As Exception
            PWDebug.ShowException(ex7)
        End Try
    End Sub

    ''' <summary>
    ''' nodes is the list for every pass, cyclicUpdate repeats the passes until cancel or error, and
    ''' minCycleTime is the shortest pass length in milliseconds.
    ''' </summary>
    Public Function BeginDiagnosisUpdate(ByVal invokeid As String, ByVal nodes As ReadOnlyCollection(Of IQuaneVelProjectNode), ByVal cyclicUpdate As Boolean, ByVal minCycleTime As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelDiagnosis.BeginDiagnosisUpdate
        Return AsyncResultFactory.StartAction(New ActionParameterResult3(Of ReadOnlyCollection(Of IQuaneVelProjectNode), Boolean, Integer)(New AsyncResult(Of Boolean)(callback, state), invokeid, nodes, cyclicUpdate, minCycleTime), AddressOf ActionDiagnosisUpdate)
    End Function

    Public Function EndDiagnosisUpdate(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelDiagnosis.EndDiagnosisUpdate
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ' Event: BeforeStartProjectnodeDiagnosisUpdate
    Public Event BeforeStartProjectnodeDiagnosisUpdateEvent As EventHandler(Of QuaneVelEventProjectNodeArgs) Implements IQuaneVelDiagnosis.BeforeStartProjectnodeDiagnosisUpdateEvent
    ' Event: DiagnosisUpdate
    Public Event DiagnosisUpdateEvent As EventHandler(Of QuaneVelEventActionDiagnosisUpdateArgs) Implements IQuaneVelDiagnosis.DiagnosisUpdateEvent
    ' Event: DiagnosisUpdateCycleFinished
    Public Event DiagnosisUpdateCycleFinishedEvent As EventHandler(Of QuaneVelEventActionUpdateCyleFinishArgs) Implements IQuaneVelDiagnosis.DiagnosisUpdateCycleFinishedEvent

    ' Event: ProjectNodeDiagnosisUpdate
    Public Event ProjectNodeDiagnosisUpdateEvent As EventHandler(Of QuaneVelEventDiagnosisDataItemArgs) Implements IQuaneVelDiagnosis.ProjectNodeDiagnosisUpdateEvent

    ''' <summary>
    ''' Only sets the flag that the running update polls between nodes, while waiting for a
    ''' node, and during the cycle pad. The running update then ends with
    ''' QuaneVelExceptionActionCancelled. Returns False when no update is active.
    ''' </summary>
    Private Sub ActionCancelDiagnosisUpdate(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ex As Exception
            Dim paramresult As ActionParameter
            Dim result As AsyncResult(Of Boolean)
            Dim ok As Boolean = False

            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing
            Try
                SyncLock m_DiagnosisProjectNodeList
                    ok = m_DiagnosisProjectNodeList.Count <> 0
                    If ok Then m_DiagnosisUpdateCancel = True
                End SyncLock
            Catch ex2 As Exception
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginCancelDiagnosisUpdate(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelDiagnosis.BeginCancelDiagnosisUpdate
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionCancelDiagnosisUpdate)
    End Function

    Public Function EndCancelDiagnosisUpdate(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelDiagnosis.EndCancelDiagnosisUpdate
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event CancelDiagnosisUpdateEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelDiagnosis.CancelDiagnosisUpdateEvent

#End Region

#Region "IQuaneVelKernel (Log) ..."
    Public Event AddEvent As EventHandler(Of QuaneVelEventActionLogDescriptorArgs) Implements IQuaneVelLog.AddEvent

    ''' <summary>
    ''' Stores a log entry only while logging is active, that is, while LogEvent has a subscriber.
    ''' Otherwise ok stays False and the result completes with Nothing. AddEvent is raised either
    ''' way; LogEvent only for a stored entry.
    ''' </summary>
    Private Sub ActionLogAdd(ByVal state As Object)
        Dim ex As Exception
        Dim newLog As QuaneVelLogDescriptor
        Dim paramresult As ActionParameterResult4(Of IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, String)
        Dim result As AsyncResult(Of QuaneVelLogDescriptor)
        Dim ok As Boolean

        Try
            ok = False
            paramresult = CType(state, ActionParameterResult4(Of IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, String))
            result = CType(paramresult.AsyncResult, AsyncResult(Of QuaneVelLogDescriptor))

            ex = Nothing

            newLog = Nothing
            Try
                If (m_LogEvent IsNot Nothing) Then
                    newLog = New QuaneVelLogDescriptor(paramresult.Result1, paramresult.Result2, paramresult.Result3, paramresult.Result4)
                    SyncLock m_LogCol
                        m_LogCol.Add(newLog)
                    End SyncLock
                    ok = True
                End If
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent AddEvent(Me, New QuaneVelEventActionLogDescriptorArgs(paramresult.InvokeId, ok, ex, newLog))

            If ok Then
                RaiseEvent LogEvent(Me, New QuaneVelEventLogDescriptorArgs(newLog))
            End If

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(newLog, False)
            End If
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try

    End Sub

    ''' <summary>
    ''' The invoke id passed on is always empty, so AddEvent listeners cannot tell one caller's
    ''' entry from another's by id.
    ''' </summary>
    Public Function BeginAdd(ByVal invokeid As String, ByVal src As IQuaneVelDescriptor, ByVal dest As IQuaneVelDescriptor, ByVal typ As QuaneVelEnumLogTyp, ByVal desc As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLog.BeginAdd
        Return AsyncResultFactory.StartAction(New ActionParameterResult4(Of IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, String)(New AsyncResult(Of QuaneVelLogDescriptor)(callback, state), "", src, dest, typ, desc), AddressOf ActionLogAdd)
    End Function

    Public Function EndAdd(ByVal asyncResult As IAsyncResult) As QuaneVelLogDescriptor Implements IQuaneVelLog.EndAdd
        Return AsyncResultFactory.EndAction(Of QuaneVelLogDescriptor)(asyncResult)
    End Function

    ''' <summary>
    ''' Empties the stored entries only. Subscriptions, and with them the active state, stay as they
    ''' are.
    ''' </summary>
    Public Sub ActionLogClear(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameter
        Dim result As AsyncResult(Of Boolean)
        Dim args As QuaneVelEventActionBaseArgs
        Dim ok As Boolean

        Try
            ok = False
            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                SyncLock m_LogCol
                    m_LogCol.Clear()
                End SyncLock
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try
            args = New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex)
            RaiseEvent ClearEvent(Me, args)

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try

    End Sub

    Public Function BeginClear(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLog.BeginClear
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionLogClear)
    End Function

    Public Function EndClear(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelLog.EndClear
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event ClearEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelLog.ClearEvent

    ''' <summary>
    ''' Returns a copy taken under the lock, so callers can enumerate it while entries are being
    ''' added. After Dispose it returns an empty list.
    ''' </summary>
    Public ReadOnly Property Collection As ReadOnlyCollection(Of QuaneVelLogDescriptor) Implements IQuaneVelLog.Collection
        Get
            Dim result As List(Of QuaneVelLogDescriptor) = Nothing
            If Not IsNothing(m_LogCol) Then
                SyncLock m_LogCol
                    result = New List(Of QuaneVelLogDescriptor)(m_LogCol)
                End SyncLock
            Else
                result = New List(Of QuaneVelLogDescriptor)
            End If
            Return result.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property LogActive As Boolean Implements IQuaneVelLog.LogActive
        Get
            Return (m_LogEvent IsNot Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Where PWDebug writes while the log is active: the entry is added at once, on the tracing
    ''' thread, so the lines keep their order.
    ''' </summary>
    Private Sub AddDebugLog(ByVal src As IQuaneVelDescriptor, ByVal dest As IQuaneVelDescriptor, ByVal typ As QuaneVelEnumLogTyp, ByVal desc As String)
        ' Calls the action body directly, with a fresh result nobody waits on, instead of going
        ' through StartAction.
        ActionLogAdd(New ActionParameterResult4(Of IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, String)(New AsyncResult(Of QuaneVelLogDescriptor)(Nothing, Nothing), "", src, dest, typ, desc))
    End Sub

    ''' <summary>
    ''' The first subscriber switches PWDebug tracing on, with AddDebugLog as the place entries are
    ''' written, and removing the last subscriber switches it off. LogActiveEvent fires only on
    ''' these two transitions.
    ''' </summary>
    Public Custom Event LogEvent As EventHandler(Of QuaneVelEventLogDescriptorArgs) Implements IQuaneVelLog.LogEvent
        AddHandler(value As EventHandler(Of QuaneVelEventLogDescriptorArgs))
            Dim setactive As Boolean = False
            setactive = (m_LogEvent Is Nothing)
            m_LogEvent = CType([Delegate].Combine(m_LogEvent, value), EventHandler(Of QuaneVelEventLogDescriptorArgs))
            If setactive Then
                PWDebug.SetDebugActiveState(True, AddressOf AddDebugLog)
                RaiseEvent LogActiveEvent(Me, New QuaneVelEventBaseArgs)
            End If
        End AddHandler
        RemoveHandler(value As EventHandler(Of QuaneVelEventLogDescriptorArgs))
            m_LogEvent = CType([Delegate].Remove(m_LogEvent, value), EventHandler(Of QuaneVelEventLogDescriptorArgs))
            If m_LogEvent Is Nothing Then
                PWDebug.SetDebugActiveState(False)
                RaiseEvent LogActiveEvent(Me, New QuaneVelEventBaseArgs)
            End If
        End RemoveHandler
        RaiseEvent(sender As Object, e As QuaneVelEventLogDescriptorArgs)
            If m_LogEvent IsNot Nothing Then
                m_LogEvent.Invoke(sender, e)
            End If
        End RaiseEvent
    End Event

    Public Event LogActiveEvent As EventHandler(Of QuaneVelEventBaseArgs) Implements IQuaneVelLog.LogActiveEvent
#End Region

#Region "Implementierung IQuaneVelKernel ..."

    Public ReadOnly Property Action As IQuaneVelAction Implements IQuaneVelKernel.Action
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Offers the type to every device. The result is True when at least one device accepted it; an
    ''' exception from any device stops the loop and completes with that exception.
    ''' </summary>
    Private Sub ActionRegisterType(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ex As Exception
            Dim paramresult As ActionParameterResult1(Of Type)
            Dim result As AsyncResult(Of Boolean)
            Dim ok As Boolean = False

            paramresult = CType(state, ActionParameterResult1(Of Type))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing

            Try
                For Each DeviceObject As IQuaneVelDeviceInt In m_DOCol
                    Dim invokeresult As IAsyncResult
                    invokeresult = DeviceObject.BeginRegisterType(paramresult.Result1, Nothing, Nothing)
                    If Not (invokeresult Is Nothing) Then
                        Dim invokeRes As Boolean = DeviceObject.EndRegisterType(invokeresult)
                        If invokeRes Then
                            ok = True
                        End If
                    End If
                Next
            Catch ex2 As Exception
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginRegisterType(ByVal type As System.Type, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelAction.BeginRegisterType
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of Type)(New AsyncResult(Of Boolean)(callback, state), "", type), AddressOf ActionRegisterType)
    End Function

    Public Function EndRegisterType(ByVal asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAction.EndRegisterType
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Each selection action works the same way: it stores the node, Nothing included, raises its
    ''' selection event, and then completes.
    ''' </summary>
    Private Sub ActionSetSelectedCatalogueNode(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelCatalogueNode)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelCatalogueNode))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                m_SelectedCatalogueNode = paramresult.Result1
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent SetSelectedCatalogueNodeEvent(Me, New QuaneVelEventActionCatalogueNodeArgs(paramresult.InvokeId, ok, ex, paramresult.Result1))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetSelectedCatalogueNode(ByVal invokeid As String, ByVal node As IQuaneVelCatalogueNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelCatalogue.BeginSetSelectedCatalogueNode
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelCatalogueNode)(New AsyncResult(Of Boolean)(callback, state), invokeid, node), AddressOf ActionSetSelectedCatalogueNode)
    End Function

    Public Function EndSetSelectedCatalogueNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelCatalogue.EndSetSelectedCatalogueNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Sub ActionSetSelectedClipboardNode(ByVal state As Object)
        Dim ex As Exception
        Dim pcn As IQuaneVelClipboardNode
        Dim paramresult As ActionParameterResult1(Of IQuaneVelClipboardNode)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelClipboardNode))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            pcn = Nothing
            Try
                pcn = paramresult.Result1
                m_SelectedClipboardNode = pcn
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent SetSelectedClipboardNodeEvent(Me, New QuaneVelEventActionClipboardNodeArgs(paramresult.InvokeId, ok, ex, pcn))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetSelectedClipboardNode(ByVal invokeid As String, ByVal node As IQuaneVelClipboardNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelCatalogue.BeginSetSelectedClipboardNode
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelClipboardNode)(New AsyncResult(Of Boolean)(callback, state), invokeid, node), AddressOf ActionSetSelectedClipboardNode)
    End Function

    Public Function EndSetSelectedClipboardNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelCatalogue.EndSetSelectedClipboardNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Sub ActionSetSelectedPlantNode(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelPlantNode)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelPlantNode))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                m_SelectedPlantNode = paramresult.Result1
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent SetSelectedPlantNodeEvent(Me, New QuaneVelEventActionPlantNodeArgs(paramresult.InvokeId, ok, ex, paramresult.Result1))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetSelectedPlantNode(ByVal invokeid As String, ByVal node As IQuaneVelPlantNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelCatalogue.BeginSetSelectedPlantNode
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelPlantNode)(New AsyncResult(Of Boolean)(callback, state), invokeid, node), AddressOf ActionSetSelectedPlantNode)
    End Function

    Public Function EndSetSelectedPlantNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelCatalogue.EndSetSelectedPlantNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Private Sub ActionSetSelectedProjectNode(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelProjectNode)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelProjectNode))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                m_SelectedProjectNode = paramresult.Result1
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent SetSelectedProjectNodeEvent(Me, New QuaneVelEventActionProjectNodeArgs(paramresult.InvokeId, ok, ex, paramresult.Result1))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetSelectedProjectNode(ByVal invokeid As String, ByVal node As IQuaneVelProjectNode, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelCatalogue.BeginSetSelectedProjectNode
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelProjectNode)(New AsyncResult(Of Boolean)(callback, state), invokeid, node), AddressOf ActionSetSelectedProjectNode)
    End Function

    Public Function EndSetSelectedProjectNode(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelCatalogue.EndSetSelectedProjectNode
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public ReadOnly Property Catalogue As IQuaneVelCatalogue Implements IQuaneVelKernel.Catalogue
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Clipboard As IQuaneVelClipboard Implements IQuaneVelKernel.Clipboard
        Get
            Return m_Clipboard
        End Get
    End Property

    Public ReadOnly Property Database As IQuaneVelDatabase Implements IQuaneVelKernel.Database
        Get
            Return PWDB
        End Get
    End Property

    Public ReadOnly Property Diagnosis As IQuaneVelDiagnosis Implements IQuaneVelKernel.Diagnosis
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property ErrorHandler As IQuaneVelErrorHandler Implements IQuaneVelKernel.ErrorHandler
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property LoadAction As IQuaneVelLoadAction Implements IQuaneVelKernel.LoadAction
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Log As IQuaneVelLog Implements IQuaneVelKernel.Log
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Plant As IQuaneVelPlant Implements IQuaneVelKernel.Plant
        Get
            Return m_Plant
        End Get
    End Property

    Public ReadOnly Property Project As IQuaneVelProject Implements IQuaneVelKernel.Project
        Get
            Return m_Project
        End Get
    End Property

    Public ReadOnly Property SelectedCatalogueNode As IQuaneVelCatalogueNode Implements IQuaneVelKernel.SelectedCatalogueNode
        Get
            Return m_SelectedCatalogueNode
        End Get
    End Property

    Public ReadOnly Property SelectedClipboardNode As IQuaneVelClipboardNode Implements IQuaneVelKernel.SelectedClipboardNode
        Get
            Return m_SelectedClipboardNode
        End Get
    End Property

    Public ReadOnly Property SelectedPlantNode As IQuaneVelPlantNode Implements IQuaneVelKernel.SelectedPlantNode
        Get
            Return m_SelectedPlantNode
        End Get
    End Property

    Public ReadOnly Property SelectedProjectNode As IQuaneVelProjectNode Implements IQuaneVelKernel.SelectedProjectNode
        Get
            Return m_SelectedProjectNode
        End Get
    End Property

    ' Selection changed on catalogue views ...
    Public Event SetSelectedCatalogueNodeEvent As EventHandler(Of QuaneVelEventActionCatalogueNodeArgs) Implements IQuaneVelKernel.SetSelectedCatalogueNodeEvent
    ' Selection changed within clipboard view.
    Public Event SetSelectedClipboardNodeEvent As EventHandler(Of QuaneVelEventActionClipboardNodeArgs) Implements IQuaneVelKernel.SetSelectedClipboardNodeEvent
    ' Selection changed within plant view.
    Public Event SetSelectedPlantNodeEvent As EventHandler(Of QuaneVelEventActionPlantNodeArgs) Implements IQuaneVelKernel.SetSelectedPlantNodeEvent
    ' Selection changed within project view.
    Public Event SetSelectedProjectNodeEvent As EventHandler(Of QuaneVelEventActionProjectNodeArgs) Implements IQuaneVelKernel.SetSelectedProjectNodeEvent

    ' Event: TransactionEnd
    Public Event TransactionEndEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelKernel.TransactionEndEvent
    ' Event: TransactionStart
    Public Event TransactionStartEvent As EventHandler(Of QuaneVelEventBeforeActionBaseArgs) Implements IQuaneVelKernel.TransactionStartEvent

    Public ReadOnly Property UpdateManager As IQuaneVelUpdateManager Implements IQuaneVelKernel.UpdateManager
        Get
            Return m_UpdateManager
        End Get
    End Property

    Public ReadOnly Property UserInterface As IQuaneVelUIKernel Implements IQuaneVelKernel.UserInterface
        Get
            Return PWPOUiKernel
        End Get
    End Property

    Public ReadOnly Property UserName As String Implements IQuaneVelKernel.UserName
        Get
            Return PWUA.UserName
        End Get
    End Property

    ''' <summary>
    ''' Value taken at login during start-up; it does not follow later changes of PWUA's role.
    ''' </summary>
    Public ReadOnly Property UserRole As QuaneVelEnumUserRole Implements IQuaneVelKernel.UserRole
        Get
            Return m_UserRole
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Start-up order matters. The UI kernel and system information come first, since every
    ''' later step reads QuaneVelSystemInformation. Then come the database, user authentication
    ''' with login, reading the catalogue file, loading the device objects, and last building or
    ''' scanning the catalogue. A login that gives role None fails start-up.
    ''' </summary>
    Private Sub ActionInitialise(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelUIKernel)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim invokeresult As IAsyncResult

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelUIKernel))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                Dim devcatxml As clsXml = Nothing
                Dim devcatversion As String = ""

                PWPOUiKernel = paramresult.Result1
                ' The UI kernel must also implement IQuaneVelGUIThreadInvoker. A kernel that does
                ' not makes this cast throw, which fails start-up with that exception.
                PWPOGuiInvoke = CType(paramresult.Result1, IQuaneVelGUIThreadInvoker)

                ' Load common variables ...
                SharedVariables.Initialize(PWBO)

                ' Every file path below is built from this object's CommonAppSettingsPath, so it
                ' must be set first.
                QuaneVelSystemInformation = PWPOUiKernel.SystemInformation

                MainLanguage = New clsLanguage(QuaneVelSystemInformation, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", CDEFLANGUAGEID)
                ' The kernel starts in the UI kernel's language.
                MainLanguage.SetLanguageLcid(PWPOUiKernel.Language, False)

                ' Create "common application data\quanevel 4 folder
                Dim strCommonAppPath As String
                strCommonAppPath = QuaneVelSystemInformation.CommonAppSettingsPath
                ' The folder is created and opened to everyone only when it does not exist yet. An
                ' existing folder keeps its permissions.
                If Not System.IO.Directory.Exists(strCommonAppPath) Then

                    ' The well-known world SID is translated to its account, so the rule works
                    ' whatever the account is called in the system's language.
                    Dim everyoneSid As New Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.WorldSid, Nothing)
                    Dim everyoneAccount As Security.Principal.NTAccount = DirectCast(everyoneSid.Translate(GetType(Security.Principal.NTAccount)), Security.Principal.NTAccount)

                    System.IO.Directory.CreateDirectory(strCommonAppPath)
                    Dim directorySecurity As System.Security.AccessControl.DirectorySecurity = System.IO.Directory.GetAccessControl(strCommonAppPath)
                    ' Grants full control to everyone, inherited by subfolders and files, so
                    ' every user can rewrite QUANEVEL.CAT and the safe copy kept there.
                    directorySecurity.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(everyoneAccount, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.InheritanceFlags.ContainerInherit Or System.Security.AccessControl.InheritanceFlags.ObjectInherit, System.Security.AccessControl.PropagationFlags.None, System.Security.AccessControl.AccessControlType.Allow))
                    System.IO.Directory.SetAccessControl(QuaneVelSystemInformation.CommonAppSettingsPath, directorySecurity)

                End If

                ok = True

                ' Read from the local machine key with a default of NO, and compared against YES
                ' without regard to case.
                If clsRegistry.GetRegValue(Microsoft.Win32.Registry.LocalMachine, QuaneVelSystemInformation.LocalMachineRegistryPath, "PWBO", "UpdateManager", "NO").ToString.ToUpper = "YES" Then
                    m_UpdateManager = New Global.PWBO.UpdateManager.clsPWUpdateManager(Me)
                End If

                ' Each component is loaded by name and must then initialise itself with this
                ' kernel. A missing component or a False from its initialise leaves ok False,
                ' which stops every later step that tests ok.
                PWDB = CType(LoadObject("PWDB", "PWID.IQuaneVelDatabase"), IQuaneVelDatabase)
                If PWDB Is Nothing Then ok = False
                PWDBInt = CType(PWDB, IQuaneVelDatabaseInt)

                If ok Then
                    invokeresult = PWDBInt.BeginInitialise(PWBO, Nothing, Nothing)
                    If Not (invokeresult Is Nothing) Then
                        ok = PWDBInt.EndInitialise(invokeresult)
                    Else
                        ok = False
                    End If
                End If

                If ok Then
                    PWUA = CType(LoadObject("PWUA", "PWID.IQuaneVelUserAuthentication"), IQuaneVelUserAuthenticationInt)
                    If PWUA Is Nothing Then ok = False
                    If ok Then
                        invokeresult = PWUA.BeginInitialise(PWBO, Nothing, Nothing)
                        If Not (invokeresult Is Nothing) Then
                            ok = PWUA.EndInitialise(invokeresult)
                        Else
                            ok = False
                        End If
                    End If

                    If ok Then
                        invokeresult = PWUA.BeginLogin(Nothing, Nothing)
                        If Not (invokeresult Is Nothing) Then
                            ok = PWUA.EndLogin(invokeresult)
                        Else
                            ok = False
                        End If
                        ' A login that succeeds but yields role None also fails start-up.
                        If ok Then
                            m_UserRole = PWUA.UserRole
                            If m_UserRole = QuaneVelEnumUserRole.None Then
                                ok = False
                            End If
                        End If
                    End If
                End If

                ' rescanCatalogue True means a full catalogue scan follows instead of loading
                ' the file.
                Dim rescanCatalogue As Boolean = False

                ' Load Catalogue Attributes correctness information ...
                If System.IO.File.Exists(QuaneVelSystemInformation.CommonAppSettingsPath & "QUANEVEL.CAT") Then
                    ' The catalogue file is read whether or not the earlier steps succeeded. A
                    ' file that cannot be read or parsed counts as absent.
                    devcatxml = New clsXml
                    Try
                        devcatxml.Load(QuaneVelSystemInformation.CommonAppSettingsPath & "QUANEVEL.CAT")
                    Catch loadEx As Exception
                        devcatxml = Nothing
                    End Try
                End If
                If Not (devcatxml Is Nothing) Then
                    Dim data As String
                    data = devcatxml.GetInformation("QuaneVelCatalogue/QuaneVel/Version", Nothing, "")
                    If data <> CCATALOGUE_VERSION Then
                        ' Old catalogue version in use -> DeviceObjects must create ...
                        devcatxml = Nothing
                    End If
                End If

                ' Load additional persistent data 
                If Not (devcatxml Is Nothing) Then
                    Dim xmlNodes As Xml.XmlElement, xmlNode As Xml.XmlElement
                    ' CatalogueSave writes this list from the same dictionary, so Ids in a file it
                    ' wrote are unique. Dictionary.Add throws on a repeated Id, which would end
                    ' start-up with that exception.
                    SyncLock (m_PersDataCol)
                        m_PersDataCol.Clear()
                        xmlNodes = devcatxml.GetFirstElement("QuaneVelCatalogue/AdditionalNodes", Nothing)
                        xmlNode = devcatxml.GetFirstChildElement(xmlNodes)
                        While Not (xmlNode Is Nothing)
                            Dim xmlNodeData As Xml.XmlElement
                            xmlNodeData = devcatxml.GetFirstElement("NodeData", xmlNode)
                            m_PersDataCol.Add(devcatxml.GetInformationByElement(xmlNode, "Id", ""), devcatxml.GetInformation("Data", xmlNodeData, ""))
                            xmlNode = devcatxml.GetNextElement(xmlNode)
                        End While
                    End SyncLock
                Else
                    rescanCatalogue = True
                End If

                If ok Then
                    If Not (rescanCatalogue) _
                            AndAlso InStr(UCase(System.Environment.CommandLine), "/INITDB") > 0 Then
                        rescanCatalogue = True
                    End If

                End If

                ' Plugt die verfügbaren DeviceObjects ein ...
                If ok Then

                    Dim DeviceObject As IQuaneVelDeviceInt = Nothing
                    Dim deviceobjects As Microsoft.VisualBasic.Collection = Nothing
                    Dim i As Integer

                    ' Each registry section under PWDO names one device object. If none is found,
                    ' a message is shown and start-up then fails, because m_DOCol stays empty.
                    deviceobjects = clsRegistry.EnumerateSections(Microsoft.Win32.Registry.LocalMachine, QuaneVelSystemInformation.LocalMachineRegistryPath & "\PWDO")
                    If deviceobjects Is Nothing Then deviceobjects = New Microsoft.VisualBasic.Collection()
                    If deviceobjects.Count = 0 Then
                        ShowMessage(ERR_NO_PWDO_FOUND, QuaneVelEnumMessageTypes.Information, CLng(0), "")
                    End If

                    For i = 1 To deviceobjects.Count

                        ' Each section name is loaded as PWDO\ plus the name, with IQuaneVelDevice
                        ' as the expected interface, and then cast to the internal device
                        ' interface.
                        DeviceObject = CType(LoadObject("PWDO\" + deviceobjects.Item(i), "PWID.IQuaneVelDevice"), IQuaneVelDeviceInt)
                        If Not (DeviceObject Is Nothing) Then
                            invokeresult = DeviceObject.BeginInitialise(PWBO, Nothing, Nothing)
                            If Not (invokeresult Is Nothing) Then
                                ' A device that fails to load or initialise is skipped without a
                                ' message, and start-up goes on with the rest.
                                If DeviceObject.EndInitialise(invokeresult) Then

                                    m_DOCol.Add(DeviceObject)

                                    ' The question is asked only until the first Yes, since
                                    ' rescanCatalogue then stays True. A No keeps the stored
                                    ' catalogue even for that device.
                                    If Not (rescanCatalogue) Then
                                        If DeviceObject.CatalogueUpdateRequired Then
                                            If ShowMessage(MSG_DEVICECAT_CHANGED_START_SCAN, QuaneVelEnumMessageTypes.YesNo Or QuaneVelEnumMessageTypes.Question, CLng(0), "") = QuaneVelEnumMessageReturn.Yes Then
                                                ' Device requires cat generation and admin accepts catalogue update ...
                                                rescanCatalogue = True
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Start-up needs at least one working device.
                    ok = m_DOCol.Count > 0
                End If

                If ok Then
                    ' The plant, project and clipboard are created only after the devices have
                    ' loaded.
                    m_Plant = New clsPlant
                    m_Project = New clsProject
                    m_Clipboard = New clsProjectClipboard
                End If


                ' Without a rescan, the stored catalogue is loaded even when start-up has failed.
                ' With no working devices, nothing matches and the catalogue stays empty.
                If Not rescanCatalogue Then

                    ' All project node objects have to retrieve new data from
                    ' their representative devices. ReCreation of the ProjectTree
                    ' is necessary afterwards.
                    LoadDeviceCatalogue(devcatxml)

                ElseIf ok Then
                    ' Catalogue is not uptodate and DO reported update is allowed
                    ' Scan Devices ...
                    Dim invokeid As String
                    invokeid = clsGuid.GetGuid(False)
                    ' The scan runs through the public Begin and End pair. End waits for the whole
                    ' device chain, so start-up finishes only after every device has answered. A
                    ' vetoed, blocked or cancelled scan fails start-up.
                    invokeresult = PWBOAction.BeginScanDeviceCatalogue(invokeid, Nothing, Nothing)
                    If invokeresult Is Nothing Then
                        ok = False
                    Else
                        ok = PWBOAction.EndScanDeviceCatalogue(invokeresult)
                    End If
                End If

            Catch ex2 As Exception
                PWDebug.TraceActionException(Me, ex2)
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try

    End Sub

    Public Function BeginInitialise(ByVal kernel As IQuaneVelUIKernel, ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelUIKernel)(New AsyncResult(Of Boolean)(callback, state), "", kernel), AddressOf ActionInitialise)
    End Function
    Public Function EndInitialise(ByVal asyncResult As System.IAsyncResult) As Boolean
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Writes the catalogue on request. Any write error completes the result with that exception.
    ''' </summary>
    Private Sub ActionSaveDeviceCatalogue(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ex As Exception
            Dim paramresult As ActionParameter
            Dim result As AsyncResult(Of Boolean)
            Dim ok As Boolean = False

            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                CatalogueSave()
                ok = True
            Catch e As Exception
                ex = e
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex2 As Exception
            PWDebug.ShowException(ex2)
        End Try
    End Sub

    Public Function BeginSaveDeviceCatalogue(ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelKernelInt.BeginSaveDeviceCatalogue
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionSaveDeviceCatalogue)
    End Function
    Public Function EndSaveDeviceCatalogue(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelKernelInt.EndSaveDeviceCatalogue
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Builds a plant node from persisted data under the given parent and adds it to the plant. The
    ''' invoke id given to AddNode is always empty, because BeginCreatePlantNodeFromBlob passes an
    ''' empty one.
    ''' </summary>
    Private Sub ActionCreatePlantNodeFromBlob(ByVal state As Object)
        Try
            PWDebug.TraceIn()
            Dim ex As Exception
            Dim Node As IQuaneVelPlantNode
            Dim paramresult As ActionParameterResult2(Of IQuaneVelPlantNode, IQuaneVelPersistentDataItem)
            Dim result As AsyncResult(Of IQuaneVelPlantNode)
            Dim ok As Boolean = False

            paramresult = CType(state, ActionParameterResult2(Of IQuaneVelPlantNode, IQuaneVelPersistentDataItem))
            result = CType(paramresult.AsyncResult, AsyncResult(Of IQuaneVelPlantNode))
            ex = Nothing

            Node = Nothing
            Try
                Node = New clsPlantNode(paramresult.Result1, paramresult.Result2)
                CType(m_Plant, clsPlant).AddNode(paramresult.InvokeId, Node)
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(Node, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginCreatePlantNodeFromBlob(ByVal parent As IQuaneVelPlantNode, ByVal data As IQuaneVelPersistentDataItem, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelKernelInt.BeginCreatePlantNodeFromBlob
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of IQuaneVelPlantNode, IQuaneVelPersistentDataItem)(New AsyncResult(Of IQuaneVelPlantNode)(callback, state), "", parent, data), AddressOf ActionCreatePlantNodeFromBlob)
    End Function
    Public Function EndCreatePlantNodeFromBlob(ByVal asyncResult As IAsyncResult) As IQuaneVelPlantNode Implements IQuaneVelKernelInt.EndCreatePlantNodeFromBlob
        Return AsyncResultFactory.EndAction(Of IQuaneVelPlantNode)(asyncResult)
    End Function

    ''' <summary>
    ''' Acts only when the requested LCID differs from the current one. The LCID that MainLanguage
    ''' reports after the change goes to user authentication, the database and each device. Those
    ''' requests are started and not awaited, so the result does not show whether they switched.
    ''' </summary>
    Private Sub ActionSetLanguage(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of Integer)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim DeviceObject As IQuaneVelDeviceInt

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of Integer))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing

            Try
                If paramresult.Result1 <> MainLanguage.SelectedLCID Then
                    MainLanguage.SetLanguageLcid(paramresult.Result1, False)
                    PWUA.BeginSetLanguage(MainLanguage.SelectedLCID, Nothing, Nothing)
                    PWDBInt.BeginSetLanguage(MainLanguage.SelectedLCID, Nothing, Nothing)
                    For Each DeviceObject In m_DOCol
                        DeviceObject.BeginSetLanguage(MainLanguage.SelectedLCID, Nothing, Nothing)
                    Next
                End If

                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetLanguage(ByVal languageid As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelKernelInt.BeginSetLanguage
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid), AddressOf ActionSetLanguage)
    End Function

    Public Function EndSetLanguage(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelKernelInt.EndSetLanguage
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Saves the catalogue first, while QuaneVelSystemInformation is still set, since
    ''' CatalogueSave builds its path from it. Each device object gets up to 1000 ms to finish
    ''' terminating, polled every 10 ms, and then the next one starts without End being called.
    ''' A failing component is ignored so every one still gets the request.
    ''' </summary>
    Private Sub ActionTerminate(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameter
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean
        Dim invokeresult As IAsyncResult
        Dim DeviceObject As IQuaneVelDeviceInt
        Dim pm As clsPerformanceTime
        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))

            ex = Nothing

            Try
                ' Wenn das Catalogue neu aufgebaut werden musste, und die BOs seit den letzten Speichervorgang nicht verändert wurden 
                If m_CatalogueChanged Then
                    CatalogueSave()
                End If
                PWPOUiKernel = Nothing

                If Not (PWUA Is Nothing) Then
                    Try
                        ' The authentication component is asked to terminate without waiting for
                        ' it, and any exception is ignored.
                        PWUA.BeginTerminate(Nothing, Nothing)
                    Catch ex2 As Exception
                    End Try
                    PWUA = Nothing
                End If

                For Each DeviceObject In m_DOCol
                    Try
                        invokeresult = DeviceObject.BeginTerminate(Nothing, Nothing)
                        If Not (invokeresult Is Nothing) Then
                            pm = New clsPerformanceTime
                            pm.SetStart()
                            Do 'Terminate hat bis zu 1000 MS Zeit
                                ' The check follows each 10 ms sleep. Example: a device that
                                ' finishes after 230 ms ends its wait at the next check, between
                                ' 230 and 240 ms.
                                If invokeresult.IsCompleted Then Exit Do
                                System.Threading.Thread.Sleep(10)
                            Loop Until pm.TimeElapstMS >= 1000

                        End If
                    Catch ex3 As Exception
                    End Try
                Next

                QuaneVelSystemInformation = Nothing

                If Not (m_UpdateManager Is Nothing) Then
                    CType(m_UpdateManager, clsBase).Dispose()
                    m_UpdateManager = Nothing
                End If

                ok = True
            Catch ex4 As Exception
                ex = ex4
            End Try

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex5 As Exception
            PWDebug.ShowException(ex5)
        End Try
    End Sub

    Public Function BeginTerminate(ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements IQuaneVelKernelInt.BeginTerminate
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionTerminate)
    End Function
    Public Sub EndTerminate(ByVal asyncResult As System.IAsyncResult) Implements IQuaneVelKernelInt.EndTerminate
        AsyncResultFactory.EndActionBool(asyncResult)
    End Sub

    ''' <summary>
    ''' Returns a copy of the device list, taken without a lock. After Dispose it returns an empty
    ''' list.
    ''' </summary>
    Public ReadOnly Property DeviceObjectCollection As ReadOnlyCollection(Of IQuaneVelDeviceInt) Implements IQuaneVelKernelInt.DeviceObjectCollection
        Get
            Dim result As List(Of IQuaneVelDeviceInt) = Nothing
            If Not IsNothing(m_DOCol) Then
                result = New List(Of IQuaneVelDeviceInt)(m_DOCol)
            Else
                result = New List(Of IQuaneVelDeviceInt)
            End If
            Return result.AsReadOnly
        End Get
    End Property

    Public ReadOnly Property Language As Integer Implements IQuaneVelKernelInt.Language
        Get
            Return MainLanguage.SelectedLCID
        End Get
    End Property

    Public ReadOnly Property UserAuthentication As IQuaneVelUserAuthenticationInt Implements IQuaneVelKernelInt.UserAuthentication
        Get
            Return PWUA
        End Get
    End Property

#Region "IQuaneVelErrorHandler ..."
    Private Event ErrorLog_AcknowledgeEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelErrorHandler.AcknowledgeEvent

    ''' <summary>
    ''' Acknowledge changes no state; it only raises AcknowledgeEvent.
    ''' </summary>
    Private Sub ActionErrorLog_Acknowledge(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameter
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False
            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try
            RaiseEvent ErrorLog_AcknowledgeEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Private Function ErrorLog_BeginAcknowledge(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelErrorHandler.BeginAcknowledge
        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionErrorLog_Acknowledge)
    End Function
    Private Function ErrorLog_EndAcknowledge(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelErrorHandler.EndAcknowledge
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function
    Private Event ErrorLog_AddEvent As EventHandler(Of QuaneVelEventActionErrorDescriptorArgs) Implements IQuaneVelErrorHandler.AddEvent
    ''' <summary>
    ''' Drains the queue of pending error entries, after first queuing any entry carried in its own
    ''' parameter. Whichever call holds the lock moves every queued entry, in order, into
    ''' m_ErrorCol, raises AddEvent for each, and completes that entry's own result, so one run may
    ''' complete the results of several callers. A call that finds the queue already empty does
    ''' nothing.
    ''' </summary>
    Private Sub ActionErrorLog_Add(ByVal state As Object)
        Dim paramresult As ActionParameterResult1(Of QuaneVelErrorDescriptor)
        Dim ex As Exception
        Dim ok As Boolean
        Dim errorItem As clsErrorItem
        Try
            PWDebug.TraceIn()
            ' TryCast gives Nothing when ErrorLog_BeginAdd has already queued the entry itself, so
            ' nothing extra is queued here.
            paramresult = TryCast(state, ActionParameterResult1(Of QuaneVelErrorDescriptor))

            SyncLock m_OpenErrorList
                If Not (paramresult Is Nothing) Then
                    m_OpenErrorList.Add(New clsErrorItem(paramresult.InvokeId, paramresult.Result1, CType(paramresult.AsyncResult, AsyncResult(Of QuaneVelErrorDescriptor))))
                End If

                Do While m_OpenErrorList.Count > 0
                    errorItem = m_OpenErrorList.Item(0)
                    ok = False
                    ex = Nothing
                    m_OpenErrorList.RemoveAt(0)

                    Try
                        SyncLock m_ErrorCol
                            m_ErrorCol.Add(errorItem.Err)
                        End SyncLock
                        ok = True
                    Catch Exp As Exception
                        ex = Exp
                    End Try

                    Try
                        RaiseEvent ErrorLog_AddEvent(Me, New QuaneVelEventActionErrorDescriptorArgs(errorItem.Invokeid, ok, ex, errorItem.Err))
                    Catch
                    End Try

                    If Not (ex Is Nothing) Then
                        errorItem.Result.SetAsCompleted(ex, False)
                    Else
                        errorItem.Result.SetAsCompleted(errorItem.Err, False)
                    End If
                Loop
            End SyncLock

            PWDebug.TraceOut(Nothing)
        Catch ex2 As Exception
            PWDebug.ShowException(ex2)
        End Try
    End Sub

    ''' <summary>
    ''' Queues the entry without blocking the caller for long. If the queue lock comes free within
    ''' 1000 ms, the entry goes straight into m_OpenErrorList and the action starts with no
    ''' parameter, only to drain the queue. Otherwise the entry travels in the action's parameter
    ''' and is queued once the action gets the lock. The returned result completes when the entry
    ''' reaches m_ErrorCol.
    ''' </summary>
    Private Function ErrorLog_BeginAdd(ByVal invokeid As String, ByVal src As IQuaneVelDescriptor, ByVal desc As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelErrorHandler.BeginAdd
        Dim result As AsyncResult(Of QuaneVelErrorDescriptor) = Nothing
        Try
            PWDebug.TraceIn()
            Dim paramresult As ActionParameterResult1(Of QuaneVelErrorDescriptor) = Nothing
            result = New AsyncResult(Of QuaneVelErrorDescriptor)(callback, state)
            If Monitor.TryEnter(m_OpenErrorList, 1000) Then
                Try
                    m_OpenErrorList.Add(New clsErrorItem(invokeid, New QuaneVelErrorDescriptor(src, desc), result))
                Catch addEx As Exception
                Finally
                    Monitor.Exit(m_OpenErrorList)
                End Try
            Else
                paramresult = New ActionParameterResult1(Of QuaneVelErrorDescriptor)(result, invokeid, New QuaneVelErrorDescriptor(src, desc))
            End If
            If Not (result Is Nothing) Then
                AsyncResultFactory.StartAction(paramresult, AddressOf ActionErrorLog_Add)
            End If
            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return result
    End Function
    Private Function ErrorLog_EndAdd(ByVal asyncResult As IAsyncResult) As QuaneVelErrorDescriptor Implements IQuaneVelErrorHandler.EndAdd
        Return AsyncResultFactory.EndAction(Of QuaneVelErrorDescriptor)(asyncResult)
    End Function
    Private Sub ActionErrorLog_Clear(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameter
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False
            paramresult = CType(state, ActionParameter)
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                SyncLock m_ErrorCol
                    m_ErrorCol.Clear()
                End SyncLock

                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try
            RaiseEvent ErrorLog_ClearEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Private Function ErrorLog_BeginClear(ByVal invokeid As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelErrorHandler.BeginClear

        Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), invokeid), AddressOf ActionErrorLog_Clear)

    End Function
    Private Function ErrorLog_EndClear(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelErrorHandler.EndClear
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function
    Private Event ErrorLog_ClearEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelErrorHandler.ClearEvent

    ''' <summary>
    ''' Returns a copy taken under the lock. After Dispose it returns an empty list.
    ''' </summary>
    Private ReadOnly Property ErrorLog_Collection() As ReadOnlyCollection(Of QuaneVelErrorDescriptor) Implements IQuaneVelErrorHandler.Collection
        Get
            Dim result As List(Of QuaneVelErrorDescriptor) = Nothing
            If Not IsNothing(m_ErrorCol) Then
                SyncLock m_ErrorCol
                    result = New List(Of QuaneVelErrorDescriptor)(m_ErrorCol)
                End SyncLock
            Else
                result = New List(Of QuaneVelErrorDescriptor)
            End If
            Return result.AsReadOnly
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Handler for the ChangedEvent of every catalogue node. The flag makes ActionTerminate write
    ''' the catalogue.
    ''' </summary>
    Public Sub CatalogueNode_Changed(ByVal sender As Object, ByVal e As QuaneVelEventBaseArgs)
        m_CatalogueChanged = True
    End Sub


#Region "IQuaneVelLoadAction ..."
    Public Event AddActionProviderEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelLoadAction.AddActionProviderEvent

    ''' <summary>
    ''' A provider already in the list is refused with False rather than an exception, so each
    ''' provider runs at most once per load.
    ''' </summary>
    Private Sub ActionAddActionProvider(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelAsyncActionProvider)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelAsyncActionProvider))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                If Not (m_LoadActionCol.Contains(paramresult.Result1)) Then
                    m_LoadActionCol.Add(paramresult.Result1)
                    ok = True
                End If
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent AddActionProviderEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginAddActionProvider(ByVal invokeid As String, ByVal provider As IQuaneVelAsyncActionProvider, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLoadAction.BeginAddActionProvider
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelAsyncActionProvider)(New AsyncResult(Of Boolean)(callback, state), invokeid, provider), AddressOf ActionAddActionProvider)
    End Function

    Public Function EndAddActionProvider(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelLoadAction.EndAddActionProvider
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event RemoveActionProviderEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelLoadAction.RemoveActionProviderEvent

    ''' <summary>
    ''' Removing a provider that is not in the list completes with False.
    ''' </summary>
    Private Sub ActionRemoveActionProvider(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelAsyncActionProvider)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelAsyncActionProvider))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                If m_LoadActionCol.Contains(paramresult.Result1) Then
                    m_LoadActionCol.Remove(paramresult.Result1)
                    ok = True
                End If
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent RemoveActionProviderEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginRemoveActionProvider(ByVal invokeid As String, ByVal provider As IQuaneVelAsyncActionProvider, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLoadAction.BeginRemoveActionProvider
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelAsyncActionProvider)(New AsyncResult(Of Boolean)(callback, state), invokeid, provider), AddressOf ActionRemoveActionProvider)
    End Function

    Public Function EndRemoveActionProvider(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelLoadAction.EndRemoveActionProvider
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    ''' <summary>
    ''' Looks up data by descriptor Id. An unknown Id yields an empty string, and the event's
    ''' success flag is False both for an unknown Id and for stored empty data.
    ''' </summary>
    Private Sub ActionGetPersistentData(ByVal state As Object)
        Dim data As String
        Dim ex As Exception
        Dim paramresult As ActionParameterResult1(Of IQuaneVelDescriptor)
        Dim result As AsyncResult(Of String)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult1(Of IQuaneVelDescriptor))
            result = CType(paramresult.AsyncResult, AsyncResult(Of String))
            ex = Nothing

            data = ""
            Try
                SyncLock m_PersDataCol
                    If Not m_PersDataCol.TryGetValue(paramresult.Result1.Id, data) Then
                        data = ""
                    End If
                End SyncLock
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent GetPersistentDataEvent(Me, New QuaneVelEventActionPersistentDataArgs(paramresult.InvokeId, data <> "", ex, data))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(data, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginGetPersistentData(ByVal invokeid As String, ByVal Descriptor As IQuaneVelDescriptor, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLoadAction.BeginGetPersistentData
        Return AsyncResultFactory.StartAction(New ActionParameterResult1(Of IQuaneVelDescriptor)(New AsyncResult(Of String)(callback, state), invokeid, Descriptor), AddressOf ActionGetPersistentData)
    End Function

    Public Function EndGetPersistentData(ByVal asyncResult As IAsyncResult) As String Implements IQuaneVelLoadAction.EndGetPersistentData
        Return AsyncResultFactory.EndActionString(asyncResult)
    End Function

    Public Event GetPersistentDataEvent As EventHandler(Of QuaneVelEventActionPersistentDataArgs) Implements IQuaneVelLoadAction.GetPersistentDataEvent

    ''' <summary>
    ''' Keyed by descriptor Id, and an existing value is replaced. CatalogueSave writes the
    ''' dictionary into the AdditionalNodes list of QUANEVEL.CAT, and start-up reads it back.
    ''' </summary>
    Private Sub ActionSetPersistentData(ByVal state As Object)
        Dim ex As Exception
        Dim paramresult As ActionParameterResult2(Of IQuaneVelDescriptor, String)
        Dim result As AsyncResult(Of Boolean)
        Dim ok As Boolean

        Try
            PWDebug.TraceIn()
            ok = False

            paramresult = CType(state, ActionParameterResult2(Of IQuaneVelDescriptor, String))
            result = CType(paramresult.AsyncResult, AsyncResult(Of Boolean))
            ex = Nothing

            Try
                ' Setting data does not set m_CatalogueChanged. The value reaches QUANEVEL.CAT at
                ' the next CatalogueSave, which runs after a successful scan, on
                ' BeginSaveDeviceCatalogue, or at a terminate after a catalogue node changed.
                SyncLock m_PersDataCol
                    If m_PersDataCol.ContainsKey(paramresult.Result1.Id) Then
                        m_PersDataCol.Remove(paramresult.Result1.Id)
                    End If
                    m_PersDataCol.Add(paramresult.Result1.Id, paramresult.Result2)
                End SyncLock
                ok = True
            Catch ex2 As Exception
                ex = ex2
            End Try

            RaiseEvent SetPersistentDataEvent(Me, New QuaneVelEventActionBaseArgs(paramresult.InvokeId, ok, ex))

            If Not (ex Is Nothing) Then
                result.SetAsCompleted(ex, False)
            Else
                result.SetAsCompleted(ok, False)
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex3 As Exception
            PWDebug.ShowException(ex3)
        End Try
    End Sub

    Public Function BeginSetPersistentData(ByVal invokeid As String, ByVal Descriptor As IQuaneVelDescriptor, ByVal data As String, ByVal callback As AsyncCallback, ByVal state As Object) As IAsyncResult Implements IQuaneVelLoadAction.BeginSetPersistentData
        Return AsyncResultFactory.StartAction(New ActionParameterResult2(Of IQuaneVelDescriptor, String)(New AsyncResult(Of Boolean)(callback, state), invokeid, Descriptor, data), AddressOf ActionSetPersistentData)
    End Function

    Public Function EndSetPersistentData(ByVal asyncResult As IAsyncResult) As Boolean Implements IQuaneVelLoadAction.EndSetPersistentData
        Return AsyncResultFactory.EndActionBool(asyncResult)
    End Function

    Public Event SetPersistentDataEvent As EventHandler(Of QuaneVelEventActionBaseArgs) Implements IQuaneVelLoadAction.SetPersistentDataEvent

#End Region

#Region "IQuaneVelCatalogue ..."

    ''' <summary>
    ''' Returns a copy taken under the catalogue lock, so it never reflects a half-done swap. After
    ''' Dispose it returns an empty list.
    ''' </summary>
    Private ReadOnly Property CatalogueCollection() As ReadOnlyCollection(Of IQuaneVelCatalogueNode) Implements IQuaneVelCatalogue.Collection
        Get
            Dim result As List(Of IQuaneVelCatalogueNode) = Nothing
            If Not IsNothing(m_CatalogueCol) Then
                SyncLock (m_CatalogueCol)
                    result = New List(Of IQuaneVelCatalogueNode)(m_CatalogueCol)
                End SyncLock
            Else
                result = New List(Of IQuaneVelCatalogueNode)
            End If
            Return result.AsReadOnly
        End Get
    End Property

#End Region

End Class
