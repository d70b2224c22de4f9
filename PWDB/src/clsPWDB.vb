' Implements the project database component: a lock-protected dictionary of persistent data items
' keyed by node id, plus at most one attached clsPWDatabase object. Each public Begin/End pair
' packs its arguments into an action parameter and runs a private Action method through
' AsyncResultFactory.StartAction; that method completes the AsyncResult with either a value or the
' exception it caught. Loading takes two steps. BeginLoadData or BeginLoadTemplate only picks a
' file name into m_Filename, showing a dialog on the GUI thread when the name is empty. The file
' is read later in ActionStartAction, reached through the IQuaneVelAsyncActionProvider interface
' that initialisation registers with the kernel. BeginInitialise has to run first, because it sets
' the kernel, the UI kernel, the system information and the language object that the other actions
' use.
Option Explicit On

Imports System.Collections.ObjectModel
Imports PWUtil5
Imports PWID
Imports PWDB.Classes.Data
Imports PWDB.Classes
Imports PWID.Intern.Interfaces
Imports PWID.Interfaces
Imports PWID.Enumerations

''' <summary>
''' Inherits clsPWBase, whose Boolean-returning Dispose and descriptor id and object type are
''' overridden here.
''' </summary>
Public Class clsPWDB
	Inherits clsPWBase
	Implements IQuaneVelDatabase, IQuaneVelDatabaseInt, IQuaneVelAsyncActionProvider

