''' <summary>
''' Keeps combo box entries as clsComboItem objects that pair display text with a numeric id, so
''' callers select and read entries by id rather than position. SetComboItemData scans the items in
''' order and selects the first whose Id matches, or else the default index, and returns that index.
''' It skips setting the selection when setflag is False or the list is empty. GetComboItemData
''' returns -1 when nothing is selected or the selected item is not a clsComboItem.
''' </summary>
Friend Module modComboBox
    Public Sub AddComboItem(ByRef cmb As System.Windows.Forms.ComboBox, ByRef data As String, ByRef item As Long)
        Dim newItem As New clsComboItem(data, item)
        cmb.Items.Add(newItem)
    End Sub

    Public Function SetComboItemData(ByRef cmb As System.Windows.Forms.ComboBox, ByRef value As Long, Optional ByRef defindex As Long = 0, Optional ByRef setflag As Boolean = True) As Long
        Dim curObj As clsComboItem
        Dim i As Long
        Dim newIndex As Long

        newIndex = defindex

        For i = 0 To cmb.Items.Count - 1
            curObj = CType(cmb.Items.Item(CInt(i)), clsComboItem)
            If curObj.Id = value Then
                newIndex = i
                Exit For
            End If
        Next i
        If setflag Then
            If cmb.Items.Count > 0 Then
                cmb.SelectedIndex = CInt(newIndex)
            End If
        End If
        Return newIndex

    End Function

    Public Function GetComboItemData(ByRef cmb As System.Windows.Forms.ComboBox) As Long
        Dim curObj As clsComboItem

        Try
            curObj = CType(cmb.SelectedItem, clsComboItem)
            GetComboItemData = curObj.Id
        Catch
            GetComboItemData = -1
        End Try
    End Function

End Module
