' Shows a modal dialog for record-mode and display-mode filter settings, which are kept as string
' values in the registry. The caller uses the ShowDialog overload: it stores the first and last
' timestamps, applies the language and opens the tab chosen by the display flag. OnLoad then fills
' the controls from the registry through GetMonitorSettings. On OK, SetMonitorSettings checks the
' six regex fields and the maximum log length, and writes all values back only if every check
' passes; otherwise the bad fields stay marked and the dialog stays open.
Option Strict Off
Option Explicit On

Imports PWUtil5
Imports System.Windows.Forms


Friend Class frmMonitorSettings
	Inherits PWUtil5.frmBaseForm

    ''' <summary>
    ''' Starts as True on each ShowDialog call and is cleared only by a successful OK. Closing the
    ''' form any other way, including Cancel or the window's close box, therefore makes the overload
    ''' return False.
    ''' </summary>
    Private m_Cancel As Boolean

    ''' <summary>
    ''' Bounds handed in by the caller. The goto buttons copy them into the display-mode time
    ''' pickers, so they must be set before the form is shown.
    ''' </summary>
    Private m_FirstTimeStamp As Date
    Private m_LastTimeStamp As Date

    ''' <summary>
    ''' Created in the ShowDialog overload before the form is displayed. btOK_Click relies on it for
    ''' the error message box.
    ''' </summary>
    Private m_Language As clsControlLanguageHelper

    ''' <summary>
    ''' Returns True only when the settings were validated and saved. The inner parameterless
    ''' ShowDialog call blocks until the form closes, so the result is read from m_Cancel
    ''' afterwards.
    ''' </summary>
    Public Overloads Function ShowDialog(ByVal mlanguage As PWUtil5.clsLanguage, ByVal bDisplayMode As Boolean, _
            ByVal FirstTimeStamp As Date, ByVal LastTimeStamp As Date) As Boolean

        m_Cancel = True

        m_FirstTimeStamp = FirstTimeStamp
        m_LastTimeStamp = LastTimeStamp

        ' Must be built before SetLanguage runs, because SetLanguage calls Update and GetString on
        ' it.
        m_Language = New clsControlLanguageHelper(mlanguage, Me, Nothing)
        SetLanguage(mlanguage)

        ' IIf returns Object; with Option Strict Off it is converted back to a tab page when
        ' assigned. A True display flag opens the display-mode page.
        TabControl1.SelectedTab = IIf(bDisplayMode, tbpDispMode, tbpRecMode)
        ShowDialog()

        ShowDialog = Not m_Cancel

    End Function


    ''' <summary>
    ''' Applies translated titles to both tab pages and passes the language object on to each of the
    ''' six regex controls. The second GetString argument is the German text used as fallback.
    ''' </summary>
    Private Sub SetLanguage(ByVal mlanguage As PWUtil5.clsLanguage)

        Dim sSectionName As String = TypeName(Me)

        m_Language.Update()

        tbpRecMode.Title = m_Language.GetString("RecordMode", "Aufzeichnungsmodus")
        tbpDispMode.Title = m_Language.GetString("DisplayMode", "Anzeigemodus")
        regexRecDest.SetLanguage(mlanguage)
        regexRecSource.SetLanguage(mlanguage)
        regexRecMsgText.SetLanguage(mlanguage)
        regexDispDest.SetLanguage(mlanguage)
        regexDispSource.SetLanguage(mlanguage)
        regexDispMsgText.SetLanguage(mlanguage)

    End Sub


    ''' <summary>
    ''' Loads every control from the registry, using the given default when a value is missing.
    ''' Checkbox flags are stored as numeric text. For example, "1" passes through Val to give 1,
    ''' and times -1 gives -1, the VB value of True; "0" gives 0. Trace and error flags default to
    ''' on and the others to off.
    ''' </summary>
    Private Sub GetMonitorSettings()

        regexRecSource.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExSource", "")
        regexRecDest.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExDestination", "")
        regexDispSource.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExSource", "")
        regexDispDest.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExDest", "")

        Call clsCheckbox.SetCheckbox(chkRecMsgDebug, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgDebug", "0")) * -1)
        Call clsCheckbox.SetCheckbox(chkRecMsgTrace, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgTrace", "1")) * -1)
        Call clsCheckbox.SetCheckbox(chkRecMsgError, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgError", "1")) * -1)
        Call clsCheckbox.SetCheckbox(chkRecMsgFDTCall, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgFDTCall", "0")) * -1)
        Call clsCheckbox.SetCheckbox(chkRecMsgComm, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgCom", "0")) * -1)

        Call clsCheckbox.SetCheckbox(chkDispMsgDebug, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgDebug", "0")) * -1)
        Call clsCheckbox.SetCheckbox(chkDispMsgTrace, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgTrace", "1")) * -1)
        Call clsCheckbox.SetCheckbox(chkDispMsgError, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgError", "1")) * -1)
        Call clsCheckbox.SetCheckbox(chkDispMsgFDTCall, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgFDTCall", "0")) * -1)
        Call clsCheckbox.SetCheckbox(chkDispMsgComm, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgCom", "0")) * -1)

        regexRecMsgText.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExMsgText", "")
        regexDispMsgText.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", "")

        Call clsCheckbox.SetCheckbox(chkDispTimeSpan, Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispFilterTimeStamp", "0")) * -1)
        ' The start moment is stored as a date string and a separate time string, and both default
        ' to the current moment. DateValue keeps only the date part and TimeValue only the time
        ' part. The next line joins them at whole-second precision.
        Dim storedDate As Date = DateValue(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartDate", FormatDateTime(Now, DateFormat.ShortDate)))
        Dim storedTime As Date = TimeValue(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartTime", FormatDateTime(Now, DateFormat.LongTime)))
        Dim storedDateTime As Date = New Date(storedDate.Year, storedDate.Month, storedDate.Day, storedTime.Hour, storedTime.Minute, storedTime.Second)
        ' Both pickers get the same combined value. On saving, the date picker contributes only
        ' its ShortDate text and the time picker only its LongTime text.
        dtpDispStartDate.Value = storedDateTime
        dtpDispStartTime.Value = storedDateTime

        storedDate = DateValue(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndDate", FormatDateTime(Now, DateFormat.ShortDate)))
        storedTime = TimeValue(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndTime", FormatDateTime(Now, DateFormat.LongTime)))
        storedDateTime = New Date(storedDate.Year, storedDate.Month, storedDate.Day, storedTime.Hour, storedTime.Minute, storedTime.Second)
        dtpDispEndDate.Value = storedDateTime
        dtpDispEndTime.Value = storedDateTime

        ' Shown as raw text. It is checked as an integer only when OK is pressed.
        txtRecMaxLogLength.Text = clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMaxLogLen", "10000")

    End Sub

    ''' <summary>
    ''' Validates first and writes nothing unless every check passes, so the registry never gets a
    ''' partial update. Each failing field is marked through its Valid property or a red background.
    ''' Only the first failure switches the tab, because Valid is still True at that point. For
    ''' example, if the record message-text and display destination patterns are both bad, the
    ''' record-mode tab is shown.
    ''' </summary>
    Private Function SetMonitorSettings() As Boolean

        Dim Valid As Boolean = True

        If IsValidRegExPattern(regexRecSource.Text) = False Then
            regexRecSource.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpRecMode
            Valid = False
        End If
        If IsValidRegExPattern(regexRecDest.Text) = False Then
            regexRecDest.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpRecMode
            Valid = False
        End If
        If IsValidRegExPattern(regexRecMsgText.Text) = False Then
            regexRecMsgText.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpRecMode
            Valid = False
        End If
        If IsValidRegExPattern(regexDispSource.Text) = False Then
            regexDispSource.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpDispMode
            Valid = False
        End If
        If IsValidRegExPattern(regexDispDest.Text) = False Then
            regexDispDest.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpDispMode
            Valid = False
        End If

        If IsValidRegExPattern(regexDispMsgText.Text) = False Then
            regexDispMsgText.Valid = False
            If Valid = True Then TabControl1.SelectedTab = tbpDispMode
            Valid = False
        End If

        ' Convert.ToInt32 throws on empty text, non-numeric text, or numbers outside the Int32
        ' range, such as 3000000000. The parsed number is discarded; the text itself is saved
        ' below.
        Try
            Dim iMaxLogLength As Integer = Convert.ToInt32(txtRecMaxLogLength.Text)
        Catch ex As Exception
            txtRecMaxLogLength.BackColor = Drawing.Color.Red
            If Valid = True Then TabControl1.SelectedTab = tbpRecMode
            Valid = False
        End Try


        ' Stops here so that no setting is written while any field is invalid.
        If Valid = False Then Return False

        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExSource", regexRecSource.Text)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExDestination", regexRecDest.Text)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExSource", regexDispSource.Text)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExDest", regexDispDest.Text)

        ' Str puts a leading space before non-negative numbers, so 1 is stored as " 1".
        ' GetMonitorSettings reads it back with Val, which ignores the space.
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgDebug", Str(clsCheckbox.GetCheckbox(chkRecMsgDebug, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgTrace", Str(clsCheckbox.GetCheckbox(chkRecMsgTrace, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgError", Str(clsCheckbox.GetCheckbox(chkRecMsgError, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgFDTCall", Str(clsCheckbox.GetCheckbox(chkRecMsgFDTCall, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMsgCom", Str(clsCheckbox.GetCheckbox(chkRecMsgComm, 1, 0)))

        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgDebug", Str(clsCheckbox.GetCheckbox(chkDispMsgDebug, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgTrace", Str(clsCheckbox.GetCheckbox(chkDispMsgTrace, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgError", Str(clsCheckbox.GetCheckbox(chkDispMsgError, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgFDTCall", Str(clsCheckbox.GetCheckbox(chkDispMsgFDTCall, 1, 0)))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispMsgCom", Str(clsCheckbox.GetCheckbox(chkDispMsgComm, 1, 0)))

        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecRegExMsgText", regexRecMsgText.Text)
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispRegExMsgText", regexDispMsgText.Text)

        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispFilterTimeStamp", Str(clsCheckbox.GetCheckbox(chkDispTimeSpan, 1, 0)))
        ' Date and time are saved from their separate pickers, in the same ShortDate and LongTime
        ' formats that GetMonitorSettings parses with DateValue and TimeValue.
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartDate", FormatDateTime(dtpDispStartDate.Value, DateFormat.ShortDate))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispStartTime", FormatDateTime(dtpDispStartTime.Value, DateFormat.LongTime))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndDate", FormatDateTime(dtpDispEndDate.Value, DateFormat.ShortDate))
        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "DispEndTime", FormatDateTime(dtpDispEndTime.Value, DateFormat.LongTime))

        clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "RecMaxLogLen", txtRecMaxLogLength.Text)

        Return True

    End Function

    ''' <summary>
    ''' Copies the first timestamp into the start pickers or the last timestamp into the end
    ''' pickers. Rebuilding the value through New Date drops fractions of a second, so 12:00:05.750
    ''' becomes 12:00:05. This matches the whole-second precision used when settings are loaded.
    ''' </summary>
    Private Sub btGoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btDispGotoFirst.Click, _
            btDispGotoLast.Click
        If sender Is btDispGotoFirst Then
            Dim timeEnv As Date = New Date(m_FirstTimeStamp.Year, m_FirstTimeStamp.Month, m_FirstTimeStamp.Day, _
                    m_FirstTimeStamp.Hour, m_FirstTimeStamp.Minute, m_FirstTimeStamp.Second)
            dtpDispStartDate.Value = timeEnv
            dtpDispStartTime.Value = timeEnv
        ElseIf sender Is btDispGotoLast Then
            Dim timeEnv As Date = New Date(m_LastTimeStamp.Year, m_LastTimeStamp.Month, m_LastTimeStamp.Day, _
                    m_LastTimeStamp.Hour, m_LastTimeStamp.Minute, m_LastTimeStamp.Second)
            dtpDispEndDate.Value = timeEnv
            dtpDispEndTime.Value = timeEnv
        End If

    End Sub

    Private Sub btCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btCancel.Click
        Me.Close()
    End Sub

    Private Sub btOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btOK.Click

        ' m_Cancel is cleared only after a full save, so a rejected OK keeps the dialog open and
        ' the overload still returns False if the user then cancels.
        If SetMonitorSettings() = True Then
            m_Cancel = False
            Me.Close()
        Else
            MsgBox(m_Language.GetString("msgInvalidSettings", "Einige Einstellungen sind ungültig. Bitte korrigieren Sie rot gekennzeichnete Felder."), MsgBoxStyle.Information, m_Language.GetString("frmMonitorSettings", "Monitor Einstellungen"))
        End If

    End Sub

    ''' <summary>
    ''' The start/end pickers and both goto buttons are usable only while time filtering is checked.
    ''' </summary>
    Private Sub chkDispTimeSpan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDispTimeSpan.CheckedChanged

        Dim bCheck As Boolean = chkDispTimeSpan.Checked

        dtpDispStartDate.Enabled = bCheck
        dtpDispStartTime.Enabled = bCheck
        dtpDispEndDate.Enabled = bCheck
        dtpDispEndTime.Enabled = bCheck
        btDispGotoFirst.Enabled = bCheck
        btDispGotoLast.Enabled = bCheck

    End Sub


    ''' <summary>
    ''' Reads the registry before the base OnLoad raises the Load event. A failure is shown rather
    ''' than thrown, so the dialog still opens with whatever values were set before the error.
    ''' TraceOut is skipped in that case.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Try
            PWDebug.TraceIn()

            Call GetMonitorSettings()

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            Call PWDebug.ShowException(ex)
        End Try
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Removes the red marking set by SetMonitorSettings as soon as the user edits the field.
    ''' </summary>
    Private Sub txtRecMaxLogLength_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtRecMaxLogLength.TextChanged
        txtRecMaxLogLength.BackColor = Drawing.SystemColors.Window
    End Sub

    Public Sub New()
        InitializeComponent()

        ' Replaces the designer font with a regular-style copy of the system menu font.
        Me.Font = New Drawing.Font(SystemInformation.MenuFont, FontStyle.Regular)

    End Sub

End Class