#Region "Definitionen"
	'XML Projektdaten
	Private Const CPROJ_HEAD As String = "QuaneVelProject"
	Private Const CPROJ_MAIN As String = "QuaneVel"
	Private Const CPROJ_VERSION As String = "Version"
	Private Const CPROJ_CREATORVERSION As String = "CreatorVersion"
	Private Const CPROJ_CREATOR As String = "Creator"
	Private Const CPROJ_CREATORID As String = "CreatorId"

	Private Const CPROJ_NODES As String = "ProjectNodes"
	Private Const CPROJ_NODE As String = "ProjectNode"
	Private Const CPROJ_NODEID As String = "NodeId"
	Private Const CPROJ_NODETYPE As String = "NodeTypeId"
	Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
	Private Const CPROJ_PARENTNODE As String = "ParentNode"

	Private Const CPROJ_DATAELEMENT As String = "NodeData"
	Private Const CPROJ_DATAATTRIBUTE As String = "Data"

	''' <summary>
	''' Language description file name handed to clsLanguage in ActionInitialize.
	''' </summary>
	Private Const LANGDESFILE As String = "PWDBLNG"

#End Region

#Region "Klassenvariablen"
	''' <summary>
	''' Guards replacement and disposal of m_PWDbObject; the dictionary is locked on itself instead,
	''' so the two locks are independent.
	''' </summary>
	Private m_LockObject As New Object

	''' <summary>
	''' Per-node stored data, keyed by node id. Root nodes use "QUANEVEL" as their parent id.
	''' </summary>
	Private m_PersistentCol As Dictionary(Of String, clsPersistentDataItem) = Nothing
	''' <summary>
	''' Loader of the running ActionStartAction; it is kept only for the duration of the load so
	''' CancelAction can reach it, and is cleared in that method's Finally block and on terminate.
	''' </summary>
	Private m_LoadProject As clsLoadProject
	''' <summary>
	''' File chosen by the last load-data or load-template call and read by ActionStartAction; after
	''' a PW4, TPW or TP5 file has been loaded it is cleared, so only other extensions keep their
	''' name.
	''' </summary>
	Private m_Filename As String

	Private m_PWDbObject As clsPWDatabase = Nothing

	''' <summary>
	''' Starting folder for the project dialogs; it begins at the user's Personal folder and moves
	''' only when a non-template file is chosen or saved.
	''' </summary>
	Private m_LastDirectory As String

#End Region

#Region "Klasseninterfaceimplementationen"

	Public Sub New()
		MyBase.New()

		m_PersistentCol = New Dictionary(Of String, clsPersistentDataItem)
		m_LastDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)

		SetLanguage()
	End Sub

	''' <summary>
	''' The database object is disposed only when disposing is True, but the references to it and to
	''' the dictionary are dropped in both cases before the base class runs.
	''' </summary>
	Protected Overrides Function Dispose(disposing As Boolean) As Boolean
		If disposing Then
			SyncLock m_LockObject
				If (Not m_PWDbObject Is Nothing) Then
					m_PWDbObject.Dispose()
					m_PWDbObject = Nothing
				End If
			End SyncLock
		End If

		m_PWDbObject = Nothing
		m_PersistentCol = Nothing

		Return MyBase.Dispose(disposing)
	End Function

	Private Sub SetLanguage()
		Dim strClassName As String
		strClassName = TypeName(Me)
	End Sub

#End Region

#Region "klassengemeinsame Objektmannipulatorfunktionen"

	''' <summary>
	''' Takes the database reference under the lock and clears the field, then disposes it and
	''' resets each item's data object after the lock is released. Only the caller that obtained the
	''' reference goes on, so two concurrent calls dispose it once. Does nothing when no database is
	''' attached.
	''' </summary>
	Friend Sub CloseDatabase()
		Dim objPWDb As clsPWDatabase
		Dim obj As clsPersistentDataItem
		If (Not m_PWDbObject Is Nothing) Then
			SyncLock m_LockObject
				objPWDb = m_PWDbObject
				m_PWDbObject = Nothing
			End SyncLock
			If (Not objPWDb Is Nothing) Then
				'Close connection to Database
				objPWDb.Dispose()
				' PersistentCol is a snapshot copy, so the loop is not affected by items added or
				' removed meanwhile.
				For Each obj In PersistentCol
					obj.ResetDataObject()
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Same detach-and-dispose sequence as CloseDatabase, except that with loadflag True every item
	''' first loads all its data; that order matters because the database is disposed right after.
	''' </summary>
	Friend Sub LoadAndCloseDatabase(loadflag As Boolean)
		Dim objPWDb As clsPWDatabase
		Dim obj As clsPersistentDataItem
		If (Not m_PWDbObject Is Nothing) Then
			SyncLock m_LockObject
				objPWDb = m_PWDbObject
				m_PWDbObject = Nothing
			End SyncLock
			If (Not objPWDb Is Nothing) Then
				If (loadflag) Then
					For Each obj In PersistentCol
						obj.LoadAllData()
					Next
				End If
				'Close connection to Database
				objPWDb.Dispose()
				For Each obj In PersistentCol
					obj.ResetDataObject()
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Runs on the GUI thread through GUIThreadInvoker from ActionLoadData. Returns the chosen
	''' path, or an empty string when the dialog is cancelled.
	''' </summary>
	Private Function OpenFileDialog() As String
		Dim strFilename As String = ""

		Using objDialog As New System.Windows.Forms.OpenFileDialog
			With objDialog
				.InitialDirectory = m_LastDirectory
				' Project files form the first filter and template files the second.
				.Filter = "QuaneVel|*.PW5;*.PW4|QuaneVel Template|*.TP5;*.TPW"

				If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
					'Path and Filename
					strFilename = .FileName
					If (strFilename <> "") Then
						' Picking a template does not move m_LastDirectory, so the next project
						' dialog still opens in the project folder.
						If (clsFile.IsTemplateExtension(clsFile.GetExtension(strFilename)) = False) Then
							m_LastDirectory = clsFile.GetPath(strFilename)
						End If
					End If
				End If
			End With
		End Using
		Return strFilename
	End Function

	''' <summary>
	''' Starts in QuaneVel.TemplatePath and applies the same last-directory rule as OpenFileDialog.
	''' </summary>
	Private Function OpenTemplateDialog() As String
		Dim strFilename As String = ""

		Using objDialog As New System.Windows.Forms.OpenFileDialog
			With objDialog
				.InitialDirectory = QuaneVel.TemplatePath
				.Filter = "QuaneVel Template|*.TP5;*.TPW"

				If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
					'Path and Filename
					strFilename = .FileName
					If (strFilename <> "") Then
						If (clsFile.IsTemplateExtension(clsFile.GetExtension(strFilename)) = False) Then
							m_LastDirectory = clsFile.GetPath(strFilename)
						End If
					End If
				End If
			End With
		End Using
		Return strFilename
	End Function

	''' <summary>
	''' A PW4 name is offered with its extension swapped to PW5; for example "C:\a\proj.PW4" loses
	''' its last three characters and becomes "C:\a\proj.PW5". Any other incoming name is not
	''' pre-filled. Returns an empty string on cancel.
	''' </summary>
	Private Function SaveFileDialog(filename As String) As String
		Dim strFilename As String = ""
		Dim strExt As String

		Using objDialog As New System.Windows.Forms.SaveFileDialog
			strExt = clsFile.GetExtension(filename).ToUpper
			With objDialog
				.Filter = "QuaneVel 5.x (*.PW5)|*.PW5|QuaneVel Template (*.TP5)|*.TP5"
				.FilterIndex = 0
				.DefaultExt = "PW5"
				.InitialDirectory = m_LastDirectory

				Select Case strExt
					Case "PW4"
						.FileName = filename.Substring(0, filename.Length - strExt.Length) + "PW5"
				End Select

				If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
					strFilename = .FileName
				End If
			End With
		End Using
		Return strFilename
	End Function

	''' <summary>
	''' After confirmation, a TPW extension is swapped the same way, so "x.TPW" comes back as
	''' "x.TP5". The incoming filename argument is not used to pre-fill the dialog.
	''' </summary>
	Private Function SaveTemplateDialog(filename As String) As String
		Dim strFilename As String = ""
		Dim strExt As String

		Using objDialog As New System.Windows.Forms.SaveFileDialog
			With objDialog
				.InitialDirectory = QuaneVel.TemplatePath
				.DefaultExt = "TP5"
				.Filter = "QuaneVel Template (*.TP5)|*.TP5"
				.FilterIndex = 0

				If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
					strFilename = .FileName
					strExt = clsFile.GetExtension(strFilename).ToUpper

					Select Case strExt
						Case "TPW"
							strFilename = strFilename.Substring(0, strFilename.Length - strExt.Length) + "TP5"
					End Select
				End If
			End With
		End Using
		Return strFilename
	End Function

	''' <summary>
	''' Raises AfterSaveEvent synchronously on the calling thread, with an empty first constructor
	''' argument and the file name last.
	''' </summary>
	Friend Sub OnAfterSaveEvent(name As String, success As Boolean, exception As Exception)
		Dim myArgs As EventArgs.QuaneVelEventActionProjectArgs = New EventArgs.QuaneVelEventActionProjectArgs("", success, exception, name)
		RaiseEvent AfterSaveEvent(Me, myArgs)
	End Sub

	''' <summary>
	''' Raised after a reset and after a load; both callers catch exceptions thrown by the handlers.
	''' </summary>
	Friend Sub OnUpdatedEvent(name As String, success As Boolean, exception As Exception)
		Dim myArgs As EventArgs.QuaneVelEventActionProjectArgs = New EventArgs.QuaneVelEventActionProjectArgs("", success, exception, name)
		RaiseEvent UpdatedEvent(Me, myArgs)
	End Sub

	Friend Sub OnBeforeSaveEvent()
		Dim myArgs As EventArgs.QuaneVelEventBaseArgs = New EventArgs.QuaneVelEventBaseArgs()
		RaiseEvent BeforeSaveEvent(Me, myArgs)
	End Sub

	''' <summary>
	''' Returns False for an unknown id. Only the entry itself is removed; items that name it as
	''' parent stay in the dictionary.
	''' </summary>
	Friend Function RemovePersistentObject(id As String) As Boolean
		Dim boolReturn As Boolean = False

		SyncLock m_PersistentCol
			If (m_PersistentCol.ContainsKey(id)) Then
				m_PersistentCol.Remove(id)

				boolReturn = True
			End If
		End SyncLock
		Return boolReturn
	End Function


	''' <summary>
	''' Disposes the attached database under the lock, then calls ResetData on a snapshot of the
	''' items; the items themselves stay registered.
	''' </summary>
	Friend Sub ResetPersistentData()
		Dim obj As clsPersistentDataItem

		SyncLock m_LockObject
			If (Not m_PWDbObject Is Nothing) Then
				m_PWDbObject.Dispose()
				m_PWDbObject = Nothing
			End If
		End SyncLock

		For Each obj In PersistentCol
			obj.ResetData()
		Next
	End Sub

	''' <summary>
	''' Takes ownership of db: a previously attached database is disposed inside the lock before db
	''' is stored, and passing Nothing simply detaches.
	''' </summary>
	Friend Sub SetPWDatabase(db As clsPWDatabase)
		SyncLock m_LockObject
			If (Not m_PWDbObject Is Nothing) Then
				m_PWDbObject.Dispose()
				m_PWDbObject = Nothing
			End If
			m_PWDbObject = db
		End SyncLock
	End Sub


