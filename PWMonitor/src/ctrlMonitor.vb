' Shows log messages in a grid, either live as they arrive through PWBOLog events (recording mode)
' or read from a CSV file chosen by the user (display mode). A new descriptor goes through
' IsFilteredLog, which extracts source, destination, class and receipt time, then through
' IsFilteredGridEntry, which tests it against the filters of the current mode. Accepted messages
' reach AddGridEntry, and calls from other threads are marshalled with BeginInvoke. Each row keeps
' its entry number, object types and class enum as cell user data, which numbering, trimming,
' re-translation, sorting and CSV export read back. m_DisplayMode switches every filter and
' trimming step between the two modes, and the column layout is restored at initialization and
' saved at unload.
Imports PWUtil5
Imports MESSAGE_CLASS = PWMonitor.modGlobalConsts.MESSAGE_CLASS
Imports System.Globalization
Imports PWID
Imports PWID.Interfaces
Imports PWID.Classes
Imports PWID.Attributes
Imports PWID.Enumerations

''' <summary>
''' Implements IComparer so that the grid can sort its rows with this control as the comparer; see
''' Compare and flxComm_BeforeSort.
''' </summary>
Public Class ctrlMonitor
    Inherits PWUtil5.ctrlPWBase
    Implements IComparer

#Region "Member variables & delegates"
    'Events
    Public Event SelectionChanged(ByVal newRowIndex As Integer, ByVal manyRowsSelected As Boolean)

    'Constants
    Private Const CROWSYNTAXLEN As Integer = 6
    ''' <summary>
    ''' Fields are written without quoting, so every comma inside a value is replaced by a period on
    ''' export, and a value can never add a column when the file is split again on import.
    ''' </summary>
    Private Const CCSVDELIMITER As String = ","
    Private Const CDELIMREPLACER As String = "."
    ''' <summary>
    ''' Fixed pattern used for CSV files only, separate from the on-screen format built by
    ''' GetTimeStampFormat, so that btOpen_Click can parse saved values with ParseExact.
    ''' </summary>
    Private Const CCSVTIMESTAMPFORMAT As String = "dd-MM-yyyy HH:mm:ss.fff"
    ''' <summary>
    ''' Column keys address the grid columns and are also written as the CSV header, which
    ''' btOpen_Click matches to find each column, so the file never depends on the localized
    ''' captions.
    ''' </summary>
    Private Const CCOLENTRYNUMBER As String = "EntryNr"
    Private Const CCOLSOURCE As String = "Source"
    Private Const CCOLDESTINATION As String = "Destination"
    Private Const CCOLTIMESTAMP As String = "TimeStamp"
    Private Const CCOLMSGCLASS As String = "MsgClass"
    Private Const CCOLMSGTEXT As String = "MsgText"
    ''' <summary>
    ''' Lower bound in pixels, enforced after the user resizes a column.
    ''' </summary>
    Private Const COL_MINWIDTH As Integer = 50

    'Members
    Private m_Source As clsAddin

    ''' <summary>
    ''' Localized class names, filled by SetLanguage and written into the class column by
    ''' AddGridEntry.
    ''' </summary>
    Private m_MsgUnknown As String 'GUI-Text f³r unbekannte Meldungen
    Private m_MsgDebug As String 'GUI-Text f³r Debug
    Private m_MsgTrace As String 'GUI-Text f³r Trace
    Private m_MsgError As String 'GUI-Text f³r Fehler
    Private m_MsgFDTCall As String 'GUI-Text f³r FDT-Aufrufe
    Private m_MsgCom As String 'GUI-Text f³r Kommunikation

    ''' <summary>
    ''' The Rec* filters apply while recording live messages and the Disp* filters apply in display
    ''' mode. An empty pattern disables that check in IsFilteredGridEntry.
    ''' </summary>
    Private m_RecFilterRegExSource As String 'Filter-Regulµrer-Ausdruck f³r Quelle
    Private m_RecFilterRegExDest As String 'Filter-Regulµrer-Ausdruck f³r Ziel
    Private m_DispFilterRegExSource As String 'Filter-Regulµrer-Ausdruck f³r Quelle
    Private m_DispFilterRegExDest As String 'Filter-Regulµrer-Ausdruck f³r Ziel

    ''' <summary>
    ''' For each message class, True keeps messages of that class and False discards them in the
    ''' matching mode.
    ''' </summary>
    Private m_RecMsgDebug As Boolean 'Pr³fschalter f³r Debug-Meldungen vorhanden
    Private m_RecMsgTrace As Boolean 'Pr³fschalter f³r Trace-Meldungen vorhanden
    Private m_RecMsgError As Boolean 'Pr³fschalter f³r Fehler-Meldungen vorhanden
    Private m_RecMsgFDTCall As Boolean 'Pr³fschalter f³r FDT-Aufruf-Meldungen vorhanden
    Private m_RecMsgCom As Boolean 'Pr³fschalter f³r Komm-Meldungen vorhanden
    Private m_DispMsgDebug As Boolean 'Pr³fschalter f³r Debug-Meldungen anzeigen
    Private m_DispMsgTrace As Boolean 'Pr³fschalter f³r Trace-Meldungen anzeigen
    Private m_DispMsgError As Boolean 'Pr³fschalter f³r Fehler-Meldungen anzeigen
    Private m_DispMsgFDTCall As Boolean 'Pr³fschalter f³r FDT-Aufruf-Meldungen anzeigen
    Private m_DispMsgCom As Boolean 'Pr³fschalter f³r Komm-Meldungen anzeigen

    Private m_RecFilterRegExMsgText As String 'Filter-Regulµrer-Ausdruck f³r Meldungs-Text
    Private m_DispFilterRegExMsgText As String 'Filter-Regulµrer-Ausdruck f³r Meldungs-Text
    ''' <summary>
    ''' Used in display mode only, and both bounds are inclusive.
    ''' </summary>
    Private m_DispFilterTimeStamp As Boolean 'Filter sucht Meldungen linear ab StartDatum/Zeit bis EndDatum/Zeit
    Private m_DispFilterStartDateTime As Date 'Filter StartDatum/Zeit f³r m_DispFilterTimeStamp
    Private m_DispFilterEndDateTime As Date 'Filter EndDatum/Zeit f³r m_DispFilterTimeStamp

    ''' <summary>
    ''' Row limit that LimitLogLen enforces in recording mode.
    ''' </summary>
    Private m_RecMaxLogLen As Long 'max. L-nge der Meldungs-Warteschlange

    ''' <summary>
    ''' True means display mode: live events are ignored, filters hide rows instead of dropping
    ''' messages, no trimming takes place and file loading is enabled.
    ''' </summary>
    Private m_DisplayMode As Boolean = False 'Anzigemodus, keine Meldungsaufzeichnung
    ''' <summary>
    ''' Current indent in spaces for message text. It is raised after a text starting with '+',
    ''' lowered before a text starting with '-', and reset to 0 by ClearLogs and by the filter
    ''' methods.
    ''' </summary>
    Private m_StackDepth As Integer 'Tiefe des Einzugsstack f³r SEND und RECV Meldungen
    ''' <summary>
    ''' Number of data rows, kept in step by AddGridEntry and ClearGridEntry and compared against
    ''' m_RecMaxLogLen. Rows hidden by a filter still count.
    ''' </summary>
    Private m_LogLen As Long 'L-nge der Meldungs-Warteschlange
    ''' <summary>
    ''' Counts messages dropped by filters while recording, or rows hidden by ApplyFilter.
    ''' </summary>
    Private m_nFiltered As Long 'Gefilterte Meldungen
    ''' <summary>
    ''' Counts rows removed by LimitLogLen.
    ''' </summary>
    Private m_nDeleted As Long 'Gel÷schte Meldungen

    ''' <summary>
    ''' Signature matches AddLog, so a log event raised on another thread can be marshalled onto the
    ''' UI thread with BeginInvoke.
    ''' </summary>
    Private Delegate Sub AddLogDelegate(ByVal desc As QuaneVelLogDescriptor, ByVal Source As String, _
        ByVal SourceType As QuaneVelEnumObjectTyp, ByVal Destination As String, _
        ByVal DestinationType As QuaneVelEnumObjectTyp, ByVal MsgClass As MESSAGE_CLASS, _
        ByVal TimeStamp As Date)
    Private Delegate Sub ClearLogsDelegate()
    ''' <summary>
    ''' Both delegates are created once in the constructor and reused for every BeginInvoke call.
    ''' </summary>
    Private m_AddLogDelegate As AddLogDelegate 'Callback f³r Thread-Sicheres-Event: AddLog
    Private m_ClearLogsDelegate As ClearLogsDelegate 'Callback f³r Thread-Sicheres-Event: ClearLogs
