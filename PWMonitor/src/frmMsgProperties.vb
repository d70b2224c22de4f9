' Shows the details of the entry currently selected in a monitor control's grid: source,
' destination, formatted timestamp, localized message class and text. The form keeps a ctrlMonitor
' reference and refills itself whenever that monitor raises SelectionChanged. Next and Previous
' ask the monitor to move its selection, filtered by the regular expression in an expandable panel
' only while that panel is shown. OnLoad must create the language helper and load the strings
' before collapsing the panel and filling the fields, because both steps use those strings.
Option Strict Off
Option Explicit On

Imports PWUtil5.PWDebug
Imports PWID
Imports PWUtil5


Friend Class frmMsgProperties
  Inherits PWUtil5.frmBaseForm

  ''' <summary>
  ''' Declared WithEvents so m_Monitor_SelectionChanged is wired to whichever monitor the
  ''' constructor assigns.
  ''' </summary>
  Private WithEvents m_Monitor As ctrlMonitor

#Region "declarations"
  Private m_Language As clsControlLanguageHelper
  Private m_MainLanguage As clsLanguage
  ''' <summary>
  ''' Starts True so that the SetExpanded(False) call in OnLoad takes the collapse branch, hiding
  ''' the panel and shrinking the form once.
  ''' </summary>
  Private m_Expanded As Boolean = True
  Private m_MsgUnknown As String
  Private m_MsgDebug As String
  Private m_MsgTrace As String
  Private m_MsgError As String
  Private m_MsgFDTCall As String
  Private m_MsgCom As String

  'Merker für Expand, Collapse Text
  Private m_Expand As String
  Private m_Collapse As String
