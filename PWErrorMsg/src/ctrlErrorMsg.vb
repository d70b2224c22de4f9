' A user control that shows one error descriptor taken from the global error handler.
' OnInitialized reads an id from UiTypInfo, finds the matching descriptor and fills the message
' text, source label, icon and window caption. The host addin and language helper are stored there
' and used later by OnLanguage and the OK button, so OnInitialized must run first. Pressing OK can
' register the error's source id to be ignored, then asks the window to unload.
Imports PWID.Classes
Imports PWID.Constants
#If TRACEIN Then
Imports PWID.Interfaces

#End If
Imports PWID.CoreApport

Imports PWUtil5

Partial Public Class ctrlErrorMsg
    Inherits ctrlPWBase

#Region "Private data member"
    ''' <summary>
    ''' Host addin cast from Source in OnInitialized. It is Nothing before that and is cleared again
    ''' in OnUnload, while OnLanguage and btOK_Click dereference it.
    ''' </summary>
    Private m_Source As clsAddin
    ''' <summary>
    ''' Id of the error's source object, or empty when there is no matching descriptor or it has no
    ''' source. btOK_Click passes it to AddIgnoreSource.
    ''' </summary>
    Private m_ErrorSrcId As String
    Private m_Language As clsControlLanguageHelper
#End Region

#Region " Constructors "
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub
#End Region

#Region " Private functions "
    ''' <summary>
    ''' Refreshes the language helper, then sets the caption from the string keyed by this control's
    ''' type name, falling back to the given default text.
    ''' </summary>
    Private Sub SetLanguage()
        Dim strClassname As String

        strClassname = TypeName(Me)

        m_Language.Update()

        Wnd.BeginSetCaption(clsGuid.GetGuid(False), m_Source.MainLanguage.GetString(strClassname, strClassname, "QuaneVel Fehler"), Nothing, Nothing)
    End Sub
#End Region