#End Region

#Region "Language"
    'Language
    Private m_Language As clsControlLanguageHelper

    ''' <summary>
    ''' Reloads every user-visible text in the current language: the cached class names, the header
    ''' captions with their column menu entries, the class text of each existing row, and the window
    ''' caption. It must run after m_Source is set, because every string is read through its
    ''' language object.
    ''' </summary>
    Private Sub SetLanguage()
        Dim I As Integer
        Dim ClassName As String

        ClassName = TypeName(Me)
        m_Language.Update()

        'Nachrichten
        m_MsgUnknown = m_Source.MainLanguage.GetString(ClassName, "MsgUnknown", "Unbekannt")
        m_MsgDebug = m_Source.MainLanguage.GetString(ClassName, "MsgDebug", "Debug")
        m_MsgTrace = m_Source.MainLanguage.GetString(ClassName, "MsgTrace", "Trace")
        m_MsgError = m_Source.MainLanguage.GetString(ClassName, "MsgError", "Fehler")
        m_MsgFDTCall = m_Source.MainLanguage.GetString(ClassName, "MsgFDTCall", "FDT-Aufruf")
        m_MsgCom = m_Source.MainLanguage.GetString(ClassName, "MsgCom", "Komm-Ausgabe")

        With flxComm
            Dim str As String

            'Spalten¸berschriften
            .SetData(0, CCOLENTRYNUMBER, m_Source.MainLanguage.GetString(ClassName, "flxCommEntryNr", "Eintrag-Nr."))
            str = m_Source.MainLanguage.GetString(ClassName, "flxCommSource", "Quelle")
            .SetData(0, CCOLSOURCE, str)
            mnColumnSource.Text = str
            str = m_Source.MainLanguage.GetString(ClassName, "flxCommDestination", "Ziel")
            .SetData(0, CCOLDESTINATION, str)
            mnColumnDestination.Text = str
            str = m_Source.MainLanguage.GetString(ClassName, "flxCommTimeStamp", "Zeitstempel")
            .SetData(0, CCOLTIMESTAMP, str)
            mnColumnTimeStamp.Text = str
            str = m_Source.MainLanguage.GetString(ClassName, "flxCommMsgClass", "Klasse")
            .SetData(0, CCOLMSGCLASS, str)
            mnColumnMsgClass.Text = str
            str = m_Source.MainLanguage.GetString(ClassName, "flxCommMsgText", "Meldungs-Text")
            .SetData(0, CCOLMSGTEXT, str)
            mnColumnMsgText.Text = str

            'Aktualisierung der Klassen innerhalb der Meldungs-Liste
            For I = 2 To .Rows.Count()
                Select Case CInt(.GetUserData(I - 1, CCOLMSGCLASS))
                    Case MESSAGE_CLASS.MSG_DEBUG : str = m_MsgDebug
                    Case MESSAGE_CLASS.MSG_TRACE : str = m_MsgTrace
                    Case MESSAGE_CLASS.MSG_ERROR : str = m_MsgError
                    Case MESSAGE_CLASS.MSG_FDTCALL : str = m_MsgFDTCall
                    Case MESSAGE_CLASS.MSG_COM : str = m_MsgCom
                    Case Else : str = m_MsgUnknown
                End Select
                .SetData(I - 1, CCOLMSGCLASS, str)
            Next I
        End With

        'update caption
        Wnd.BeginSetCaption(clsGuid.GetGuid(False), m_Source.MainLanguage.GetString(ClassName, ClassName, "Trace-Monitor"), Nothing, Nothing)
    End Sub
#End Region

#Region "LOG handling"
    ''' <summary>
    ''' Drops every data row but keeps the header row (Count = 1) and resets all counters. As a
    ''' result, the next AddLog starts entry numbering again at 1.
    ''' </summary>
    Private Sub ClearLogs()
        'remove all from log
        flxComm.SuspendLayout()
        flxComm.Rows.Count = 1
        flxComm.ResumeLayout(False)

        'update variables
        m_StackDepth = 0
        m_LogLen = 0
        m_nFiltered = 0
        m_nDeleted = 0
    End Sub

    ''' <summary>
    ''' Numbers a new message one above the highest entry number now in the grid, or 1 when the grid
    ''' is empty, then writes the row. Example: if older rows were trimmed and rows 7, 8 and 9
    ''' remain, the next message gets 10. It runs on the UI thread, called either directly or
    ''' through m_AddLogDelegate.
    ''' </summary>
    Private Sub AddLog(ByVal desc As QuaneVelLogDescriptor, ByVal Source As String, _
            ByVal SourceType As QuaneVelEnumObjectTyp, ByVal Destination As String, _
            ByVal DestinationType As QuaneVelEnumObjectTyp, ByVal MsgClass As MESSAGE_CLASS, _
            ByVal TimeStamp As Date)
        Dim EntryNr As Integer

        If GetEntryNr(False, EntryNr) Then
            EntryNr += 1
        Else
            EntryNr = 1
        End If

        AddGridEntry(EntryNr, Source, SourceType, Destination, DestinationType, TimeStamp, MsgClass, desc.Description)
    End Sub

    ''' <summary>
    ''' Appends one row and fills every column. It is shared by live logging (AddLog) and file
    ''' loading (btOpen_Click). Display text goes into cell data, and the numeric values (entry
    ''' number, object types, class enum) go into user data for other methods to read back. Once the
    ''' grid is disposed the call does nothing, so a queued invoke arriving afterwards is harmless.
    ''' </summary>
    Private Sub AddGridEntry(ByVal EntryNr As Integer, ByVal Source As String, _
            ByVal SourceType As QuaneVelEnumObjectTyp, ByVal Destination As String, _
            ByVal DestinationType As QuaneVelEnumObjectTyp, ByVal TimeStamp As Date, _
            ByVal MsgClass As MESSAGE_CLASS, ByVal MsgText As String)
        Dim Row As C1.Win.C1FlexGrid.Row
        Dim MsgClassText As String

        Try
            If flxComm.IsDisposed Then
                Exit Sub
            End If
            ' After this point the row is appended and the timestamp header's sort glyph is
            ' cleared. New rows always go to the end, so the grid no longer shows the order the
            ' glyph would claim.
            flxComm.SuspendLayout()

            'add to grid list
            Row = flxComm.Rows.Add

            'update length of MonitorLog
            m_LogLen += 1

#If True Then
            'Neue Meldung am Ende einsortieren. Fehler: M³ll erscheint unten<>oben!
            ResetSortState()