#End Region

#Region "Eigenschaften & Methoden"

	''' <summary>
	''' Read without the lock; it is Nothing whenever no database is attached.
	''' </summary>
	Friend ReadOnly Property PWDbObject() As clsPWDatabase
		Get
			Return m_PWDbObject
		End Get
	End Property


	''' <summary>
	''' Copies the values under the dictionary lock and returns them read-only; after Dispose it
	''' returns an empty list.
	''' </summary>
	Friend ReadOnly Property PersistentCol() As ReadOnlyCollection(Of clsPersistentDataItem)
		Get
			Dim lstData As List(Of clsPersistentDataItem) = Nothing

			If (Not m_PersistentCol Is Nothing) Then
				SyncLock m_PersistentCol
					lstData = New List(Of clsPersistentDataItem)(m_PersistentCol.Values)
				End SyncLock
			Else
				lstData = New List(Of clsPersistentDataItem)
			End If
			Return lstData.AsReadOnly()
		End Get
	End Property

	''' <summary>
	''' Parent validation runs before the lookup, even when id already exists, so with
	''' validateparent True parents must be registered before their children. For example, adding
	''' "B" with parent "A" before "A" is known throws QuaneVelException; with False, "B" is stored
	''' with parent "A" anyway.
	''' </summary>
	Friend Function GetOrAddPersistentObject(id As String, parentid As String, objecttyp As QuaneVelEnumObjectTyp, pwdoid As String,
												pwdatabase As clsPWDatabase, validateparent As Boolean, sortpos As Integer) As clsPersistentDataItem
		Dim obj As clsPersistentDataItem = Nothing

		SyncLock m_PersistentCol
			' An empty parent id and "QUANEVEL" both mean a root node, and both are stored as
			' "QUANEVEL".
			If (String.IsNullOrEmpty(parentid) = False) AndAlso (parentid <> "QUANEVEL") Then
				If (validateparent) Then
					If (m_PersistentCol.ContainsKey(parentid) = False) Then
						Throw New Exceptions.QuaneVelException("AddPersistentObject: parent <" + parentid + "> undefined")
					End If
				End If
			Else
				'If parent is nothing the object is a root node
				parentid = "QUANEVEL"
			End If

			' A new id creates an item with the given type, sort position and pwdoid. For an
			' existing id only its database is rebound, and the other arguments are ignored.
			If (Not m_PersistentCol.TryGetValue(id, obj)) Then
				obj = New clsPersistentDataItem(id, Nothing, parentid, objecttyp, sortpos, pwdoid, pwdatabase)
				m_PersistentCol.Add(id, obj)
			Else
				obj.SetPWDatabase(pwdatabase)
			End If
		End SyncLock
		Return obj
	End Function

	''' <summary>
	''' Returns Nothing when the id is not registered.
	''' </summary>
	Friend Function GetPersistentObject(id As String) As clsPersistentDataItem
		Dim obj As IQuaneVelPersistentDataItem = Nothing

		SyncLock m_PersistentCol
			m_PersistentCol.TryGetValue(id, obj)
		End SyncLock
		Return CType(obj, clsPersistentDataItem)
	End Function

	''' <summary>
	''' Raises MessageEvent synchronously with the given text.
	''' </summary>
	Friend Sub OnMessage(msg As String)
		Dim myArgs As EventArgs.QuaneVelEventMessageArgs
		myArgs = New EventArgs.QuaneVelEventMessageArgs(msg)
		RaiseEvent [MessageEvent](Me, myArgs)
	End Sub
#End Region

#Region "Interfaceimplementationen"
	Public Event AfterSaveEvent As EventHandler(Of EventArgs.QuaneVelEventActionProjectArgs) Implements IQuaneVelDatabase.AfterSaveEvent
	Public Event BeforeSaveEvent As EventHandler(Of EventArgs.QuaneVelEventBaseArgs) Implements IQuaneVelDatabase.BeforeSaveEvent

#Region "IQuaneVelDatabaseInt"
	Public Event UpdatedEvent As EventHandler(Of EventArgs.QuaneVelEventActionProjectArgs) Implements IQuaneVelDatabaseInt.UpdatedEvent

#Region "asynchrone Methode: IQuaneVelDatabaseInt.AddPersistentObject"

	''' <summary>
	''' The inner Try catches failures of the work and hands them to the caller through
	''' SetAsCompleted. The outer Try only catches failures in unpacking or completing the
	''' AsyncResult, which are shown through PWDebug instead. Every Action method below follows this
	''' pattern.
	''' </summary>
	Private Sub ActionAddPersistentObject(ByVal state As Object)
		Dim inputPara As ActionParameterResult2(Of IQuaneVelDescriptor, IQuaneVelDescriptor)
		Dim ares As AsyncResult(Of IQuaneVelPersistentDataItem)
		Dim ret As IQuaneVelPersistentDataItem
		Dim exObj As Exception

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult2(Of IQuaneVelDescriptor, IQuaneVelDescriptor))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of IQuaneVelPersistentDataItem))

			exObj = Nothing
			ret = Nothing
			Try
				Dim strParentId As String = ""
				Dim strPwdOId As String = ""

				'my rule: an object without parent ist a root node of a device
				'the ident of each root is the deviceobject

				If (Not inputPara.Result2 Is Nothing) Then
					strParentId = inputPara.Result2.Id
				End If
				' Only project nodes carry a pwdoid, namely the id of their catalogue's device
				' object; all other nodes get an empty one.
				If (TypeOf inputPara.Result1 Is IQuaneVelProjectNode) Then
					strPwdOId = CType(inputPara.Result1, IQuaneVelProjectNode).CatalogueObject.DeviceObject.Id
				End If

				' Parent validation is on and no database is attached yet. Sort position 0 is
				' used.
				' Project and plant nodes are stored as Project and Plant, the types the loader and the save look for.
				ret = GetOrAddPersistentObject(inputPara.Result1.Id, strParentId, If(TypeOf inputPara.Result1 Is IQuaneVelProjectNode, QuaneVelEnumObjectTyp.Project, If(TypeOf inputPara.Result1 Is IQuaneVelPlantNode, QuaneVelEnumObjectTyp.Plant, inputPara.Result1.ObjectTyp)), strPwdOId, Nothing, True, 0)


			Catch ex As Exception
				exObj = ex
			End Try
			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	''' <summary>
	''' The result type is IQuaneVelPersistentDataItem, matching the cast in
	''' ActionAddPersistentObject and EndAddPersistentObject.
	''' </summary>
	Public Function BeginAddPersistentObject(descriptor As IQuaneVelDescriptor, parent As IQuaneVelDescriptor, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginAddPersistentObject
		Dim inputPara As ActionParameterResult2(Of IQuaneVelDescriptor, IQuaneVelDescriptor)
		inputPara = New ActionParameterResult2(Of IQuaneVelDescriptor, IQuaneVelDescriptor)(New AsyncResult(Of IQuaneVelPersistentDataItem)(callback, state), "", descriptor, parent)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionAddPersistentObject)
	End Function
	''' <summary>
	''' Without a parent descriptor the node is stored as a root.
	''' </summary>
	Public Function BeginAddPersistentObject(descriptor As IQuaneVelDescriptor, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginAddPersistentObject
		Return BeginAddPersistentObject(descriptor, Nothing, callback, state)
	End Function

	Public Function EndAddPersistentObject(asyncResult As System.IAsyncResult) As IQuaneVelPersistentDataItem Implements IQuaneVelDatabaseInt.EndAddPersistentObject
		Return AsyncResultFactory.EndAction(Of IQuaneVelPersistentDataItem)(asyncResult)
	End Function
#End Region


#Region "asynchrone Methode: IQuaneVelDatabaseInt.RemovePersistentObject"

	''' <summary>
	''' When a database is attached, the node is removed there as a root node first, even if the
	''' dictionary has no such id. The result is False when the id was not registered.
	''' </summary>
	Private Sub ActionRemovePersistentObject(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of IQuaneVelDescriptor)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of IQuaneVelDescriptor))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))


			exObj = Nothing
			ret = False
			Try
				SyncLock m_LockObject
					If (Not m_PWDbObject Is Nothing) Then
						m_PWDbObject.RemoveRootNode(inputPara.Result1.Id)
					End If
				End SyncLock
				ret = RemovePersistentObject(inputPara.Result1.Id)
			Catch ex As Exception
				exObj = ex
			End Try

			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	''' <summary>
	''' The result is a Boolean AsyncResult, read back by EndRemovePersistentObject.
	''' </summary>
	Public Function BeginRemovePersistentObject(descriptor As IQuaneVelDescriptor, callback As AsyncCallback, state As Object) As IAsyncResult Implements IQuaneVelDatabaseInt.BeginRemovePersistentObject
		Dim inputPara As ActionParameterResult1(Of IQuaneVelDescriptor)
		inputPara = New ActionParameterResult1(Of IQuaneVelDescriptor)(New AsyncResult(Of Boolean)(callback, state), "", descriptor)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionRemovePersistentObject)
	End Function

	Public Function EndRemovePersistentObject(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndRemovePersistentObject
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function
#End Region

#Region "asynchrone Methode: IQuaneVelDatabaseInt.Initialize"

	''' <summary>
	''' Each step depends on the one before it: the UI kernel comes from PWBO, the system
	''' information from the UI kernel, and the language object from the system information. The
	''' result is True only if all of them succeed, and a failure partway leaves the earlier fields
	''' set.
	''' </summary>
	Private Sub ActionInitialize(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of IQuaneVelKernel)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of IQuaneVelKernel))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				PWBO = inputPara.Result1
				PWPOUiKernel = PWBO.UserInterface
				QuaneVel = PWPOUiKernel.SystemInformation
				MainLanguage = New clsLanguage(QuaneVel, LANGDESFILE, "PWHLPGER.CHM", "GER", "Deutsch", 1031)
				MainLanguage.SetLanguageLcid(PWPOUiKernel.Language, False)
				PWBOInt = CType(PWBO, IQuaneVelKernelInt)
				' Registers this object as an action provider so the kernel can start
				' ActionStartAction; the Begin call is not waited for and gets no callback.
				PWBO.BeginAddActionProvider(clsGuid.GetGuid(False), Me, Nothing, Nothing)
				ret = True
			Catch ex As Exception
				exObj = ex
			End Try
			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub


	Public Function BeginInitialise(kernel As IQuaneVelKernel, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginInitialise
		Dim inputPara As ActionParameterResult1(Of IQuaneVelKernel)
		inputPara = New ActionParameterResult1(Of IQuaneVelKernel)(New AsyncResult(Of Boolean)(callback, state), "", kernel)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionInitialize)
	End Function

	''' <summary>
	''' A False result or a rethrown failure means the fields set in ActionInitialize may be
	''' incomplete.
	''' </summary>
	Public Function EndInitialise(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndInitialise
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region

	''' <summary>
	''' Needs BeginInitialise to have finished, because MainLanguage is created there.
	''' </summary>
	Public ReadOnly Property Language As Integer Implements IQuaneVelDatabaseInt.Language
		Get
			Return MainLanguage.SelectedLCID
		End Get
	End Property