#End Region

  Sub New(ByVal Monitor As ctrlMonitor, ByVal language As PWUtil5.clsLanguage)
    MyBase.New()
    m_MainLanguage = language


    InitializeComponent()
    Font = New Font(SystemInformation.MenuFont, FontStyle.Regular)
    m_Monitor = Monitor
  End Sub

  ''' ---------------------------------------------------------------
  ''' <summary>
  ''' Setzt die Sprache für dieses Formular
  ''' </summary>
  ''' ---------------------------------------------------------------
  Private Sub SetLanguage()
    Dim sClass As String

    sClass = TypeName(Me)
    ' m_Language is only created in OnLoad, so this method must not run before that.
    m_Language.Update()

    'Meldunsklassen-Strings
    m_MsgUnknown = m_Language.GetString("MsgUnknown", "Unbekannt")
    m_MsgDebug = m_Language.GetString("MsgDebug", "Debug")
    m_MsgTrace = m_Language.GetString("MsgTrace", "Trace")
    m_MsgError = m_Language.GetString("MsgError", "Fehler")
    m_MsgFDTCall = m_Language.GetString("MsgFDTCall", "FDT-Aufruf")
    m_MsgCom = m_Language.GetString("MsgCom", "Komm-Ausgabe")

    'Expand/Collapse
    m_Expand = m_Language.GetString("Expand", "Erweitern")
    m_Collapse = m_Language.GetString("Collapse", "Reduzieren")

  End Sub


#Region "private functions"


  ''' ---------------------------------------------------------------
  ''' <summary>
  ''' fills form contents
  ''' </summary>
  ''' ---------------------------------------------------------------
  Private Sub Fillform()

    Dim bHasEntry As Boolean
    Dim iEntryNr As Integer
    Dim eMsgClass As MESSAGE_CLASS
    Dim sSource As String
    Dim sDestination As String
    Dim sMsgText As String
    Dim sMsgClass As String
    Dim dtmTimeStamp As Date
    Dim sRegEx As String

    sSource = ""
    sDestination = ""
    sMsgText = ""
    sRegEx = ""

    ' The selected row's values come back through the ByRef arguments, and the return value tells
    ' whether any row is selected.
    bHasEntry = m_Monitor.GetSelectedGridEntry(iEntryNr, sSource, sDestination, _
                                               dtmTimeStamp, eMsgClass, sMsgText)
    If bHasEntry Then

      txtSource.Text = sSource
      txtDestination.Text = sDestination
      txtTimeStamp.Text = Format$(dtmTimeStamp, m_Monitor.GetTimeStampFormat)

      'Nachrichtentyp aufbereiten
      Select Case eMsgClass
        Case MESSAGE_CLASS.MSG_DEBUG
          sMsgClass = m_MsgDebug
        Case MESSAGE_CLASS.MSG_TRACE
          sMsgClass = m_MsgTrace
        Case MESSAGE_CLASS.MSG_ERROR
          sMsgClass = m_MsgError
        Case MESSAGE_CLASS.MSG_FDTCALL
          sMsgClass = m_MsgFDTCall
        Case MESSAGE_CLASS.MSG_COM
          sMsgClass = m_MsgCom
        ' Any class value not listed here is shown with the localized "unknown" text.
        Case Else
          sMsgClass = m_MsgUnknown
      End Select

      txtMsgClass.Text = sMsgClass
      txtMsgText.Text = sMsgText
    Else 'kein Eintrag
      ' With no selection, every field is cleared so values from an earlier entry do not remain.
      txtSource.Text = ""
      txtDestination.Text = ""
      txtTimeStamp.Text = ""
      txtMsgClass.Text = ""
      txtMsgText.Text = ""
    End If

    ' Regulären Ausdruck nur auslesen, falls erweitert
    If m_Expanded Then
      sRegEx = CtrlRegExEditor1.Text
    End If

    ' Each button is enabled only if the monitor reports a further entry in that direction for the
    ' current pattern.
    btNext.Enabled = Me.m_Monitor.HasNextGridEntry(sRegEx)
    btPrev.Enabled = Me.m_Monitor.HasPreviousGridEntry(sRegEx)

  End Sub

  ''' ---------------------------------------------------------------
  ''' <summary>
  ''' Klappt Formular anhand des übergebenen Status auf (erweitert)
  ''' </summary>
  ''' ---------------------------------------------------------------
  Private Sub SetExpanded(ByVal Expanded As Boolean)

    ' Acting only on a real state change keeps the height adjustment from being applied twice;
    ' e.g. a 300-high form with a 120-high panel collapses to 180 and expands back to 300.
    If Expanded And Not m_Expanded Then
      pnlExpand.Visible = True
      Height = Height + pnlExpand.Height
      btExpand.Text = m_Collapse
      btExpand.ImageIndex = 1 ' Zurückklappen
      m_Expanded = True
    ElseIf Not Expanded And m_Expanded Then
      pnlExpand.Visible = False
      Height = Height - pnlExpand.Height
      btExpand.Text = m_Expand
      btExpand.ImageIndex = 0 ' Vergrößern
      m_Expanded = False
    End If

  End Sub


#End Region

#Region "Control events"

  Private Sub btClose_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btClose.Click
    Me.Close()
  End Sub


  ''' <summary>
  ''' One handler serves both buttons and tells them apart by eventSender. Fillform is not called
  ''' here, so the fields update only when the monitor raises SelectionChanged.
  ''' </summary>
  Private Sub btPrev_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btPrev.Click, btNext.Click

    ' Any error raised while reading the pattern or moving the selection is ignored and the
    ' handler simply continues.
    On Error Resume Next

    Dim sRegEx As String = ""

    ' Regulären Ausdruck nur auslesen, falls erweitert
    If m_Expanded Then
      sRegEx = CtrlRegExEditor1.Text
    End If

    If eventSender Is btNext Then
      m_Monitor.GotoNextGridEntry(sRegEx)
    Else 'btPrev
      m_Monitor.GotoPreviousGridEntry(sRegEx)
    End If
  End Sub

  Private Sub btExtend_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btExpand.Click
    SetExpanded(Not m_Expanded)
  End Sub


  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    Try
      TraceIn()

      m_Language = New clsControlLanguageHelper(m_MainLanguage, Me, Me.ToolTip)

      'Sprache des Formulars setzen
      SetLanguage()

      ' Collapsing before Fillform means the first button states are computed without a pattern.
      SetExpanded(False)

      Fillform()

      TraceOut(Nothing)

    Catch ex As Exception
      ' The exception is shown to the user, and base OnLoad still runs afterwards.
      ShowException(ex)
    End Try

    MyBase.OnLoad(e)
  End Sub


#End Region

#Region "Events of the Monitor Control"

  ''' <summary>
  ''' Both event arguments are ignored; the fields are always reread from the monitor's current
  ''' selection.
  ''' </summary>
  Private Sub m_Monitor_SelectionChanged(ByVal newRowIndex As Integer, _
                                         ByVal manyRowsSelected As Boolean) Handles m_Monitor.SelectionChanged
    Fillform()
  End Sub

#End Region

End Class