#End If

            'set entry-number column
            flxComm.SetData(Row.SafeIndex, CCOLENTRYNUMBER, EntryNr)
            ' GetGridEntry and GetEntryNr read this user-data copy, not the displayed value.
            flxComm.SetUserData(Row.SafeIndex, CCOLENTRYNUMBER, EntryNr)

            'set source column
            flxComm.SetData(Row.SafeIndex, CCOLSOURCE, Source)
            ' The object type is kept as user data, and btSave_Click appends it in brackets when
            ' it is above 0.
            flxComm.SetUserData(Row.SafeIndex, CCOLSOURCE, SourceType)

            'set destination column
            flxComm.SetData(Row.SafeIndex, CCOLDESTINATION, Destination)
            flxComm.SetUserData(Row.SafeIndex, CCOLDESTINATION, DestinationType)

            'set time stamp column
            flxComm.SetData(Row.SafeIndex, CCOLTIMESTAMP, TimeStamp)

            'set message-class column
            Select Case MsgClass
                ' Debug, error and FDT-call rows get their own named grid style. Trace,
                ' communication and unknown rows keep the default style.
                Case MESSAGE_CLASS.MSG_DEBUG : MsgClassText = m_MsgDebug : Row.Style = flxComm.Styles("MsgDebug")
                Case MESSAGE_CLASS.MSG_TRACE : MsgClassText = m_MsgTrace
                Case MESSAGE_CLASS.MSG_ERROR : MsgClassText = m_MsgError : Row.Style = flxComm.Styles("MsgError")
                Case MESSAGE_CLASS.MSG_FDTCALL : MsgClassText = m_MsgFDTCall : Row.Style = flxComm.Styles("MsgFDTCall")
                Case MESSAGE_CLASS.MSG_COM : MsgClassText = m_MsgCom
                Case Else : MsgClassText = m_MsgUnknown
            End Select
            flxComm.SetData(Row.SafeIndex, CCOLMSGCLASS, MsgClassText)
            flxComm.SetUserData(Row.SafeIndex, CCOLMSGCLASS, MsgClass)

            'set message-text column
            MsgClassText = MsgText
            ' Text longer than 10000 characters is cut to its first 10000 characters before any
            ' indent is added.
            If MsgClassText.Length > 10000 Then
                MsgClassText = MsgClassText.Substring(0, 10000)
            End If
            ' Indent example: '+A' at depth 0 is shown unindented and raises the depth to 1, 'B'
            ' is then shown as ' B', and '-A' first lowers the depth to 0 and is shown unindented.
            ' The depth never drops below 0.
            If Mid(MsgClassText, 1, 1) = "-" Then
                m_StackDepth -= 1
                If m_StackDepth < 0 Then
                    m_StackDepth = 0
                End If
            End If
            If m_StackDepth > 0 Then
                MsgClassText = Space(m_StackDepth) & MsgClassText
            End If
            flxComm.SetData(Row.SafeIndex, CCOLMSGTEXT, MsgClassText)
            ' The check uses the original text, so the increase only applies from the next row
            ' onward.
            If Mid(MsgText, 1, 1) = "+" Then
                m_StackDepth += 1
            End If

            'set height to adjust to message text
            flxComm.AutoSizeRow(Row.SafeIndex)

            'remove log entries>max-log-length
            If Not m_DisplayMode Then
                ' Rows in display mode come from a file and are never trimmed; the row height has
                ' already been fitted to the text above.
                LimitLogLen()
            End If

            flxComm.ResumeLayout(False)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the message is to be dropped. The ByRef values are filled in either way.
    ''' Any descriptor with a destination counts as an FDT call, whatever its Typ, and a Typ not
    ''' listed below stays MSG_UNKNOWN. If the object cannot be cast to IQuaneVelInfomation, its
    ''' type name is used as its name.
    ''' </summary>
    Private Function IsFilteredLog(ByVal desc As QuaneVelLogDescriptor, _
            ByRef Source As String, ByRef SourceType As QuaneVelEnumObjectTyp, _
            ByRef Destination As String, ByRef DestinationType As QuaneVelEnumObjectTyp, _
            ByRef MsgClass As MESSAGE_CLASS, ByRef TimeStamp As Date) As Boolean
        Dim infomation As IQuaneVelInfomation

        MsgClass = MESSAGE_CLASS.MSG_UNKNOWN

        ' Type 0 marks a missing object, and btSave_Click writes no bracket suffix for it.
        SourceType = CType(0, QuaneVelEnumObjectTyp)
        Source = ""
        If Not (desc.Source Is Nothing) Then
            SourceType = desc.Source.ObjectTyp
            Try
                infomation = CType(desc.Source, IQuaneVelInfomation)
                Source = infomation.Name
            Catch ex As Exception
                Source = TypeName(desc.Source)
            End Try
        End If

        'get destination and type
        DestinationType = CType(0, QuaneVelEnumObjectTyp)
        Destination = ""
        If Not (desc.Destination Is Nothing) Then
            MsgClass = MESSAGE_CLASS.MSG_FDTCALL
            DestinationType = desc.Destination.ObjectTyp
            Try
                infomation = CType(desc.Destination, IQuaneVelInfomation)
                Destination = infomation.Name
            Catch ex As Exception
                Destination = TypeName(desc.Destination)
            End Try
        End If

        'set message class column
        If MsgClass <> MESSAGE_CLASS.MSG_FDTCALL Then
            Select Case desc.Typ
                Case QuaneVelEnumLogTyp.CONSOLE_LOG : MsgClass = MESSAGE_CLASS.MSG_DEBUG
                Case QuaneVelEnumLogTyp.TRACE_LOG : MsgClass = MESSAGE_CLASS.MSG_TRACE
                Case QuaneVelEnumLogTyp.USER_ERROR_LOG, QuaneVelEnumLogTyp.SYSTEM_ERROR_LOG : MsgClass = MESSAGE_CLASS.MSG_ERROR
                Case QuaneVelEnumLogTyp.COMMUNICATION_LOG : MsgClass = MESSAGE_CLASS.MSG_COM
            End Select
        End If

        'set time stamp column
        TimeStamp = Now

        ' The time stamp is the moment of processing (Now), not a value from the descriptor, so
        ' history replayed in OnHandleCreated carries the replay time. Filtering runs on the
        ' caller's thread against the filters of the current mode.
        Return IsFilteredGridEntry(Source, Destination, TimeStamp, MsgClass, desc.Description)
    End Function

    ''' <summary>
    ''' Returns True when a message must be dropped (recording mode) or hidden (display mode). The
    ''' checks run in order: source pattern, destination pattern, class switch, text pattern, then
    ''' the time range in display mode only. The first failing check decides. MSG_UNKNOWN passes the
    ''' class check because no case handles it. Called by IsFilteredLog for new messages and by
    ''' ApplyFilter for rows already in the grid.
    ''' </summary>
    Private Function IsFilteredGridEntry(ByVal Source As String, ByVal Destination As String, _
            ByVal TimeStamp As Date, ByVal MsgClass As MESSAGE_CLASS, _
            ByVal MsgText As String) As Boolean

        'Filter Quelle und Ziel
        If Not m_DisplayMode Then 'Aufzeichnungsmodus/Anzeigemodus
            'Aufzeichnungsmodus
            If Len(m_RecFilterRegExSource) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExSource, Source) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
            If Len(m_RecFilterRegExDest) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExDest, Destination) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
        Else
            'Anzeigemodus
            If Len(m_DispFilterRegExSource) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExSource, Source) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
            If Len(m_DispFilterRegExDest) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExDest, Destination) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
        End If

        'Filter Meldungsklasse
        Select Case MsgClass
            Case MESSAGE_CLASS.MSG_FDTCALL
                ' IIf picks the display switch or the recording switch for this class, and a
                ' cleared switch discards the message.
                If CBool(IIf(m_DisplayMode, Not m_DispMsgFDTCall, Not m_RecMsgFDTCall)) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_DEBUG
                If CBool(IIf(m_DisplayMode, Not m_DispMsgDebug, Not m_RecMsgDebug)) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_TRACE
                If CBool(IIf(m_DisplayMode, Not m_DispMsgTrace, Not m_RecMsgTrace)) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_ERROR
                If CBool(IIf(m_DisplayMode, Not m_DispMsgError, Not m_RecMsgError)) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            Case MESSAGE_CLASS.MSG_COM
                If CBool(IIf(m_DisplayMode, Not m_DispMsgCom, Not m_RecMsgCom)) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
        End Select

        'Filter Meldungs-Text
        If Not m_DisplayMode Then
            If Len(m_RecFilterRegExMsgText) > 0 Then
                If Not IsRegExMatch(m_RecFilterRegExMsgText, MsgText) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
        Else
            If Len(m_DispFilterRegExMsgText) > 0 Then
                If Not IsRegExMatch(m_DispFilterRegExMsgText, MsgText) Then
                    'verwerfen: --- nicht gefunden ---
                    Return True
                End If
            End If
        End If
        ' Both bounds are inclusive. Example: with start 10:00:00 and end 10:05:00, a row at
        ' 10:05:00.000 is kept and a row at 10:05:00.001 is hidden.
        If m_DispFilterTimeStamp And m_DisplayMode Then
            If Date.Compare(TimeStamp, m_DispFilterStartDateTime) < 0 Then
                Return True
            End If
            If Date.Compare(TimeStamp, m_DispFilterEndDateTime) > 0 Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Removes the oldest rows one at a time until m_LogLen is no greater than m_RecMaxLogLen. The
    ''' oldest row is the one with the lowest entry number, found by GetGridEntry(True). Example:
    ''' with a limit of 1000 and 1003 rows, the three lowest-numbered rows go. The loop also stops
    ''' once only the header remains.
    ''' </summary>
    Private Sub LimitLogLen()
        Dim Index As Integer

        If m_DisplayMode Then
            Exit Sub
        End If

        'Laenge der Warteschlangen <= max-length-Einstellung sicherstellen
        While (m_LogLen > m_RecMaxLogLen) And (flxComm.Rows.Count() > 1)
            ' Each pass scans the whole grid for the lowest number, so the cost grows with the row
            ' count times the number of rows removed.
            Index = GetGridEntry(True)
            If Index > 0 Then
                ClearGridEntry(Index)
                m_nDeleted += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Works in display mode only. It re-tests every existing row against the display filters and
    ''' hides or shows it without removing anything, so changing the filters again can bring rows
    ''' back. m_nFiltered is counted again from zero. The class comes from user data because the
    ''' shown class text is localized, and the tested message text is the displayed one, indent
    ''' spaces included.
    ''' </summary>
    Private Sub ApplyFilter()
        Dim I As Integer

        If Not m_DisplayMode Then
            Exit Sub
        End If

        'UPDATE MESSAGES LIST
        m_nFiltered = 0
        For I = 2 To flxComm.Rows.Count
            If Not IsFilteredGridEntry(flxComm.GetData(I - 1, CCOLSOURCE), flxComm.GetData(I - 1, CCOLDESTINATION), _
                                       flxComm.GetData(I - 1, CCOLTIMESTAMP), flxComm.GetUserData(I - 1, CCOLMSGCLASS), _
                                       flxComm.GetData(I - 1, CCOLMSGTEXT)) Then
                flxComm.Rows(I - 1).Visible = True
            Else
                flxComm.Rows(I - 1).Visible = False
                m_nFiltered += 1
            End If
        Next I

    End Sub

    ''' <summary>
    ''' Works in display mode only and permanently removes the rows that ApplyFilter has hidden, so
    ''' they cannot be shown again by a later filter change.
    ''' </summary>
    Private Sub ClearFilteredLogs()
        Dim I As Integer

        If Not m_DisplayMode Then
            Exit Sub
        End If

        'remove nonvisible from screen
        'loop from last to first row
        'starting with the last row avoids index changes by row removing
        flxComm.SuspendLayout()
        For I = flxComm.Rows.Count To 2 Step -1
            'check visiblity
            If Not flxComm.Rows(I - 1).Visible Then 'force removing if filter-entry
                'remove entry
                ClearGridEntry(I - 1)
            End If
        Next
        flxComm.ResumeLayout(False)

        'update variables
        m_StackDepth = 0
        m_nFiltered = 0
    End Sub

    ''' <summary>
    ''' Runs when the control is back in recording mode. It makes every row visible again, undoing
    ''' ApplyFilter, and resets the indent and filter counters.
    ''' </summary>
    Private Sub ResetFilter()
        Dim I As Integer

        If m_DisplayMode Then
            Exit Sub
        End If

        'show all in screen
        flxComm.SuspendLayout()
        For I = 2 To flxComm.Rows.Count
            flxComm.Rows(I - 1).Visible = True
        Next
        flxComm.ResumeLayout(False)

        'update variables
        m_StackDepth = 0
        m_nFiltered = 0
    End Sub

    ''' <summary>
    ''' Removes one row and keeps m_LogLen in step, never letting it fall below 0.
    ''' </summary>
    Private Sub ClearGridEntry(ByVal index As Integer)
        'update length of MonitorLog
        m_LogLen -= 1
        If m_LogLen < 0 Then
            m_LogLen = 0
        End If

        'remvoe from grid list
        flxComm.Rows.Remove(index)
    End Sub

    ''' <summary>
    ''' Reads the time stamp of the row with the lowest entry number (first = True) or the highest.
    ''' When there are no data rows it returns False and leaves TimeStamp unchanged.
    ''' </summary>
    Private Function GetTimeStamp(ByVal first As Boolean, ByRef TimeStamp As Date) As Boolean
        Dim index As Integer

        index = GetGridEntry(first)
        If index > 0 Then
            TimeStamp = CDate(flxComm.GetData(index, CCOLTIMESTAMP))
        End If
        Return index > 0
    End Function

    ''' <summary>
    ''' Same lookup as GetTimeStamp but returns the entry number. AddLog calls it with first = False
    ''' to continue the numbering.
    ''' </summary>
    Private Function GetEntryNr(ByVal first As Boolean, ByRef EntryNr As Integer) As Boolean
        Dim index As Integer

        index = GetGridEntry(first)
        If index > 0 Then
            EntryNr = flxComm.GetUserData(index, CCOLENTRYNUMBER)
        End If
        Return index > 0
    End Function

    ''' <summary>
    ''' Returns the grid row index of the row with the lowest (first) or highest entry number, or 0
    ''' when only the header row exists. Example: rows numbered 5, 3 and 7 give the row of 3 for
    ''' first and the row of 7 for last. The CurrentEntryNr = 0 test lets the first row seed the
    ''' minimum, and ties keep the earliest row.
    ''' </summary>
    Private Function GetGridEntry(ByVal first As Boolean) As Integer
        Dim I As Integer
        Dim FoundEntryNr As Integer
        Dim CurrentEntryNr As Integer
        Dim CurrentEntryIndex As Integer

        CurrentEntryNr = 0
        CurrentEntryIndex = 0
        For I = 2 To flxComm.Rows.Count
            FoundEntryNr = flxComm.GetUserData(I - 1, CCOLENTRYNUMBER)
            If first Then
                'FIRST GRID ENTRY
                If (FoundEntryNr < CurrentEntryNr) Or (CurrentEntryNr = 0) Then
                    CurrentEntryNr = FoundEntryNr
                    CurrentEntryIndex = I - 1
                End If
            Else
                'LAST GRID ENTRY
                If FoundEntryNr > CurrentEntryNr Then
                    CurrentEntryNr = FoundEntryNr
                    CurrentEntryIndex = I - 1
                End If
            End If
        Next
        Return CurrentEntryIndex
    End Function
#End Region

#Region "Import/Export .CSV-Formatet-Dateien"
    ''' <summary>
    ''' Reverses the '[n]' suffix written by btSave_Click. The text is split at each '[' with
    ''' clsStringUtil.NextString, and all pieces but the last are joined back with '[', so only the
    ''' last bracket counts as the suffix. The piece read up to ']' is returned when it is numeric,
    ''' otherwise 0.
    ''' </summary>
    Private Function ExtractEnumInBrackets(ByRef str As String) As Integer
        Dim buffer As String
        Dim nBuf As String

        'EXTRACT STRING WITH ENUM BETWEEN BRACKETS
        buffer = clsStringUtil.NextString(str, "[")
        While str.IndexOf("[") >= 0
            buffer = buffer & "[" & clsStringUtil.NextString(str, "[")
        End While
        nBuf = clsStringUtil.NextString(str, "]")
        str = buffer

        'RETURN ENUM NR
        If IsNumeric(nBuf) Then
            Return CInt(nBuf)
        Else
            Return 0
        End If
    End Function
#End Region

#Region "Record Search"
    ''' <summary>
    ''' The Has* functions only test whether another visible match exists; the Goto* functions also
    ''' select it.
    ''' </summary>
    Friend Function HasNextGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, True, False)
    End Function

    Friend Function HasPreviousGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, False, False)
    End Function

    Friend Function GotoNextGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, True, True)
    End Function

    Friend Function GotoPreviousGridEntry(ByVal pattern As String) As Boolean
        Return FindGridEntry(pattern, False, True)
    End Function

    ''' <summary>
    ''' Walks the visible rows starting after the last selected row when going forward, or before
    ''' the first selected row when going back. Without a selection it starts from the matching end
    ''' of the grid. It stops at the first row whose displayed message text matches the pattern, and
    ''' an empty pattern matches the next visible row. With DoSelect, the match replaces the whole
    ''' selection and is scrolled into view.
    ''' </summary>
    Private Function FindGridEntry(ByVal FilterRegExpression As String, _
            ByVal NextEntry As Boolean, ByVal DoSelect As Boolean) As Boolean
        Dim Found As Boolean = False
        Dim Entry As String
        Dim Rec As Integer
        Dim Row As C1.Win.C1FlexGrid.Row

        'FIND GRID ENTRIY
        If flxComm.Rows.Selected.Count >= 1 Then
            If NextEntry Then
                Rec = flxComm.Rows.Selected(flxComm.Rows.Selected.Count - 1).SafeIndex()
            Else
                Rec = flxComm.Rows.Selected(0).SafeIndex()
            End If
        Else
            ' The start values sit just outside the data rows: 0 so a forward search begins at row
            ' 1, and Rows.Count so a backward search begins at the last row.
            If NextEntry Then
                Rec = 0
            Else
                Rec = flxComm.Rows.Count
            End If
        End If

        ' Example: with 5 grid rows (the header plus 4), a forward search visits rows 1 to 4, and
        ' a backward search stops after checking row 1. Header row 0 is never examined.
        While (NextEntry And (flxComm.Rows.Count > Rec + 1)) Or ((Not NextEntry) And (Rec > 1))

            'NEXT GRID ENTRY
            Rec += CInt(IIf(NextEntry, 1, -1))

            'CHECK IF GRID ENTRY MATCHES CONDITIONS
            If flxComm.Rows.Item(Rec).Visible Then
                'CHECK REGULAR EXPRESSION
                Entry = flxComm.GetData(Rec, CCOLMSGTEXT)
                If Len(FilterRegExpression) > 0 Then
                    If IsRegExMatch(FilterRegExpression, Entry) Then
                        Found = True
                        Exit While
                    End If
                Else
                    Found = True
                    Exit While
                End If
            End If

        End While

        'FOUND?
        If (Found) And (DoSelect) Then
            'DESELECT ALL SELECTIONS
            For Each Row In flxComm.Rows.Selected
                Row.Selected = False
            Next

            'SELECT NEXT GRID ENTRY
            flxComm.Rows.Item(Rec).Selected = True

            'ENSURE VISIBILITY OF SELECTED GRID ENTRY
            flxComm.ShowCell(Rec, 0)

            Return True
        End If

        Return Found

    End Function

    ''' <summary>
    ''' With exactly one row selected, fills every ByRef value from it and returns True. With no
    ''' rows or several rows selected, it returns False and leaves the values unchanged. The class
    ''' comes from user data as the enum; the rest comes from displayed cells, so MsgText includes
    ''' any indent spaces.
    ''' </summary>
    Friend Function GetSelectedGridEntry(ByRef EntryNr As Integer, ByRef Source As String, _
            ByRef Destination As String, ByRef TimeStamp As Date, ByRef MsgClass As MESSAGE_CLASS, _
            ByRef MsgText As String) As Boolean
        Dim Row As Integer

        If flxComm.Rows.Selected.Count = 1 Then
            Row = flxComm.Rows.Selected(0).SafeIndex
            EntryNr = flxComm.GetData(Row, CCOLENTRYNUMBER)
            Source = flxComm.GetData(Row, CCOLSOURCE)
            Destination = flxComm.GetData(Row, CCOLDESTINATION)
            TimeStamp = flxComm.GetData(Row, CCOLTIMESTAMP)
            MsgClass = flxComm.GetUserData(Row, CCOLMSGCLASS)
            MsgText = flxComm.GetData(Row, CCOLMSGTEXT)
            Return True
        End If
        Return False
    End Function