#Region "Overloaded functions(ctrlPWBase)"
    'Standardfunktion für diese UserControl

    Protected Overrides Function OnInitialized() As Boolean
        ' The result is True only when base initialization succeeds and no exception escapes. Any
        ' exception is shown and False is returned.
        Dim bRet As Boolean
        Dim strErrItm As String
        Dim pwbError As PWID.Classes.QuaneVelErrorDescriptor
        Dim errorItem As PWID.Classes.QuaneVelErrorDescriptor

        bRet = False
        Try
            PWDebug.TraceIn()

            If MyBase.OnInitialized Then
                strErrItm = ""
                pwbError = Nothing

                ' TryCast gives Nothing when Source is not a clsAddin, and the next line
                ' dereferences m_Source, so the host must supply a clsAddin.
                m_Source = TryCast(Source, clsAddin)

                m_Language = New clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)

                SetLanguage()

                ' Any UiTypInfo that is not a String leaves strErrItm empty, and that empty id is
                ' then matched against the collection.
                If TypeOf (Me.UiTypInfo) Is String Then
                    strErrItm = CStr(Me.UiTypInfo)
                End If

                clsStringUtil.NextString(strErrItm, "|")

                ' Linear search where the first descriptor with an equal Id wins, so later
                ' duplicates are never shown.
                For Each errorItem In PWBOError.Collection
                    If (errorItem.Id = strErrItm) Then
                        pwbError = errorItem
                        Exit For
                    End If
                Next errorItem
                If (Not pwbError Is Nothing) Then
                    ' Fehlerbeschreibung
                    txtMsg.Text = pwbError.Description

                    ' Erzeuger der Fehlermeldung
                    ' Dieses Objekt wird zunächst nur zur Identifizierung verwendet
                    ' Es kann später aus der Source-Lige entfernt werden.
                    ' Pickt muss genau das Objekt aus der Source-Liste sein, was
                    ' Die Fehlermeldung erzeugt hat.
                    If (Not pwbError.Source Is Nothing) Then
                        ' Without a source there is nothing to ignore, so chkError is disabled
                        ' below.
                        m_ErrorSrcId = pwbError.Source.Id
                    Else
                        m_ErrorSrcId = ""
                        chkError.Enabled = False
                    End If

                    ' Identifizierung der ErrorMsg-Quelle für die Anzeige
                    If (TypeOf (pwbError.Source) Is PWID.Interfaces.IQuaneVelProjectNode) Then
                        Dim projectNode As PWID.Interfaces.IQuaneVelProjectNode
                        projectNode = CType(pwbError.Source, PWID.Interfaces.IQuaneVelProjectNode)

                        ' For project-node sources this replaces the generic caption just set by
                        ' SetLanguage with an error-specific one.
                        Wnd.BeginSetCaption(clsGuid.GetGuid(False), m_Source.MainLanguage.GetString(TypeName(Me), "DTMError", "DTM Fehler"), Nothing, Nothing)

                        'Set Label for DTM (Sensor Name)
                        lblSource.Text = projectNode.Caption

                        If (Not projectNode.Icon Is Nothing) Then
                            ' The displayed image is index 0, so it is this icon only while it is
                            ' the first image in imgListTemp.
                            Me.imgListTemp.Images.Add(projectNode.Icon)
                            imgSource.Image = Me.imgListTemp.Images(0)
                        End If
                        projectNode = Nothing
                    ElseIf (TypeOf (pwbError.Source) Is PWID.Interfaces.IQuaneVelInfomation) Then
                        Dim infoSystem As PWID.Interfaces.IQuaneVelInfomation
                        infoSystem = CType(pwbError.Source, PWID.Interfaces.IQuaneVelInfomation)

                        lblSource.Text = infoSystem.Name
                        If (Not infoSystem.Icon Is Nothing) Then
                            Me.imgListTemp.Images.Add(infoSystem.Icon)
                            imgSource.Image = Me.imgListTemp.Images(0)
                        End If
                        infoSystem = Nothing
                    Else
                        If (Not pwbError.Source Is Nothing) Then
                            ' Source types outside the two interfaces are shown by their runtime
                            ' type name.
                            lblSource.Text = TypeName(pwbError.Source)
                        End If
                    End If
                Else
                    ' With no matching descriptor there is no source to ignore, so the checkbox is
                    ' disabled and the unmatched id is shown in the message.
                    m_ErrorSrcId = ""
                    chkError.Enabled = False
                    txtMsg.Text = "Undefined error item: " & strErrItm
                End If
                ' Puts the caret at the start with an empty selection, so the message does not
                ' appear highlighted.
                txtMsg.Select(0, 0)
                bRet = True
            End If
            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Releases the addin reference only when base unload succeeds, and returns that result.
    ''' </summary>
    Protected Overrides Function OnUnload() As Boolean
        Dim bRet As Boolean
        bRet = False

        Try
            PWDebug.TraceIn()

            If MyBase.OnUnload Then
                m_Source = Nothing

                bRet = True
            End If

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return bRet
    End Function

    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()

            'Parent aufrufen
            MyBase.OnLanguage()

            ' Pushes the control's current Language into the addin's main language before
            ' SetLanguage reads the captions again.
            m_Source.MainLanguage.SetLanguageLcid(Me.Language, False)
            SetLanguage()

            PWDebug.TraceOut(Nothing)

            'Fehlerbehandlung
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()

            ' OK serves as both accept and cancel button, so Enter and Escape both go through
            ' btOK_Click, including its ignore step.
            ParentForm.AcceptButton = btOK
            ParentForm.CancelButton = btOK

            PWDebug.TraceOut(Nothing)
            'Fehlerbehandlung
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try

        ' Placed after the Try block so the base OnLoad still runs when setting the buttons
        ' throws.
        MyBase.OnLoad(e)
    End Sub

    Private Sub btOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOK.Click
        Try
            PWDebug.TraceIn()

            ' When the checkbox is checked, the stored source id is added to the addin's ignore
            ' list before the window closes.
            If CBool(clsCheckbox.GetCheckbox(chkError, True, False)) Then
                m_Source.AddIgnoreSource(m_ErrorSrcId)
            End If
            ' Unload is requested whether or not an id was registered.
            Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)

            PWDebug.TraceOut(Nothing)

        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub


#End Region

End Class