#Region "asynchrone Methode: LoadData"

	''' <summary>
	''' Only chooses the file; nothing is read here. An empty name opens the dialog on the GUI
	''' thread, and cancelling gives False with m_Filename left empty. A non-empty name is stored as
	''' given without checking that the file exists.
	''' </summary>
	Private Sub ActionLoadData(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of String)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of String))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				Select Case inputPara.Result1
					Case ""
						m_Filename = CStr(PWPOUiKernel.GUIThreadInvoker.Invoke(New Func(Of String)(AddressOf OpenFileDialog)))
						ret = (m_Filename <> "")

					Case Else
						m_Filename = inputPara.Result1
						ret = True
				End Select
			Catch ex As Exception
				exObj = ex
			End Try

			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	Public Function BeginLoadData(name As String, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginLoadData
		Dim inputPara As ActionParameterResult1(Of String)

		inputPara = New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), "", name)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionLoadData)
	End Function

	Public Function EndLoadData(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndLoadData
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region

#Region "asynchrone Methode: LoadTemplate"

	''' <summary>
	''' Same as ActionLoadData, but the dialog starts in the template folder and only offers
	''' template files.
	''' </summary>
	Private Sub ActionOpenTemplate(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of String)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of String))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				Select Case inputPara.Result1
					Case ""
						m_Filename = CStr(PWPOUiKernel.GUIThreadInvoker.Invoke(New Func(Of String)(AddressOf OpenTemplateDialog)))
						ret = (m_Filename <> "")

					Case Else
						m_Filename = inputPara.Result1
						ret = True
				End Select
			Catch ex As Exception
				exObj = ex
			End Try

			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	''' <summary>
	''' Private, so it is reachable only through IQuaneVelDatabaseInt.
	''' </summary>
	Private Function BeginLoadTemplate(name As String, callback As AsyncCallback, state As Object) As IAsyncResult Implements IQuaneVelDatabaseInt.BeginLoadTemplate
		Dim inputPara As ActionParameterResult1(Of String)

		inputPara = New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), "", name)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionOpenTemplate)
	End Function

	Private Function EndLoadTemplate(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndLoadTemplate
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region

#Region "asynchrone Methode: ResetData"

	''' <summary>
	''' UpdatedEvent is raised even when the reset fails, with success False and that exception. The
	''' name argument is used only in the event.
	''' </summary>
	Private Sub ActionResetData(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of String)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception, exObj1 As Exception = Nothing
		Dim ret As Boolean

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of String))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			ret = False
			Try
				ResetPersistentData()
				ret = True
			Catch ex As Exception
				exObj = ex
			End Try


			Try
				OnUpdatedEvent(inputPara.Result1, ret, exObj)
			Catch ex As Exception
				exObj1 = ex
				' An exception from the reset takes precedence; a handler exception is reported
				' only when the reset itself succeeded.
				If (exObj Is Nothing) Then exObj = exObj1
			End Try


			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub


	Private Function BeginResetData(name As String, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginResetData
		Dim inputPara As ActionParameterResult1(Of String)

		inputPara = New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), "", name)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionResetData)
	End Function

	Private Function EndResetData(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndResetData
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region


#Region "asynchrone Methode: SaveData"

	''' <summary>
	''' An empty name or a PW4 name goes through the save dialog, and a chosen name lacking PW5 or
	''' TP5 gets ".PW5" appended, so "proj.txt" becomes "proj.txt.PW5". Any other given name is
	''' saved directly, skipping both the dialog and the overwrite check. On the success path this
	''' method does not complete the AsyncResult; clsSaveProject receives it.
	''' </summary>
	Private Sub ActionSaveData(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of String)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False
		Dim strFilename As String
		Dim objSaveProject As clsSaveProject

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of String))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				Dim strExt As String
				strFilename = inputPara.Result1
				strExt = clsFile.GetExtension(strFilename).ToUpper

				If (strFilename = "" Or strExt = "PW4") Then 'PW4 ... AsSave
					strFilename = CStr(PWPOUiKernel.GUIThreadInvoker.Invoke(New Func(Of String, String)(AddressOf SaveFileDialog), strFilename))
					ret = (strFilename <> "")
					If (ret = True) Then 'check for PW5 extension
						strExt = clsFile.GetExtension(strFilename)
						If (Not (String.Compare(strExt, "PW5", True) = 0) And Not (String.Compare(strExt, "TP5", True) = 0)) Then
							strFilename = strFilename + ".PW5"
						End If
						'Check for Savflag
						If (PWBO.UserRole <= QuaneVelEnumUserRole.Maintenance) AndAlso (clsFile.FileExist(strFilename)) Then
							'Den Bediener um sein OK bitten zum Überschreiben der Datei
							ShowMessage(MSG_NO_OVERWRITE, QuaneVelEnumMessageTypes.Question, 0, "")
							' Declines the save; the completion below then reports False rather
							' than an exception.
							ret = False
						End If
					End If
				Else
					ret = True
				End If


				If (ret = True) Then
					' A TP5 extension leaves m_LastDirectory unchanged, so template saves don't
					' move the project folder.
					If (String.Compare(strExt, "TP5") <> 0) Then
						m_LastDirectory = clsFile.GetPath(strFilename)
					End If

					' clsSaveProject gets the pending AsyncResult and is left to complete it,
					' which is why the code below completes it only on error or refusal.
					objSaveProject = New clsSaveProject(Me, strFilename, ares)
					objSaveProject.SaveProject()
				End If
			Catch ex As Exception
				exObj = ex
			End Try


			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			ElseIf (ret = False) Then
				ares.SetAsCompleted(False, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	Public Function BeginSaveData(name As String, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginSaveData
		Dim inputPara As ActionParameterResult1(Of String)

		inputPara = New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), "", name)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionSaveData)
	End Function

	Public Function EndSaveData(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndSaveData
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region


#Region "asynchrone Methode: SaveTemplate"

	''' <summary>
	''' Unlike ActionSaveData, the overwrite check here applies to any name, not only to one picked
	''' in the dialog. No extension is appended, and m_LastDirectory is not changed.
	''' </summary>
	Private Sub ActionSaveTemplate(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of String)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False
		Dim strFilename As String
		Dim objSaveProject As clsSaveProject

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of String))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				strFilename = inputPara.Result1

				If (strFilename = "") Then
					strFilename = CStr(PWPOUiKernel.GUIThreadInvoker.Invoke(New Func(Of String, String)(AddressOf SaveTemplateDialog), strFilename))
					ret = (strFilename <> "")
				Else
					ret = True
				End If


				'Check for Savflag
				If (ret = True) AndAlso (PWBO.UserRole <= QuaneVelEnumUserRole.Maintenance) AndAlso (clsFile.FileExist(strFilename)) Then
					'Den Bediener um sein OK bitten zum Überschreiben der Datei
					ShowMessage(MSG_NO_OVERWRITE, QuaneVelEnumMessageTypes.Question, 0, "")
					ret = False
				End If

				If (ret = True) Then
					objSaveProject = New clsSaveProject(Me, strFilename, ares)
					objSaveProject.SaveProject()
				End If
			Catch ex As Exception
				exObj = ex
			End Try


			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			ElseIf (ret = False) Then
				ares.SetAsCompleted(False, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	Public Function BeginSaveTemplate(name As String, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginSaveTemplate
		Dim inputPara As ActionParameterResult1(Of String)

		inputPara = New ActionParameterResult1(Of String)(New AsyncResult(Of Boolean)(callback, state), "", name)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionSaveTemplate)
	End Function

	Public Function EndSaveTemplate(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndSaveTemplate
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region


#Region "asynchrone Methode: SetLanguage"

	''' <summary>
	''' Switches the language object created in ActionInitialize to the given LCID.
	''' </summary>
	Private Sub ActionSetLanguage(ByVal state As Object)
		Dim inputPara As ActionParameterResult1(Of Integer)
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameterResult1(Of Integer))
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				MainLanguage.SetLanguageLcid(inputPara.Result1, False)
				ret = True
			Catch ex As Exception
				exObj = ex
			End Try
			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub

	Public Function BeginSetLanguage(languageid As Integer, callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginSetLanguage
		Dim inputPara As ActionParameterResult1(Of Integer)

		inputPara = New ActionParameterResult1(Of Integer)(New AsyncResult(Of Boolean)(callback, state), "", languageid)
		'inputPara.InvokeRequired --> allways false
		Return AsyncResultFactory.StartAction(inputPara, AddressOf ActionSetLanguage)
	End Function

	Public Function EndSetLanguage(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelDatabaseInt.EndSetLanguage
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

#End Region


#Region "Function BeginTerminate(...), EndTerminate(...)"

	''' <summary>
	''' PWBO is still needed to unregister the provider, so it is cleared only afterwards. The
	''' attached database and the persistent items are left as they are.
	''' </summary>
	Private Sub ActionTerminate(ByVal state As Object)
		Dim inputPara As ActionParameter
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception
		Dim ret As Boolean = False

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameter)
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			Try
				PWBOInt = Nothing
				PWBO.BeginRemoveActionProvider(clsGuid.GetGuid(False), Me, Nothing, Nothing)
				PWBO = Nothing
				PWPOUiKernel = Nothing

				m_LoadProject = Nothing

				ret = True
			Catch ex As Exception
				exObj = ex
			End Try
			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub


	Public Function BeginTerminate(callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelDatabaseInt.BeginTerminate
		Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionTerminate)
	End Function

	''' <summary>
	''' The Boolean result is discarded; only a completed-with-exception result makes a difference
	''' here.
	''' </summary>
	Public Sub EndTerminate(asyncResult As System.IAsyncResult) Implements IQuaneVelDatabaseInt.EndTerminate
		AsyncResultFactory.EndActionBool(asyncResult)
	End Sub
#End Region


#Region "asynchrone Methode: AsyncAction (Iasyncactionprovider)"
	''' <summary>
	''' Performs the real load of m_Filename. Existing items are reset first, and the extension
	''' picks the loader: PW4 and TPW use clsLoadProjectPW4, every other extension, TP5 and PW5
	''' included, uses clsLoadProjectPW5. exObj is handed to LoadProject, and whatever it holds
	''' afterwards is reported like a thrown exception.
	''' </summary>
	Private Sub ActionStartAction(ByVal state As Object)
		Dim inputPara As ActionParameter
		Dim ares As AsyncResult(Of Boolean)
		Dim exObj As Exception, exObj1 As Exception = Nothing
		Dim ret As Boolean
		Dim strExtension As String

		Try
			PWDebug.TraceIn()

			inputPara = CType(state, ActionParameter)
			'inputPara.InvokeRequired --> allways false
			ares = CType(inputPara.AsyncResult, AsyncResult(Of Boolean))

			exObj = Nothing
			ret = False
			Try
				strExtension = UCase(clsFile.GetExtension(m_Filename))
				ResetPersistentData()
				Select Case strExtension
					Case "PW4", "TPW"
						m_LoadProject = New clsLoadProjectPW4(Me)

					Case Else
						m_LoadProject = New clsLoadProjectPW5(Me)

				End Select
				ret = m_LoadProject.LoadProject(m_Filename, exObj)
				' For these formats the name is cleared, so UpdatedEvent reports an empty name:
				' loading "x.PW5" reports "x.PW5", while loading "x.TP5" reports "".
				Select Case strExtension
					Case "PW4", "TPW", "TP5"
						m_Filename = ""
				End Select
			Catch ex As Exception
				exObj = ex
			Finally
				'For Test of Dispose
				m_LoadProject = Nothing
			End Try


			Try
				OnUpdatedEvent(m_Filename, ret, exObj)
			Catch ex As Exception
				exObj1 = ex
				' As in ActionResetData, a load failure takes precedence over a failure in an
				' UpdatedEvent handler.
				If (exObj Is Nothing) Then exObj = exObj1
			End Try

			If (Not exObj Is Nothing) Then
				ares.SetAsCompleted(exObj, False)
			Else
				ares.SetAsCompleted(ret, False)
			End If

			PWDebug.TraceOut(Nothing)

		Catch ex As Exception
			PWDebug.ShowException(ex)
		End Try
	End Sub


	''' <summary>
	''' Takes no file name; it loads whatever the last load-data or load-template call stored in
	''' m_Filename.
	''' </summary>
	Public Function BeginStartAction(callback As System.AsyncCallback, state As Object) As System.IAsyncResult Implements IQuaneVelAsyncActionProvider.BeginStartAction
		Return AsyncResultFactory.StartAction(New ActionParameter(New AsyncResult(Of Boolean)(callback, state), ""), AddressOf ActionStartAction)
	End Function

	Public Function EndStartAction(asyncResult As System.IAsyncResult) As Boolean Implements IQuaneVelAsyncActionProvider.EndStartAction
		Return AsyncResultFactory.EndActionBool(asyncResult)
	End Function

	''' <summary>
	''' The asyncResult argument is ignored; this only signals the running loader and does nothing
	''' when no load is in progress.
	''' </summary>
	Public Sub CancelAction(asyncResult As System.IAsyncResult) Implements IQuaneVelAsyncActionProvider.CancelAction
		If (Not m_LoadProject Is Nothing) Then
			m_LoadProject.SetCancel()
		End If
	End Sub

	''' <summary>
	''' Shows the first 12 characters of the folder and the stripped file name; for a folder
	''' "C:\Projects\Plant" the caption reads "&lt;text&gt; &lt;C:\Projects\ ... \a.PW5&gt;".
	''' </summary>
	Public ReadOnly Property Caption As String Implements IQuaneVelAsyncActionProvider.Caption
		Get
			Return (modGlobalVariables.MainLanguage.GetString("clsLoadProject", "LoadDatafile", "Lade Datendatei") + " <" + Mid$(clsFile.GetPath(m_Filename), 1, 12) + " ... \" + clsFile.StripPath(m_Filename) + ">")
		End Get
	End Property

#End Region


#End Region

#End Region

#Region "Eigenschaften & Methoden"
	''' <summary>
	''' Raised by OnMessage.
	''' </summary>
	Public Event MessageEvent As EventHandler(Of EventArgs.QuaneVelEventMessageArgs) Implements IQuaneVelDatabaseInt.MessageEvent

#End Region

	''' <summary>
	''' Fixed descriptor id of this database component, independent of any instance.
	''' </summary>
	Protected Overrides ReadOnly Property [IQuaneVelDescriptor_id]() As String
		Get
			Return "{6F92D6C2-94CF-4fd9-A51C-2C99219CE706}"
		End Get
	End Property

	Protected Overrides ReadOnly Property IQuaneVelDescriptor_ObjectTyp() As QuaneVelEnumObjectTyp
		Get
			Return QuaneVelEnumObjectTyp.Database
		End Get
	End Property

End Class