#End Region

#Region "Zeitstempel-Format"
    ''' <summary>
    ''' Builds the on-screen time stamp format from the current culture's short date and long time
    ''' patterns, adding milliseconds after the seconds. Example: 'HH:mm:ss' becomes 'HH:mm:ss.fff',
    ''' and with a short date of 'dd.MM.yyyy' the result is 'dd.MM.yyyy  HH:mm:ss.fff', with two
    ''' spaces between. A pattern with a single 'm' has each 's' replaced by 's.fff'. A pattern with
    ''' no 'm' at all gets no milliseconds.
    ''' </summary>
    Friend Function GetTimeStampFormat() As String
        Dim str As String

        str = DateTimeFormatInfo.CurrentInfo.LongTimePattern
        If InStr(str, "mm") > 0 Then
            str = str.Replace("ss", "ss.fff")
        ElseIf InStr(str, "m") > 0 Then
            str = str.Replace("s", "s.fff")
        End If
        str = DateTimeFormatInfo.CurrentInfo.ShortDatePattern & "  " & str

        Return str
    End Function
#End Region

#Region "IQuaneVelInfomation"
    Protected Overrides ReadOnly Property IQuaneVelDescriptor_Id() As String
        Get
            Return "{9D188F36-B1E5-410b-A9A1-FA683F5B9236}"
        End Get
    End Property

    Public Overrides ReadOnly Property IQuaneVelInfomation_Icon() As System.Drawing.Icon
        Get
            ' The icon is loaded from an embedded resource named MONITOR.ICO, looked up relative
            ' to this control's type.
            Return New System.Drawing.Icon(Me.GetType, "MONITOR.ICO")
        End Get
    End Property
#End Region

#Region "initialization"
    ''' <summary>
    ''' Runs only when the base initialization succeeds. It stores the source object, registers this
    ''' window's id with it, restores the column layout, then builds the language helper and applies
    ''' all texts. It returns False when the base fails or when any step throws, because the
    ''' exception is shown and ret stays False.
    ''' </summary>
    Protected Overrides Function OnInitialized() As Boolean
        Dim ret As Boolean = False
        Try
            PWDebug.TraceIn()

            'BASE
            If MyBase.OnInitialized Then
                'OBJECT DESCRIPTORS
                m_Source = Source

                'language
                m_Language = New clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)

                'set control-id of trace monitor dialog
                m_Source.MonitorWndId = Wnd.Id

                'load settings
                LoadSettings()

                'language
                m_Language = New clsControlLanguageHelper(m_Source.MainLanguage, Me, Nothing)
                ' Must come after LoadSettings and the assignment of m_Source, because it writes
                ' the column captions and reads every string through m_Source.
                SetLanguage()
                ret = True
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return ret
    End Function

    Protected Overrides Function OnUnload() As Boolean
        Dim ret As Boolean = False
        Try
            PWDebug.TraceIn()

            'BASE
            If MyBase.OnUnload Then
                'save settings
                SaveSettings()

                'OBJECT DESCRIPTORS
                If Not m_Source Is Nothing Then
                    'set control-id of trace monitor dialog to zero
                    m_Source.MonitorWndId = ""
                    ' Once the window id is cleared and m_Source is released, OnLanguage and the
                    ' dialogs can no longer reach the language object.
                    m_Source = Nothing
                End If

                'notice: be sure to remove this eventhandler, otherwise
                'remain monitors listens while active!
                If Not PWBOLog Is Nothing Then
                    RemoveHandler PWBOLog.LogEvent, AddressOf Log_Log
                    RemoveHandler PWBOLog.ClearEvent, AddressOf Log_Clear
                End If

                ret = True
            End If

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Hands this control's language id to the source's language object before SetLanguage reloads
    ''' the texts, so the texts come out in the new language.
    ''' </summary>
    Protected Overrides Sub OnLanguage()
        Try
            PWDebug.TraceIn()

            'BASE
            MyBase.OnLanguage()

            'language
            m_Source.MainLanguage.SetLanguageLcid(Me.Language, False)
            SetLanguage()

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

#End Region

#Region "LOG-EventHandler"
    ''' <summary>
    ''' Handles each new log event, which may be raised on a non-UI thread. It ignores events in
    ''' display mode and events with no descriptor. Accepted messages are added directly when
    ''' already on the UI thread and queued with BeginInvoke otherwise, so the grid is only touched
    ''' from its own thread. Rejected messages only raise m_nFiltered. Exceptions are swallowed, so
    ''' nothing from the monitor reaches the code that raised the event.
    ''' </summary>
    Private Sub Log_Log(ByVal sender As Object, ByVal e As PWID.EventArgs.QuaneVelEventLogDescriptorArgs)
        Dim log As QuaneVelLogDescriptor
        Dim Source As String = ""
        Dim SourceType As QuaneVelEnumObjectTyp
        Dim Destination As String = ""
        Dim DestinationType As QuaneVelEnumObjectTyp
        Dim MsgClass As MESSAGE_CLASS
        Dim TimeStamp As Date

        Try
            log = e.Log

            If m_DisplayMode Then
                Exit Sub
            End If

            If log Is Nothing Then
                Exit Sub
            End If

            'LOG IN GUI
            If Not IsFilteredLog(log, Source, SourceType, Destination, DestinationType, MsgClass, TimeStamp) Then
                If Not Me.InvokeRequired Then
                    AddLog(log, Source, SourceType, Destination, DestinationType, MsgClass, TimeStamp)
                Else
                    ' The order of the array elements must match the parameters of AddLogDelegate.
                    BeginInvoke(m_AddLogDelegate, New Object() {log, Source, SourceType, Destination, DestinationType, MsgClass, TimeStamp})
                End If
            Else
                m_nFiltered += 1
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Empties the grid when the shared log is cleared, marshalled to the UI thread the same way as
    ''' Log_Log.
    ''' </summary>
    Private Sub Log_Clear(ByVal sender As Object, ByVal e As PWID.EventArgs.QuaneVelEventActionBaseArgs)
        Try
            If Not (Me.InvokeRequired()) Then
                ClearLogs()
            Else
                BeginInvoke(m_ClearLogsDelegate)
            End If
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "General"
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        GetMonitorSettings()
        ' Display format for time stamps. CSV files use CCSVTIMESTAMPFORMAT instead.
        flxComm.Cols(CCOLTIMESTAMP).Format = GetTimeStampFormat()
        ' This first call stores the grid's original highlight style before the inactive look
        ' replaces it.
        ChangeHighlightStyle(False)

        ' The delegates must exist before OnHandleCreated subscribes to the log events, because
        ' Log_Log hands them to BeginInvoke.
        m_AddLogDelegate = New AddLogDelegate(AddressOf AddLog)
        m_ClearLogsDelegate = New ClearLogsDelegate(AddressOf ClearLogs)

        'Panel m_panelTransparent unsichtbar machen
        ButtonBar.UseMaxLeftOffset = True
        ButtonBar.SetMinWidth(panelMode, panelMode.Width)
        ButtonBar.SetMaxWidth(panelMode, 0)
    End Sub
