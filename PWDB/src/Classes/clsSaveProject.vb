' Saves the in-memory persistent data to a project file while a progress window is shown.
' SaveProject opens the window with UI_WindowLoad as its callback, and that callback runs
' DoSaveProject and then unloads the window. DoSaveProject raises the before-save and after-save
' events around CreateProjectDatabase and completes the shared m_Result. CreateProjectDatabase
' backs up an existing file, overwrites it with the embedded template database and writes each
' item with a refreshed sort position and plant parent. On failure or cancellation the backup is
' copied back and reopened; on success the new database is attached to m_PWDB.
Imports PWDB.Classes.Data
Imports PWID
Imports PWID.Interfaces
Imports PWUtil5

Imports System.Text
Imports PWID.Enumerations
Imports PWID.EventArgs

Namespace Classes
  Friend Class clsSaveProject
    Inherits clsPWBase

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
    Private Const CPROJ_NODECAPTION As String = "NodeCaption"
    Private Const CPROJ_NODEBASETYPE As String = "BaseNodeTypeId"
    Private Const CPROJ_PARENTNODE As String = "ParentNode"

    Private Const CPROJ_DATAELEMENT As String = "NodeData"
    Private Const CPROJ_DATAATTRIBUTE As String = "Data"

    Private m_PWDB As clsPWDB = Nothing
    Private m_FileName As String = ""
    ''' <summary>
    ''' Completed once per save, either by DoSaveProject or with False by SaveProject when no
    ''' progress window is opened.
    ''' </summary>
    Private m_Result As AsyncResult(Of Boolean) = Nothing

    Public Sub New(pwdb As IQuaneVelDatabase, filename As String, result As AsyncResult(Of Boolean))
      MyBase.New()

      m_PWDB = DirectCast(pwdb, clsPWDB)
      m_FileName = filename
      m_Result = result
    End Sub

    Protected Overrides Function Dispose(disposing As Boolean) As Boolean
      m_PWDB = Nothing
      m_Result = Nothing
      Return MyBase.Dispose(disposing)
    End Function

    Private Sub DoSaveProject(wnd As PWID.Interfaces.IQuaneVelWindow)
      Try
        PWDebug.TraceIn()
        Dim exception As Exception = Nothing
        Dim result As Boolean = False

        Try
          ' Inside the Try, so a failing before-save handler is reported like a failed save, and
          ' the after-save event still runs.
          m_PWDB.OnBeforeSaveEvent()
          result = CreateProjectDatabase(wnd)
        Catch ex As Exception
          Call ShowMessage(MSG_SAVE_FAILED, QuaneVelEnumMessageTypes.vbCritical, 0, ex.Message)
          result = False
        End Try

        Try
          ' Errors here are swallowed so m_Result is still completed below.
          m_PWDB.OnAfterSaveEvent(m_FileName, result, exception)
        Catch
          'silent
        End Try

        If Not exception Is Nothing Then
          m_Result.SetAsCompleted(exception, False)
        Else
          m_Result.SetAsCompleted(result, False)
        End If

        PWDebug.TraceOut(Nothing)

      Catch ex As Exception
        PWDebug.ShowException(ex)
      End Try

    End Sub


    ''' <summary>
    ''' Returns True only when the template was written and every item saved without cancellation. A
    ''' caught exception is rethrown at the end, after the file has been restored or the new
    ''' database attached.
    ''' </summary>
    Private Function CreateProjectDatabase(wnd As PWID.Interfaces.IQuaneVelWindow) As Boolean
      Dim result As Boolean = False
      Dim tempName As String = ""
      Dim exception As Exception = Nothing
      Dim projectDb As clsPWDatabase = Nothing


      Try
        Dim fTitle As String = ""
        Dim assm = System.Reflection.Assembly.GetExecutingAssembly()
        Dim cancellationToken As Threading.CancellationToken = Threading.CancellationToken.None
        Dim fProgress As Single
        Dim fProgress2 As Single
        m_PWDB.LoadAndCloseDatabase(True)
        Dim ColDBProject = m_PWDB.PersistentCol

        If Not wnd Is Nothing Then
          fTitle = MainLanguage.GetString( _
          TypeName(Me), "SaveDatafile", "Speichere Projektdatei") & _
          " <" & Mid(PWUtil5.clsFile.GetPath(m_FileName), 1, 12) & " ... \" & PWUtil5.clsFile.StripPath(m_FileName) & ">"

          ' This is the per-item step. Example: 13 items give 90 / 18 = 5, so progress starts at
          ' 5, gains 5 for the backup and 5 for the template, then 5 per item, ending at 80.
          fProgress = 90 / (ColDBProject.Count + 5)
          fProgress2 = fProgress
          wnd.BeginProgress(fProgress2, fTitle, Nothing, Nothing)
          If TypeOf wnd Is PWID.Interfaces.IQuaneVelWindow1 Then
            cancellationToken = CType(wnd, PWID.Interfaces.IQuaneVelWindow1).ProgressCancellationToken
          End If
        End If

        ' The existing file is copied to a temp file before it is overwritten, so a failed save
        ' can be rolled back.
        If IO.File.Exists(m_FileName) Then
          Dim tempFile As String = IO.Path.GetTempFileName()
          IO.File.Copy(m_FileName, tempFile, True)
          tempName = tempFile

          If Not wnd Is Nothing Then
            fProgress2 += 5
            wnd.BeginProgress(fProgress2, fTitle, Nothing, Nothing)
            result = Not cancellationToken.IsCancellationRequested
          End If
        End If

        ' Kopiere mit Hilfe der Streams
        result = False
        Using fnstr = assm.GetManifestResourceStream( _
          "PWDB." & clsPWDatabase.DatabaseTemplate)
          ' A missing template leaves result False and nothing is written.
          If Not fnstr Is Nothing Then
            ' File.Create truncates an existing file, so from here on the old content survives
            ' only in the backup.
            Using fnioo = IO.File.Create(m_FileName)
              Dim count As Integer = 0
              ' VB array bounds make this 4097 bytes, but reads and writes use 4096 at a time.
              Dim buffer(4096) As Byte
              count = fnstr.Read(buffer, 0, 4096)
              Do While (count <> 0)
                fnioo.Write(buffer, 0, count)
                count = fnstr.Read(buffer, 0, 4096)
              Loop
              fnioo.Close()
            End Using
            result = True
            fnstr.Close()
          End If

        End Using

        If Not wnd Is Nothing Then
          fProgress2 += 5
          wnd.BeginProgress(fProgress2, fTitle, Nothing, Nothing)
          result = result AndAlso Not cancellationToken.IsCancellationRequested
        End If

        ' copy
        If result Then

          Dim projects = PWBO.Project.Collection
          Dim plants = PWBO.Plant.Collection


          projectDb = New clsPWDatabase(m_FileName, True)
          projectDb.UpdateChangeDate()

          ' Each item is checked against the live node tree, and an item whose node no longer
          ' exists is logged and not written. SortPos becomes the 1-based index in the live
          ' collection, so a node at index 2 gets 3; an item not found there keeps its old
          ' SortPos.
          For Each persdataitm In ColDBProject
            If persdataitm.ObjectType = QuaneVelEnumObjectTyp.Project Then
              Dim projectnode = PWBO.Project.GetProjectNode(persdataitm.Name)
              If projectnode Is Nothing Then
                PWUtil5.PWDebug.ShowData(m_PWDB,
                                 Nothing, 1, "Save: Project node <" & persdataitm.Name & "> no longer available")
                persdataitm = Nothing
              Else
                Dim pos As Integer = 0
                For pos = 0 To projects.Count - 1
                  If persdataitm.Name = projects.Item(pos).Id Then
                    persdataitm.SortPos = pos + 1
                    Exit For
                  End If
                Next
              End If
            ElseIf persdataitm.ObjectType = QuaneVelEnumObjectTyp.Plant Then
              Dim plantnode = PWBO.Plant.GetPlantNode(persdataitm.Name)
              If plantnode Is Nothing Then
                PWUtil5.PWDebug.ShowData(m_PWDB,
                                  Nothing, 1, "Save: Plant node <" & persdataitm.Name & "> no longer available")
                persdataitm = Nothing
              Else
                Dim pos2 As Integer = 0
                Dim pos As Integer
                For pos = 0 To plants.Count - 1
                  If persdataitm.Name = plants.Item(pos).Id Then
                    ' The parent id follows the live plant tree: it is cleared to an empty string
                    ' for a plant without a parent, or set to the current parent's Id when it
                    ' differs.
                    If plants.Item(pos).Parent Is Nothing Then
                      persdataitm.ParentId = ""
                    ElseIf persdataitm.ParentId <> plants.Item(pos).Parent.Id Then
                      persdataitm.ParentId = plants.Item(pos).Parent.Id
                    End If
                    persdataitm.SortPos = pos + 1
                    Exit For
                  End If
                Next
              End If
            End If

            If Not persdataitm Is Nothing Then
              projectDb.SaveDataItem(persdataitm)
            End If
            If Not wnd Is Nothing Then
              fProgress2 += fProgress
              wnd.BeginProgress(fProgress2, fTitle, Nothing, Nothing)
              result = Not cancellationToken.IsCancellationRequested
              If Not result Then
                ' Cancellation leaves both the loop and the Try with result False, which takes the
                ' restore path below.
                Exit Try
              End If
            End If
          Next
        End If


      Catch ex As Exception
        exception = ex
        result = False
      End Try

      If Not result Then
        If Not projectDb Is Nothing Then
          projectDb.Dispose()
        End If
        If tempName <> "" Then
          ' Open connections may still hold the file. The code polls every 100 ms for up to 2000
          ' ms before copying the backup back. If the copy fails, the backup file is kept.
          If PWUtil5.clsFile.IsFileLocked(m_FileName) Then
            'wait for opened connections
            Dim timewait As New PWUtil5.clsPerformanceTime()

            timewait.SetStart()
            Do
              Threading.Thread.Sleep(100)
              If Not PWUtil5.clsFile.IsFileLocked(m_FileName) Then
                Exit Do
              End If
            Loop While timewait.TimeElapstMS < 2000
          End If

          Try
            IO.File.Copy(tempName, m_FileName, True)
            ' The restored file is reopened and attached, so m_PWDB keeps working on the previous
            ' project content.
            projectDb = New clsPWDatabase(m_FileName, False)
            m_PWDB.SetPWDatabase(projectDb)
          Catch ex As Exception
            ' The first exception wins, so a restore error is reported only when the save itself
            ' raised none.
            If exception Is Nothing Then exception = ex
            tempName = ""
          End Try
        End If
      Else
        m_PWDB.SetPWDatabase(projectDb)
      End If

      ' Reached after a success or a successful restore; a failed delete leaves the temp file in
      ' place.
      If tempName <> "" Then
        Try
          IO.File.Delete(tempName)
        Catch
          'silence
        End Try
      End If

      If Not exception Is Nothing Then
        ' Rethrown only after cleanup; DoSaveProject catches it and shows MSG_SAVE_FAILED.
        Throw exception
      End If

      Return result
    End Function


    Friend Sub SaveProject()

      Try
        PWDebug.TraceIn()

        Dim strTitle = MainLanguage.GetString( _
          TypeName(Me), "SaveDatafile", "Speichere Projektdatei")

        If PWPOUiKernel.BeginShowProgressWindow(PWUtil5.clsGuid.GetGuid(False), _
                                                Me, strTitle, AddressOf UI_WindowLoad, Nothing, Nothing) Is Nothing Then
          ' When no window is returned, the result is completed as False here and the object
          ' disposes itself.
          m_Result.SetAsCompleted(False, False)
          Me.Dispose()
        End If

        PWUtil5.PWDebug.TraceOut(Nothing)
      Catch ex As Exception
        PWUtil5.PWDebug.ShowException(ex)
      End Try
    End Sub

    ''' <summary>
    ''' Runs the whole save on the window's load event, using the window for progress and
    ''' cancellation, then unloads it.
    ''' </summary>
    Private Sub UI_WindowLoad(sender As Object, e As QuaneVelEventWindowArgs)
      DoSaveProject(e.Window)
      e.Window.BeginUnload(PWUtil5.clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

  End Class
End Namespace
