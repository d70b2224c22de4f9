Partial Class ctrlMonitor

    ''' <summary>
    ''' Liest die Filter- und Aufzeichnungseinstellungen, die frmMonitorSettings in der Registry
    ''' ablegt (gleiche Werte und Vorgaben).
    ''' </summary>
    Private Sub GetMonitorSettings()
        ' Keys and defaults must match the ones frmMonitorSettings reads and writes character for
        ' character, including the uneven RecRegExDestination and DispRegExDest; an empty pattern
        ' means no filter.
        m_RecFilterRegExSource = GetSetting("RecRegExSource", "")
        m_RecFilterRegExDest = GetSetting("RecRegExDestination", "")
        m_DispFilterRegExSource = GetSetting("DispRegExSource", "")
        m_DispFilterRegExDest = GetSetting("DispRegExDest", "")

        ' The form saves flags through Str, as " 1" or " 0"; Val skips the leading space, so <> 0
        ' gives True only for a stored nonzero value.
        m_RecMsgDebug = Val(GetSetting("RecMsgDebug", "0")) <> 0
        m_RecMsgTrace = Val(GetSetting("RecMsgTrace", "1")) <> 0
        m_RecMsgError = Val(GetSetting("RecMsgError", "1")) <> 0
        m_RecMsgFDTCall = Val(GetSetting("RecMsgFDTCall", "0")) <> 0
        m_RecMsgCom = Val(GetSetting("RecMsgCom", "0")) <> 0
        m_DispMsgDebug = Val(GetSetting("DispMsgDebug", "0")) <> 0
        m_DispMsgTrace = Val(GetSetting("DispMsgTrace", "1")) <> 0
        m_DispMsgError = Val(GetSetting("DispMsgError", "1")) <> 0
        m_DispMsgFDTCall = Val(GetSetting("DispMsgFDTCall", "0")) <> 0
        m_DispMsgCom = Val(GetSetting("DispMsgCom", "0")) <> 0

        m_RecFilterRegExMsgText = GetSetting("RecRegExMsgText", "")
        m_DispFilterRegExMsgText = GetSetting("DispRegExMsgText", "")

        m_DispFilterTimeStamp = Val(GetSetting("DispFilterTimeStamp", "0")) <> 0
        ' The calendar day comes from one value and the TimeOfDay from the other; a missing value
        ' falls back to now, and an unparsable string makes DateValue or TimeValue throw out of
        ' this method.
        m_DispFilterStartDateTime = DateValue(GetSetting("DispStartDate", FormatDateTime(Now, DateFormat.ShortDate))) + TimeValue(GetSetting("DispStartTime", FormatDateTime(Now, DateFormat.LongTime))).TimeOfDay
        m_DispFilterEndDateTime = DateValue(GetSetting("DispEndDate", FormatDateTime(Now, DateFormat.ShortDate))) + TimeValue(GetSetting("DispEndTime", FormatDateTime(Now, DateFormat.LongTime))).TimeOfDay

        ' Val reads only leading digits, so "12ab" gives 12 and non-numeric text gives 0.
        m_RecMaxLogLen = Val(GetSetting("RecMaxLogLen", "10000"))
    End Sub

    Private Function GetSetting(ByVal key As String, ByVal def As String) As String
        Return PWUtil5.clsRegistry.GetSettingExt(CREGPATH, CSETTINGS, key, def)
    End Function

End Class