#End Region

    'Buttons
#Region "Buttons"
    ''' <summary>
    ''' In recording mode the shared log is cleared, and this grid follows through Log_Clear. In
    ''' display mode the rows came from a file, so only this grid is emptied.
    ''' </summary>
    Private Sub btClear_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btClear.Click
        If Not m_DisplayMode Then
            'delete logs from main window
            PWBOLog.BeginClear(clsGuid.GetGuid(False), Nothing, Nothing)
        Else
            'delete logs from this window only
            ClearLogs()
        End If
    End Sub

    ''' <summary>
    ''' Writes a header line of column keys in the current column order, then one line per visible
    ''' data row, so rows hidden by a filter are not saved. Source, destination and class get their
    ''' numeric value appended as '[n]' when it is above 0 (above MSG_UNKNOWN for the class), which
    ''' ExtractEnumInBrackets reads back. Any error jumps to Save_End, where the file is closed with
    ''' errors ignored, keeping whatever lines were already written.
    ''' </summary>
    Private Sub btSave_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btSave.Click
        Dim Fields(flxComm.Cols.Count - 1) As String
        Dim TextLine As String
        Dim str As String = ""
        Dim FileNr As Integer
        Dim FileName As String
        Dim Row As Integer
        Dim Col As Integer
        Dim ColName As String

        'Dialogbox anzeigen
        With comdlgSave
            If .ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            FileName = .FileName
        End With

        'FileName speichern
        On Error GoTo Save_End
        FileNr = FreeFile()
        FileOpen(FileNr, FileName, OpenMode.Output)

        'Header schreiben
        For Col = 1 To flxComm.Cols.Count
            ' Keys go into the header instead of localized captions, so a file loads under any
            ' language.
            Fields.SetValue(flxComm.Cols(Col - 1).Name.Replace(CCSVDELIMITER, CDELIMREPLACER), Col - 1)
        Next Col
        TextLine = Join(Fields, CCSVDELIMITER)
        PrintLine(FileNr, TextLine)

        'Daten schreiben
        For Row = 2 To flxComm.Rows.Count
            If flxComm.Rows(Row - 1).Visible Then
                For Col = 1 To flxComm.Cols.Count
                    'get string
                    ColName = flxComm.Cols(Col - 1).Name
                    Select Case ColName
                        Case CCOLENTRYNUMBER
                            str = CStr(flxComm.GetData(Row - 1, CCOLENTRYNUMBER))
                        Case CCOLSOURCE
                            str = CStr(flxComm.GetData(Row - 1, CCOLSOURCE))
                            If CInt(flxComm.GetUserData(Row - 1, CCOLSOURCE)) > 0 Then
                                str &= "[" & CStr(flxComm.GetUserData(Row - 1, CCOLSOURCE)) & "]"
                            End If
                        Case CCOLDESTINATION
                            str = CStr(flxComm.GetData(Row - 1, CCOLDESTINATION))
                            If CInt(flxComm.GetUserData(Row - 1, CCOLDESTINATION)) > 0 Then
                                str &= "[" & CStr(flxComm.GetUserData(Row - 1, CCOLDESTINATION)) & "]"
                            End If
                        Case CCOLTIMESTAMP
                            ' Uses the fixed CSV pattern so btOpen_Click can parse the value back
                            ' with ParseExact.
                            str = Format(flxComm.GetData(Row - 1, CCOLTIMESTAMP), CCSVTIMESTAMPFORMAT)
                        Case CCOLMSGCLASS
                            str = CStr(flxComm.GetData(Row - 1, CCOLMSGCLASS))
                            If CInt(flxComm.GetUserData(Row - 1, CCOLMSGCLASS)) > MESSAGE_CLASS.MSG_UNKNOWN Then
                                str &= "[" & CStr(flxComm.GetUserData(Row - 1, CCOLMSGCLASS)) & "]"
                            End If
                        Case CCOLMSGTEXT
                            str = CStr(flxComm.GetData(Row - 1, CCOLMSGTEXT))
                    End Select

                    'replace delimiter ',' with '.'
                    Fields.SetValue(str.Replace(CCSVDELIMITER, CDELIMREPLACER), Col - 1)
                Next Col
                TextLine = Join(Fields, CCSVDELIMITER)
                PrintLine(FileNr, TextLine)
            End If
        Next Row

Save_End:
        On Error Resume Next
        FileClose(FileNr)
        On Error GoTo 0

    End Sub

    'Log-Datei laden
    Private Sub btOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btOpen.Click
        ' Loads a file written by btSave_Click into the grid, replacing its contents. The open
        ' button is enabled only in display mode, so AddGridEntry does not trim the loaded rows,
        ' and the display filters are applied at the end.
        Dim Para As String
        Dim TextLine As String
        Dim FileNr As Integer
        Dim FileName As String
        ' Column positions are 1-based and stay 0 when a key is missing from the header. ColIndex
        ' starts at 1, so the case for a missing column never matches.
        Dim ColIndEntryNr As Integer = 0
        Dim ColIndSource As Integer
        Dim ColIndDestination As Integer
        Dim ColIndTimeStamp As Integer
        Dim ColIndMsgClass As Integer
        Dim ColIndMsgText As Integer
        Dim RowIndex As Integer
        Dim ColIndex As Integer
        Dim EntryNr As Integer
        Dim Source As String = ""
        Dim SourceType As QuaneVelEnumObjectTyp = CType(0, QuaneVelEnumObjectTyp)
        Dim Destination As String = ""
        Dim DestinationType As QuaneVelEnumObjectTyp = CType(0, QuaneVelEnumObjectTyp)
        Dim TimeStamp As Date
        Dim MsgClass As MESSAGE_CLASS = MESSAGE_CLASS.MSG_UNKNOWN
        Dim MsgText As String = ""
        Dim SepartaredFieldData() As String

        'Dialogbox anzeigen
        With comdlgOpen
            If .ShowDialog() <> DialogResult.OK Then
                Exit Sub
            End If
            FileName = .FileName
        End With

        'FileName speichern
        On Error GoTo Open_End
        FileNr = FreeFile()
        FileOpen(FileNr, FileName, OpenMode.Input)

        'Spaltenindex ermitteln (Einstellungen sind Sprachabh-ngig!)
        Seek(FileNr, 1) 'BOM-Bytes ³berspringen
        ' The grid is cleared only after the file has opened, so a failed open leaves the current
        ' rows in place.
        ClearLogs()
        TextLine = LineInput(FileNr)
        ' Header fields are trimmed and matched against the column keys, so the file's column
        ' order may differ from the grid's.
        SepartaredFieldData = Split(TextLine, CCSVDELIMITER)
        For ColIndex = 1 To SepartaredFieldData.Length
            Para = CStr(SepartaredFieldData.GetValue(ColIndex - 1)).Trim
            Select Case Para
                Case CCOLENTRYNUMBER : ColIndEntryNr = ColIndex
                Case CCOLSOURCE : ColIndSource = ColIndex
                Case CCOLDESTINATION : ColIndDestination = ColIndex
                Case CCOLTIMESTAMP : ColIndTimeStamp = ColIndex
                Case CCOLMSGCLASS : ColIndMsgClass = ColIndex
                Case CCOLMSGTEXT : ColIndMsgText = ColIndex
            End Select
        Next ColIndex

        'Daten lesen
        RowIndex = 1
        ' Each following line becomes one row. Entry numbers are taken from the file rather than
        ' generated, so the saved numbering and any gaps in it are kept.
        Do While Not EOF(FileNr)
            RowIndex += 1
            TextLine = LineInput(FileNr)
            SepartaredFieldData = Split(TextLine, CCSVDELIMITER)
            ' Fields are placed by their header position, and a value a line does not supply keeps
            ' what the previous line set.
            For ColIndex = 1 To SepartaredFieldData.Length
                Para = CStr(SepartaredFieldData.GetValue(ColIndex - 1)).Trim

                'Para in Localvariable selektieren
                Select Case ColIndex
                    Case ColIndEntryNr
                        If IsNumeric(Para) Then
                            EntryNr = CInt(Para)
                        Else
                            EntryNr = 0
                        End If
                    Case ColIndSource
                        ' The type comes from the '[n]' suffix, and Para is left holding the name
                        ' without it.
                        SourceType = CType(ExtractEnumInBrackets(Para), QuaneVelEnumObjectTyp)
                        Source = Para
                    Case ColIndDestination
                        DestinationType = CType(ExtractEnumInBrackets(Para), QuaneVelEnumObjectTyp)
                        Destination = Para
                    Case ColIndTimeStamp
                        ' A timestamp that cannot be parsed leaves the default Date value and does
                        ' not abort the load. The next line restores the jump to Open_End for all
                        ' other errors.
                        On Error Resume Next
                        TimeStamp = New Date
                        TimeStamp = Date.ParseExact(Para, CCSVTIMESTAMPFORMAT, System.Threading.Thread.CurrentThread.CurrentCulture)
                        On Error GoTo Open_End
                    Case ColIndMsgClass
                        MsgClass = CType(ExtractEnumInBrackets(Para), MESSAGE_CLASS)
                    Case ColIndMsgText
                        MsgText = Para
                End Select
            Next ColIndex

            'Tabelle mit Daten fuellen
            AddGridEntry(EntryNr, Source, SourceType, Destination, DestinationType, TimeStamp, MsgClass, MsgText)
        Loop

Open_End:
        ' Reached at end of file or on any error. The rows read so far stay in the grid and are
        ' then filtered.
        On Error Resume Next
        FileClose(FileNr)
        On Error GoTo 0

        'APPLY FILTER
        ApplyFilter()

    End Sub
#End Region

#Region "Toolbar/Functions"
    'Einstellungen und Menu "Einstellungen"
    Private Sub btSettings_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btSettings.Click
        ' Offers the first and last time stamps in the grid as the default filter range, or Now
        ' when the grid is empty. After the dialog is confirmed, it reloads the settings and
        ' applies the chosen mode again.
        Dim frm As frmMonitorSettings
        Dim StartDateTime As Date
        Dim EndDateTime As Date

        If Not GetTimeStamp(True, StartDateTime) Then
            StartDateTime = Now
        End If
        If Not GetTimeStamp(False, EndDateTime) Then
            EndDateTime = Now
        End If

        frm = New frmMonitorSettings
        If frm.ShowDialog(m_Source.MainLanguage, m_DisplayMode, StartDateTime, EndDateTime) Then
            GetMonitorSettings()

            'apply mode
            If m_DisplayMode Then
                rdModeShow.Checked = True
                ' Called directly because setting Checked to the value it already has raises no
                ' CheckedChanged event, yet the filters or the trimming must be applied again
                ' after the settings change.
                rdModeShow_CheckedChanged(rdModeShow, New System.EventArgs)
            Else
                rdModeSave.Checked = True
                rdModeSave_CheckedChanged(rdModeSave, New System.EventArgs)
            End If
        End If
        frm = Nothing
    End Sub

    'Show popup only, if mouse is within title
    Private Sub cmnComm_Popup(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmnComm.Popup
        ' The column menu entries appear only when the popup opens over the header row (MouseRow
        ' 0).
        mnColumnSource.Visible = flxComm.MouseRow = 0
        mnColumnDestination.Visible = flxComm.MouseRow = 0
        mnColumnTimeStamp.Visible = flxComm.MouseRow = 0
        mnColumnMsgClass.Visible = flxComm.MouseRow = 0
        mnColumnMsgText.Visible = flxComm.MouseRow = 0
    End Sub

    'Columns show/hide
    Private Sub mnColumn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnColumnSource.Click, mnColumnTimeStamp.Click, _
            mnColumnDestination.Click, mnColumnMsgText.Click, mnColumnMsgClass.Click
        Try
            PWDebug.TraceIn()

            ' Flips the check mark of the clicked entry. UpdateMenus then turns each check mark
            ' into column visibility.
            If sender Is mnColumnSource Then
                mnColumnSource.Checked = Not mnColumnSource.Checked
            ElseIf sender Is mnColumnDestination Then
                mnColumnDestination.Checked = Not mnColumnDestination.Checked
            ElseIf sender Is mnColumnTimeStamp Then
                mnColumnTimeStamp.Checked = Not mnColumnTimeStamp.Checked
            ElseIf sender Is mnColumnMsgClass Then
                mnColumnMsgClass.Checked = Not mnColumnMsgClass.Checked
            ElseIf sender Is mnColumnMsgText Then
                mnColumnMsgText.Checked = Not mnColumnMsgText.Checked
            End If
            UpdateMenus()

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    'Update Menus and Controls
    Private Sub UpdateMenus()
        Try
            PWDebug.TraceIn()

            flxComm.SuspendLayout()

            'upate columns
            flxComm.Cols(CCOLSOURCE).Visible = mnColumnSource.Checked
            flxComm.Cols(CCOLDESTINATION).Visible = mnColumnDestination.Checked
            flxComm.Cols(CCOLTIMESTAMP).Visible = mnColumnTimeStamp.Checked
            flxComm.Cols(CCOLMSGCLASS).Visible = mnColumnMsgClass.Checked
            flxComm.Cols(CCOLMSGTEXT).Visible = mnColumnMsgText.Checked
            ' The last column is stretched only while at least one of these columns is visible.
            flxComm.ExtendLastCol = mnColumnSource.Checked Or mnColumnDestination.Checked Or mnColumnTimeStamp.Checked Or mnColumnMsgClass.Checked Or mnColumnMsgText.Checked

            flxComm.ResumeLayout(True)

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

#Region "Grid Columns Sort"
    'Before Grid sort, reset all sort flags and sort
    Private Sub flxComm_BeforeSort(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.SortColEventArgs) Handles flxComm.BeforeSort
        'set all colum sort flags to false
        ResetSortState()

        'sort timestamp colum
        If e.Col = flxComm.Cols(CCOLTIMESTAMP).SafeIndex Then
            ' Clicks on the timestamp header replace the grid's own sort. Each click flips between
            ' ascending and descending, sets the header glyph and sorts all rows through Compare.
            ' Clicks on other columns clear the glyph and fall through to the default sort.
            e.Cancel = True
            If flxComm.Cols(CCOLTIMESTAMP).Sort = C1.Win.C1FlexGrid.SortFlags.Ascending Then
                'DESENDING
                flxComm.Cols(CCOLTIMESTAMP).Sort = C1.Win.C1FlexGrid.SortFlags.Descending
                flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, flxComm.Glyphs(C1.Win.C1FlexGrid.GlyphEnum.Descending))
            Else
                'ASENDING
                flxComm.Cols(CCOLTIMESTAMP).Sort = C1.Win.C1FlexGrid.SortFlags.Ascending
                flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, flxComm.Glyphs(C1.Win.C1FlexGrid.GlyphEnum.Ascending))
            End If
            ' Passes this control as the IComparer for the sort.
            flxComm.Sort(Me)
        End If
    End Sub

    ''' <summary>
    ''' Orders rows by time stamp and, for equal stamps, by entry number, then reverses the result
    ''' when the timestamp column is set to descending. Example: two rows at the same millisecond
    ''' numbered 12 and 13 sort as 12 before 13 ascending and 13 before 12 descending.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim Row1 As C1.Win.C1FlexGrid.Row = CType(x, C1.Win.C1FlexGrid.Row)
        Dim Row2 As C1.Win.C1FlexGrid.Row = CType(y, C1.Win.C1FlexGrid.Row)
        Dim iCmp As Integer

        'compare timestamp
        If CDate(flxComm.GetData(Row1.SafeIndex, CCOLTIMESTAMP)) = CDate(flxComm.GetData(Row2.SafeIndex, CCOLTIMESTAMP)) Then
            iCmp = CInt(flxComm.GetData(Row1.SafeIndex, CCOLENTRYNUMBER)).CompareTo(CInt(flxComm.GetData(Row2.SafeIndex, CCOLENTRYNUMBER)))
        Else
            iCmp = CDate(flxComm.GetData(Row1.SafeIndex, CCOLTIMESTAMP)).CompareTo(CDate(flxComm.GetData(Row2.SafeIndex, CCOLTIMESTAMP)))
        End If

        'take sort order into account
        If flxComm.Cols(CCOLTIMESTAMP).Sort = C1.Win.C1FlexGrid.SortFlags.Descending Then
            iCmp *= -1
        End If

        Return iCmp
    End Function

    'Reset Grid Sort Detail
    Private Sub ResetSortState()
        ' Only removes the glyph. The stored Sort flag stays, so the next click on the timestamp
        ' header still toggles from it.
        flxComm.SetCellImage(0, flxComm.Cols(CCOLTIMESTAMP).SafeIndex, Nothing)
    End Sub

    'DoubleClick Properties
    Private Sub flxComm_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxComm.DoubleClick
        Dim frm As frmMsgProperties

        ' Double-clicks on the header row are ignored.
        If flxComm.MouseRow = 0 Then
            Exit Sub
        End If

        ' The dialog receives this control and is disposed as soon as it closes.
        frm = New frmMsgProperties(Me, m_Source.MainLanguage)
        frm.ShowDialog()
        frm.Dispose()
        frm = Nothing
    End Sub

    'Grid SelChange
    Private Sub flxComm_SelChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles flxComm.SelChange
        ' Reports -1 unless exactly one row is selected. The Boolean tells listeners whether more
        ' than one row is selected.
        Dim newRowIndex As Integer = -1
        If flxComm.Rows.Selected.Count() = 1 Then
            newRowIndex = flxComm.Rows.Selected(0).SafeIndex
        End If
        RaiseEvent SelectionChanged(newRowIndex, flxComm.Rows.Selected.Count() > 1)
    End Sub

#End Region

#Region "Grid Columns Resize"
    Private Sub flxComm__AfterResizeColumn(ByVal sender As Object, ByVal e As C1.Win.C1FlexGrid.RowColEventArgs) Handles flxComm.AfterResizeColumn
        ' Enforces COL_MINWIDTH pixels, so a column cannot be dragged down to almost nothing.
        If flxComm.Cols(e.Col).Width < COL_MINWIDTH Then flxComm.Cols(e.Col).Width = COL_MINWIDTH
    End Sub
#End Region

#Region "Grid Enter/Leave"
    ''' <summary>
    ''' The highlight uses the grid's own colours while it has focus and the inactive system colours
    ''' once focus leaves.
    ''' </summary>
    Private Sub flxComm_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxComm.Enter
        ChangeHighlightStyle(True)
    End Sub

    Private Sub flxComm_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles flxComm.Leave
        ChangeHighlightStyle(False)
    End Sub

    ''' <summary>
    ''' Keeps two named style copies, each created once: the grid's original highlight and an
    ''' inactive variant in system control colours. Each call copies the colours and border of one
    ''' copy into the live Highlight style. The original must be captured before the first change,
    ''' which the constructor's call ensures. Copying the fields, rather than swapping the style,
    ''' keeps the grid's own Highlight object.
    ''' </summary>
    Private Sub ChangeHighlightStyle(ByVal bActivated As Boolean)
        Try
            PWDebug.TraceIn()

            'add original highlight style to styles if not already present
            If Not flxComm.Styles.Contains("_HighlightOriginal") Then
                flxComm.Styles.Add("_HighlightOriginal", flxComm.Styles.Highlight)
            End If

            'add inactive highlight style to styles if not already present
            If Not flxComm.Styles.Contains("_HighlightInactive") Then
                Dim fs As C1.Win.C1FlexGrid.CellStyle

                fs = flxComm.Styles.Add("_HighlightInactive", flxComm.Styles.Highlight)

                fs.BackColor = System.Drawing.SystemColors.Control
                fs.ForeColor = System.Drawing.SystemColors.WindowText
                fs.Border.Color = System.Drawing.SystemColors.ControlLightLight
                fs.Border.Direction = C1.Win.C1FlexGrid.BorderDirEnum.Both
            End If

            'copy style definition from original or inactive to highlight style according to _bActivated
            Dim fsCopyFrom As C1.Win.C1FlexGrid.CellStyle
            fsCopyFrom = IIf(bActivated, flxComm.Styles("_HighlightOriginal"), flxComm.Styles("_HighlightInactive"))
            flxComm.Styles.Highlight.BackColor = fsCopyFrom.BackColor
            flxComm.Styles.Highlight.ForeColor = fsCopyFrom.ForeColor
            flxComm.Styles.Highlight.Border.Color = fsCopyFrom.Border.Color
            flxComm.Styles.Highlight.Border.Direction = fsCopyFrom.Border.Direction

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub
#End Region

