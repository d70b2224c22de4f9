' Runs a caller-supplied action under a progress display and passes on its progress and
' cancellation. Start either opens a progress window (a QuaneVel progress window or a modal LAYER2
' dialog) or, when not verbose, posts the START callback straight to the GUI invoker. In the
' window case, Window_Loaded keeps the window, hooks its unload check and fires START. The action
' then reports through Max and SetState, which forward percentages to the window or the
' ctrlProgress control and return False once m_Cancel is set. Closing the window asks the
' callback, with STOPVALID, whether it may close, and UnloadWindow closes it from code.
Imports System.Threading
Imports PWID

Public Class clsProgressAction
    Inherits PWUtil5.clsPWBase
    Implements PWID.Interfaces.IQuaneVelControlInformation, PWID.Interfaces.IQuaneVelProcessInformation

    ''' <summary>
    ''' Called with START to run the action and with STOPVALID when the window asks to close; the
    ''' result matters only for STOPVALID, where False keeps the window open.
    ''' </summary>
    Public Delegate Function ActionCallback(ByVal state As CALLBACK_TYPE, ByVal data As Object) As Boolean
    Public Enum CALLBACK_TYPE
        START = 1
        STOPVALID = 2
    End Enum

    ''' <summary>
    ''' True picks the QuaneVel progress window and False the modal dialog hosting ctrlProgress; it
    ''' also decides which target SetState updates.
    ''' </summary>
    Private m_UseQuaneVelProgress As Boolean

    Private m_ActionCallback As clsProgressAction.ActionCallback
    Private m_Title As String
    ''' <summary>
    ''' When False no window is shown: Start only posts START, and SetState records the value
    ''' without displaying it.
    ''' </summary>
    Private m_Verbose As Boolean
    Private m_CallbackData As Object
    Private m_PWWindow As PWID.Interfaces.IQuaneVelWindow
    ''' <summary>
    ''' Value and text staged for UpdateProgress, which reads them later on the GUI thread; a newer
    ''' SetState can overwrite them before it runs.
    ''' </summary>
    Private m_Value As Long
    Private m_StateStr As String

    ''' <summary>
    ''' Divisor for every percentage, so Max is expected to be set before the first SetState.
    ''' </summary>
    Private m_MaxVal As Long
    Private m_CurrentVal As Long
    ''' <summary>
    ''' Sticky cancel flag: SetState sets it when its display target is missing,
    ''' Window_UnloadValidEvent sets it or copies the control's UserCancel, and SetState returns its
    ''' negation.
    ''' </summary>
    Private m_Cancel As Boolean
    Private m_ProgressCtrl As PWBO.ctrlProgress = Nothing


    Public Sub New(ByVal callback As clsProgressAction.ActionCallback, ByVal data As Object, ByVal title As String, _
           Optional ByVal usequanevelprogress As Boolean = True, Optional ByVal verbose As Boolean = True)
        Me.m_UseQuaneVelProgress = usequanevelprogress
        Me.m_ActionCallback = callback
        Me.m_CallbackData = data
        Me.m_Title = title
        Me.m_Verbose = verbose
    End Sub

    ''' <summary>
    ''' Drops the references to the callback, its data, the control and the window; always returns
    ''' True.
    ''' </summary>
    Protected Overrides Function Dispose(ByVal disposing As Boolean) As Boolean
        Dim bReturn As Boolean = False
        bReturn = True
        If (bReturn) Then
            Me.m_ActionCallback = Nothing
            Me.m_CallbackData = Nothing
            Me.m_ProgressCtrl = Nothing
            Me.m_PWWindow = Nothing
        End If
        Dispose = bReturn
    End Function

    Public ReadOnly Property WindowTitle As String Implements PWID.Interfaces.IQuaneVelProcessInformation.WindowTitle
        Get
            Return Me.m_Title
        End Get
    End Property

    Public Delegate Sub UpdateProgressDelegate()

    ''' <summary>
    ''' Runs on the GUI thread after SetState posts it. Long / Long yields a Double, so a value of
    ''' 25 with Max 200 gives 12.5 percent. A False from the control means the user stopped, which
    ''' is recorded as a cancel.
    ''' </summary>
    Private Sub UpdateProgress()
        If (Not Me.m_ProgressCtrl.OnProgress(Me.m_Value / Me.m_MaxVal * 100, Me.m_StateStr)) Then
            Me.m_Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Supplies the control used when m_UseQuaneVelProgress is False; until it arrives, SetState in
    ''' that mode treats the action as cancelled.
    ''' </summary>
    Public Sub OnProgressControlInitialised(ByVal ctrl As ctrlProgress)
        Me.m_ProgressCtrl = ctrl
    End Sub

    ''' <summary>
    ''' Last value passed to SetState, kept even when nothing is displayed.
    ''' </summary>
    Public ReadOnly Property CurrentValue As Long
        Get
            CurrentValue = Me.m_CurrentVal
        End Get
    End Property

    ''' <summary>
    ''' Detaches the unload check first so that this close from code does not consult the callback
    ''' with STOPVALID; returns True when there is no window.
    ''' </summary>
    Public Function UnloadWindow() As Boolean
        Dim bReturn As Boolean = False

        If (Not Me.m_PWWindow Is Nothing) Then
            RemoveHandler Me.m_PWWindow.UnloadValidEvent, AddressOf Window_UnloadValidEvent
            bReturn = PWUtil5.AsyncActionHelper.UnloadWindow(Me.m_PWWindow)
            Me.m_PWWindow = Nothing
        Else
            bReturn = True
        End If

        UnloadWindow = bReturn
    End Function


    ''' <summary>
    ''' Returns True when the window call ends with a non-empty string or, in the quiet case, when
    ''' the START invoke was posted. The LAYER2 type and the PROGRESSDIALOG text are what
    ''' ActionGetUserInterfaceInfo later maps to ctrlProgress.
    ''' </summary>
    Public Function Start() As Boolean
        Dim areturn As Boolean = False
        If (Me.m_Verbose) Then
            Dim ar As System.IAsyncResult = Nothing
            If Me.m_UseQuaneVelProgress Then
                ar = modGlobalVariables.PWPOUiKernel.BeginShowProgressWindow(PWUtil5.clsGuid.GetGuid(False), Me, Me.m_Title, New System.EventHandler(Of PWID.EventArgs.QuaneVelEventWindowArgs)(AddressOf Window_Loaded), Nothing, Nothing)
                If Not ar Is Nothing Then
                    areturn = (modGlobalVariables.PWPOUiKernel.EndShowProgressWindow(ar) <> "")
                End If
            Else
                ar = modGlobalVariables.PWPOUiKernel.BeginShowModalWindow(PWUtil5.clsGuid.GetGuid(False), Me, PWID.Enumerations.QuaneVelEnumUserinterfaceType.LAYER2, "######PROGRESSDIALOG#######", New System.EventHandler(Of PWID.EventArgs.QuaneVelEventWindowArgs)(AddressOf Window_Loaded), Nothing, Nothing)
                If Not ar Is Nothing Then
                    areturn = (modGlobalVariables.PWPOUiKernel.EndShowModalWindow(ar) <> "")
                End If
            End If
        Else
            If (Not modGlobalVariables.PWPOGuiInvoke.BeginInvoke(Me.m_ActionCallback, New Object() {CALLBACK_TYPE.START, Me.m_CallbackData}) Is Nothing) Then
                areturn = True
            End If
        End If
        Start = areturn
    End Function

    Public WriteOnly Property Max As Long Implements PWID.Interfaces.IQuaneVelProcessInformation.Max
        Set(ByVal Value As Long)
            Me.m_MaxVal = Value
        End Set
    End Property

    ''' <summary>
    ''' Records the value, then pushes Value / Max * 100 to whichever display is active; with no
    ''' window or control yet, the action is told to stop. The return is False once any cancel has
    ''' been recorded.
    ''' </summary>
    Public Function SetState(ByRef Value As Long, ByRef statestr As String) As Boolean Implements PWID.Interfaces.IQuaneVelProcessInformation.SetState
        Me.m_CurrentVal = Value
        If (Me.m_Verbose) Then
            If Me.m_UseQuaneVelProgress Then
                If (Not Me.m_PWWindow Is Nothing) Then
                    Me.m_PWWindow.BeginProgress((Value / Me.m_MaxVal * 100), statestr, Nothing, Nothing)
                Else
                    Me.m_Cancel = True
                End If
            Else
                If Not Me.m_ProgressCtrl Is Nothing Then
                    Me.m_Value = Value
                    Me.m_StateStr = statestr
                    ' Marshals the update to the GUI thread instead of touching the control
                    ' directly; UpdateProgress reads the staged fields when it runs.
                    modGlobalVariables.PWPOUiKernel.GUIThreadInvoker.BeginInvoke(New UpdateProgressDelegate(AddressOf Me.UpdateProgress))
                Else
                    Me.m_Cancel = True
                End If
            End If
        End If
        SetState = (Not Me.m_Cancel)
    End Function

    Public ReadOnly Property UserCancel As Boolean Implements PWID.Interfaces.IQuaneVelProcessInformation.UserCancel
        Get
            UserCancel = Me.m_Cancel
        End Get
    End Property

    ''' <summary>
    ''' Worker side of BeginGetUserInterfaceInfo: maps the requested type and text to a control
    ''' class name. It completes the async result with that name, with Nothing for any unknown pair,
    ''' or with the exception if mapping failed.
    ''' </summary>
    Private Sub ActionGetUserInterfaceInfo(ByVal state As Object)
        Try
            PWUtil5.PWDebug.TraceIn()

            Dim pResult As PWUtil5.ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String) = state
            Dim aResult As PWUtil5.AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation) = pResult.AsyncResult
            Dim er As Exception = Nothing
            Dim ui As PWID.Classes.QuaneVelUserInterfaceInformation = Nothing
            Dim windowclass As String
            Try

                windowclass = ""
                Select Case pResult.Result1
                    Case PWID.Enumerations.QuaneVelEnumUserinterfaceType.LAYER2
                        Select Case pResult.Result2
                            Case "######SAVEDIALOG#######"
                                windowclass = "ctrlChanged"
                            Case "######PROGRESSDIALOG#######"
                                windowclass = "ctrlProgress"
                        End Select
                End Select
                If (windowclass <> "") Then
                    ui = New PWID.Classes.QuaneVelUserInterfaceInformation(windowclass)
                End If

            Catch ex As Exception
                er = ex
            End Try
            If (Not er Is Nothing) Then
                aResult.SetAsCompleted(er, False)
            Else
                aResult.SetAsCompleted(ui, False)
            End If

            PWUtil5.PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Queues ActionGetUserInterfaceInfo through AsyncResultFactory, with the type and text packed
    ''' alongside a typed AsyncResult; EndGetUserInterfaceInfo collects the outcome.
    ''' </summary>
    Public Function BeginGetUserInterfaceInfo(ByVal typ As PWID.Enumerations.QuaneVelEnumUserinterfaceType, _
                                              ByVal typinfo As String, _
                                              ByVal callback As System.AsyncCallback, ByVal state As Object) As System.IAsyncResult Implements PWID.Interfaces.IQuaneVelControlInformation.BeginGetUserInterfaceInfo
        Return PWUtil5.AsyncResultFactory.StartAction(New PWUtil5.ActionParameterResult2(Of PWID.Enumerations.QuaneVelEnumUserinterfaceType, String)(New PWUtil5.AsyncResult(Of PWID.Classes.QuaneVelUserInterfaceInformation)(callback, state), "", typ, typinfo), New WaitCallback(AddressOf Me.ActionGetUserInterfaceInfo))
    End Function

    Public Function EndGetUserInterfaceInfo(ByVal asyncResult As System.IAsyncResult) As PWID.Classes.QuaneVelUserInterfaceInformation Implements PWID.Interfaces.IQuaneVelControlInformation.EndGetUserInterfaceInfo
        Return PWUtil5.AsyncResultFactory.EndAction(Of PWID.Classes.QuaneVelUserInterfaceInformation)(asyncResult)
    End Function

    ''' <summary>
    ''' Raised once the window is shown and ignored after disposal. Storing the window before firing
    ''' START lets SetState calls made by the action reach it.
    ''' </summary>
    Public Sub Window_Loaded(ByVal sender As Object, ByVal e As PWID.EventArgs.QuaneVelEventWindowArgs)
        If (Me.IsDisposed) Then Exit Sub
        Try
            PWUtil5.PWDebug.TraceIn()

            Me.m_PWWindow = e.Window
            AddHandler Me.m_PWWindow.UnloadValidEvent, AddressOf Window_UnloadValidEvent
            Me.m_ActionCallback(clsProgressAction.CALLBACK_TYPE.START, Me.m_CallbackData)

            PWUtil5.PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the action veto a close. The control's cancel state is read first so the callback sees
    ''' the current UserCancel, and a False answer to STOPVALID sets e.Cancel to keep the window
    ''' open.
    ''' </summary>
    Public Sub Window_UnloadValidEvent(ByVal sender As System.Object, ByVal e As PWID.EventArgs.QuaneVelEventCancelBaseArgs)
        Try
            PWUtil5.PWDebug.TraceIn()

            If Not Me.m_ProgressCtrl Is Nothing Then
                Me.m_Cancel = Me.m_ProgressCtrl.UserCancel
            End If

            If Not Me.m_ActionCallback(clsProgressAction.CALLBACK_TYPE.STOPVALID, Me.m_CallbackData) Then
                e.Cancel = True
            ElseIf Me.m_ProgressCtrl Is Nothing AndAlso Me.m_UseQuaneVelProgress Then
                ' The progress window has no control; a close that goes through counts as cancel.
                Me.m_Cancel = True
            End If

            PWUtil5.PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWUtil5.PWDebug.ShowException(ex)
        End Try
    End Sub

End Class