#Region "Load/Save Settings"
    ''' <summary>
    ''' Restores the width, position and visibility of each column from the registry, then applies
    ''' visibility through UpdateMenus. The entry number column has no menu item, so only its width
    ''' and position are restored.
    ''' </summary>
    Private Sub LoadSettings()
        Try
            PWDebug.TraceIn()

            'load column settings
            GetColumnSettings(CCOLENTRYNUMBER, Nothing)
            GetColumnSettings(CCOLSOURCE, mnColumnSource)
            GetColumnSettings(CCOLDESTINATION, mnColumnDestination)
            GetColumnSettings(CCOLTIMESTAMP, mnColumnTimeStamp)
            GetColumnSettings(CCOLMSGCLASS, mnColumnMsgClass)
            GetColumnSettings(CCOLMSGTEXT, mnColumnMsgText)

            UpdateMenus()

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub GetColumnSettings(ByVal ColName As String, ByVal mnItem As MenuItem)
        With flxComm.Cols(ColName)
            ' The current values act as defaults when nothing is stored yet. Val turns a
            ' non-numeric stored value into 0.
            .Width = Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Width", .Width.ToString()))
            .Move(Val(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Index", .Index.ToString())))
            ' Visibility is read into the menu check mark, not into the column; UpdateMenus later
            ' copies it to the column.
            If mnItem IsNot Nothing Then mnItem.Checked = CBool(clsRegistry.GetSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Visible", CInt(.Visible).ToString()))
        End With
    End Sub

    ''' <summary>
    ''' Mirrors LoadSettings with the same per-column key names: "Column" plus the column key plus
    ''' Width, Index or Visible.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            PWDebug.TraceIn()

            'save column settings
            SetColumnSettings(CCOLENTRYNUMBER, Nothing)
            SetColumnSettings(CCOLSOURCE, mnColumnSource)
            SetColumnSettings(CCOLDESTINATION, mnColumnDestination)
            SetColumnSettings(CCOLTIMESTAMP, mnColumnTimeStamp)
            SetColumnSettings(CCOLMSGCLASS, mnColumnMsgClass)
            SetColumnSettings(CCOLMSGTEXT, mnColumnMsgText)

            PWDebug.TraceOut(Nothing)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Private Sub SetColumnSettings(ByVal ColName As String, ByVal mnItem As MenuItem)
        With flxComm.Cols(ColName)
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Width", .Width.ToString())
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Index", .Index.ToString())
        End With
        If mnItem IsNot Nothing Then
            ' Stored as '1' or '0', which CBool in GetColumnSettings reads back.
            clsRegistry.SaveSettingExt("Software\QuaneVel\QuaneVel 4.0\", "Settings\{F6B6122F-C519-435b-97BB-0A88F5E0FC44}", "Column" & ColName & "Visible", CStr(IIf(mnItem.Checked, "1", "0")))
        End If
    End Sub
#End Region

#Region "Mode-Chooser Handling"
    ''' <summary>
    ''' Switches to display mode. Live events are ignored from now on, file loading is enabled, and
    ''' existing rows are hidden or shown according to the display filters.
    ''' </summary>
    Private Sub rdModeShow_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdModeShow.CheckedChanged
        'change mode to read from file
        m_DisplayMode = True

        'enabled menus
        btOpen.Enabled = True

        'How to handle existing data in Monitor?
        ApplyFilter()
    End Sub

    ''' <summary>
    ''' Switches back to recording mode. All rows are shown again, and the grid is trimmed to the
    ''' recording limit at once, because display mode let it grow past that limit.
    ''' </summary>
    Private Sub rdModeSave_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdModeSave.CheckedChanged
        'change mode to monitor
        m_DisplayMode = False

        'disabled menu entries
        btOpen.Enabled = False

        'How to handle existing data in Monitor?
        ResetFilter()

        'adjust log-length
        LimitLogLen()
    End Sub
#End Region

    ''' <summary>
    ''' Subscribes to the shared log once the window handle exists, which BeginInvoke requires. In
    ''' recording mode it then replays every message already in the log through the same
    ''' filter-and-add path as live messages, calling AddLog directly since this runs on the UI
    ''' thread. Finally it checks the mode radio button that matches m_DisplayMode.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)

        Dim log As QuaneVelLogDescriptor
        Dim Source As String = ""
        Dim SourceType As QuaneVelEnumObjectTyp
        Dim Destination As String = ""
        Dim DestinationType As QuaneVelEnumObjectTyp
        Dim MsgClass As MESSAGE_CLASS
        Dim TimeStamp As Date

        'add eventhandler for logging
        AddHandler PWBOLog.LogEvent, AddressOf Log_Log
        AddHandler PWBOLog.ClearEvent, AddressOf Log_Clear

        'copy the complete log-table to the monitor
        If Not m_DisplayMode Then
            For Each log In PWBOLog.Collection
                If Not IsFilteredLog(log, Source, SourceType, Destination, DestinationType, MsgClass, TimeStamp) Then
                    AddLog(log, Source, SourceType, Destination, DestinationType, MsgClass, TimeStamp)
                Else
                    m_nFiltered += 1
                End If
            Next
        End If

        'set display mode
        If m_DisplayMode Then
            rdModeShow.Checked = True
        Else
            rdModeSave.Checked = True
        End If
    End Sub
End Class
