' Shows a list of catalogue items in a grid and reports checks, double-clicks, selection,
' context-menu requests and drags to the host through events. SetDeviceList stores the list and
' binds it to the grid. The grid then fetches every cell through CustomUnboundColumnData, and the
' device cell is drawn by hand with the node's icon. SetMode decides whether the check column is
' shown and whether dragging is possible. The press point stored by MouseDown drives the hit tests
' of the later double-click and focus-change handlers. m_List is read and replaced only under
' m_LockObject.
Imports PWID
Imports PWID.Interfaces
Imports DevExpress.Data.Filtering
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Columns
Imports PWUtil5

Public Class ctrlDeviceList
    ''' <summary>
    ''' Handlers compare these numbers with each column's AbsoluteIndex, and SetMode uses
    ''' CCOL_CHECKED as an index into Columns, so the grid's column order must follow them.
    ''' </summary>
    Private Const CCOL_CHECKED As Integer = 0,
                  CCOL_DEVICE As Integer = 1,
                  CCOL_PROTOCOL As Integer = 2,
                  CCOL_VENDOR As Integer = 3,
                  CCOL_GROUP As Integer = 4,
                  CCOL_DEVVERSION As Integer = 5,
                  CCOL_FDTVERSION As Integer = 6,
                  CCOL_DTMVERSION As Integer = 7

    ''' <summary>
    ''' m_CurrentMouseDownLocation keeps the last press point, not the current cursor position.
    ''' m_DragBox stays empty until a left press lands on a data row. m_List is the same list the
    ''' grid is bound to.
    ''' </summary>
    Private m_CurrentMouseDownLocation As Drawing.Point = Drawing.Point.Empty,
            m_DragAllowed As Boolean = False,
            m_DragBox As Drawing.Rectangle = Drawing.Rectangle.Empty,
            m_List As List(Of clsCatalogueItem) = Nothing,
            m_LockObject As New Object,
            m_Mode As enumCtrlMode = enumCtrlMode.Catalogue

    Public Event ItemCheckedChanged As EventHandler
    Public Event ItemDblClicked As EventHandler
    Public Event ItemSelected As EventHandler
    Public Event ItemShowContextMenu As EventHandler(Of MouseEventArgs)

    Public Sub New()
        InitializeComponent()
        ' Builds a regular-style font at the system menu font's point size and copies it into
        ' every column's cell appearance.
        Font = New Drawing.Font(SystemInformation.MenuFont.FontFamily, SystemInformation.MenuFont.SizeInPoints, Drawing.FontStyle.Regular, GraphicsUnit.Point)
        For Each col As GridColumn In gridDataView.Columns
            col.AppearanceCell.Font = Font
        Next
        AddHandler gridDataView.MouseDown, AddressOf gridDataView_MouseDown
    End Sub

    Public Property SelectedItem As IQuaneVelCatalogueNode
        Get
            Dim result As IQuaneVelCatalogueNode = Nothing
            Dim catalogueItem As clsCatalogueItem = Nothing
            ' If GetRow fails, the error is swallowed and the getter returns Nothing.
            Try
                catalogueItem = TryCast(gridDataView.GetRow(gridDataView.FocusedRowHandle), clsCatalogueItem)
            Catch ex As Exception
            End Try
            If catalogueItem IsNot Nothing Then
                result = catalogueItem.Node
            End If
            Return result
        End Get
        Set(ByVal Value As IQuaneVelCatalogueNode)
            Dim selectedIndex As Integer = -1
            SyncLock m_LockObject
                If m_List IsNot Nothing Then
                    ' Setting Nothing on a non-empty list selects the first item's node, so the
                    ' first row gets focus.
                    If Value Is Nothing AndAlso m_List.Count > 0 Then
                        Value = m_List(0).Node
                    End If
                    ' Nodes are matched by reference. If the value is already selected,
                    ' selectedIndex stays -1 and focus is left alone.
                    If Value IsNot Nothing AndAlso Value IsNot SelectedItem Then
                        For index As Integer = 0 To m_List.Count - 1
                            If m_List.Item(index).Node Is Value Then selectedIndex = index : Exit For
                        Next
                    End If
                End If
            End SyncLock
            If selectedIndex >= 0 Then
                Try
                    ' Turns the list index into a grid row handle, because the grid's sorting or
                    ' filtering can place rows in a different order from the list.
                    gridDataView.FocusedRowHandle = gridDataView.GetRowHandle(selectedIndex)
                Catch ex As Exception
                    PWDebug.ShowException(ex)
                End Try
            End If
        End Set
    End Property

    Public Sub RestoreLayout(ByVal path As String)
        ' Keeps the current filter and puts it back even if restoring fails, so a stored layout
        ' never replaces the active filter.
        Dim filter As CriteriaOperator = gridDataView.ActiveFilterCriteria
        Try
            gridDataView.RestoreLayoutFromRegistry(path)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
        gridDataView.ActiveFilterCriteria = filter
    End Sub

    Public Sub SaveLayout(ByVal path As String)
        Try
            gridDataView.SaveLayoutToRegistry(path)
        Catch ex As Exception
            PWDebug.ShowException(ex)
        End Try
    End Sub

    Public Sub SetLanguage(ByVal lang As PWUtil5.clsControlLanguageHelper)
        gridColDevice.Caption = lang.GetString("flxModuleDevName", "Device")
        gridColProtocol.Caption = lang.GetString("flxModuleProtocol", "Protocol")
        gridColVendor.Caption = lang.GetString("flxModuleVendor", "Vendor")
        gridColGroup.Caption = lang.GetString("flxModuleGroup", "Group")
        gridColDeviceVersion.Caption = lang.GetString("flxModuleDevVersion", "Device version")
        gridColFDTVersion.Caption = lang.GetString("flxModuleFDTVersion", "FDT version")
        gridColDtmVersion.Caption = lang.GetString("flxModuleDTMVersion", "DTM version")
    End Sub

    Public Sub SetMode(ByVal mode As enumCtrlMode, ByVal dragallowed As Boolean)
        ' The check column shows only in CatalogueAdmin mode, and dragging works only in Catalogue
        ' mode. Because of this, the two are never on together.
        gridDataView.Columns(CCOL_CHECKED).Visible = (mode = enumCtrlMode.CatalogueAdmin)
        m_DragAllowed = (dragallowed AndAlso mode = enumCtrlMode.Catalogue)
    End Sub

    Public Sub SetDeviceList(ByVal list As List(Of clsCatalogueItem))
        SyncLock m_LockObject
            m_List = list
            ' RefreshDataSource makes the grid re-read the rows, so passing the same list again
            ' after its contents change still updates the display.
            gridData.DataSource = list
            gridData.RefreshDataSource()
        End SyncLock
        ' Raised outside the lock, and also for an empty list, so handlers can read SelectedItem
        ' at once.
        If list IsNot Nothing Then
            RaiseEvent ItemSelected(Me, New System.EventArgs)
        End If
    End Sub

#Region " GRID (DATA) EVENTS "

    Private Sub gridDataView_CustomDrawCell(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.RowCellCustomDrawEventArgs) Handles gridDataView.CustomDrawCell
        ' The icon is a square whose side equals the cell height, and the text starts one pixel
        ' past it. For bounds of 100 by 20, the icon fills 20 by 20 at X and the text gets X+21
        ' with width 78.
        If e.Column.AbsoluteIndex = CCOL_DEVICE Then
            Dim catalogueItem As clsCatalogueItem = TryCast(gridDataView.GetRow(e.RowHandle), clsCatalogueItem)
            If catalogueItem IsNot Nothing Then
                ' Draw value and icon
                Dim strFmt As New Drawing.StringFormat,
                    rcImg As New Drawing.Rectangle(e.Bounds.X, e.Bounds.Y, e.Bounds.Height, e.Bounds.Height),  ' Icon with same width/height
                    rcTxt As New Drawing.Rectangle(e.Bounds.X + e.Bounds.Height + 1, e.Bounds.Y, e.Bounds.Width - e.Bounds.Height - 2, e.Bounds.Height)
                ' Draw icon using column height as width/height
                e.Graphics.DrawIcon(catalogueItem.Node.Icon, rcImg)
                ' Draw text vertically centered
                strFmt.LineAlignment = Drawing.StringAlignment.Center
                strFmt.Trimming = Drawing.StringTrimming.EllipsisCharacter
                strFmt.FormatFlags = Drawing.StringFormatFlags.NoWrap
                e.Graphics.DrawString(catalogueItem.Node.Name, e.Appearance.Font, e.Appearance.GetForeBrush(e.Cache), rcTxt, strFmt)
                ' Default drawing is suppressed only when a catalogue item was found. Otherwise
                ' the grid draws the cell itself.
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub gridDataView_CustomUnboundColumnData(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.CustomColumnDataEventArgs) Handles gridDataView.CustomUnboundColumnData
        Dim catalogueItem As clsCatalogueItem = TryCast(e.Row, clsCatalogueItem)
        If catalogueItem IsNot Nothing Then
            Dim node As IQuaneVelCatalogueNode = catalogueItem.Node
            If e.IsGetData Then
                Select Case e.Column.AbsoluteIndex
                    Case CCOL_CHECKED
                        e.Value = catalogueItem.Checked
                    Case CCOL_DEVICE
                        e.Value = node.Name
                    Case CCOL_PROTOCOL
                        ' Required protocols are joined with "; ", then supported ones with "; ".
                        ' A " - " goes between the two groups only if there are required ones. For
                        ' example, required A, B and supported C, D give "A; B - C; D", while
                        ' supported C alone gives "C".
                        Dim protocols As String = "", i As Integer
                        For i = 0 To node.RequiredProtocols.Count - 1
                            If i > 0 Then protocols += "; "
                            protocols += node.RequiredProtocols.Item(i).Name
                        Next
                        For i = 0 To node.SupportedProtocols.Count - 1
                            If i > 0 Then
                                protocols += "; "
                            ElseIf Not protocols = "" Then
                                protocols += " - "
                            End If
                            protocols += node.SupportedProtocols.Item(i).Name
                        Next
                        e.Value = protocols
                    Case CCOL_VENDOR
                        e.Value = node.Vendor
                    Case CCOL_GROUP
                        e.Value = node.Group
                    Case CCOL_DEVVERSION
                        e.Value = PWUtil5.QuaneVelCatalogueNodeExtensions.DeviceTypeVersionDisplayString(node)
                    Case CCOL_FDTVERSION
                        e.Value = node.SpecVersion
                    Case CCOL_DTMVERSION
                        e.Value = PWUtil5.QuaneVelCatalogueNodeExtensions.DTMVersionDisplayString(node)
                End Select
            End If
            ' Only the check column accepts edits. ItemCheckedChanged fires only when the stored
            ' value really changes, and it passes the grid's event args.
            If e.IsSetData Then
                Select Case e.Column.AbsoluteIndex
                    Case CCOL_CHECKED
                        ' DirectCast requires the posted editor value to be a Boolean.
                        Dim isChecked As Boolean = DirectCast(e.Value, Boolean)
                        If catalogueItem.Checked <> isChecked Then
                            catalogueItem.Checked = isChecked
                            RaiseEvent ItemCheckedChanged(Me, e)
                        End If
                End Select
            End If
        End If
    End Sub

    Private Sub gridDataView_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridDataView.DoubleClick
        ' The hit test uses the last press point, so the event fires only when that press was on a
        ' data row.
        Dim hitInfo As GridHitInfo = gridDataView.CalcHitInfo(m_CurrentMouseDownLocation)
        If hitInfo.InDataRow Then
            RaiseEvent ItemDblClicked(Me, e)
        End If
    End Sub

    Private Sub gridDataView_FocusedRowChanged(ByVal sender As Object, ByVal e As DevExpress.XtraGrid.Views.Base.FocusedRowChangedEventArgs) Handles gridDataView.FocusedRowChanged
        ' Focus changes from the keyboard or from the SelectedItem setter raise ItemSelected only
        ' if the last mouse press was on a data row.
        Dim hitInfo As GridHitInfo = gridDataView.CalcHitInfo(m_CurrentMouseDownLocation)
        If hitInfo.InDataRow Then
            RaiseEvent ItemSelected(Me, e)
        End If
    End Sub

    Private Sub gridDataView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridDataView.MouseMove
        ' The drag starts when the pointer leaves the box set by the left press, and it carries
        ' the node's Id with the Move effect.
        If m_DragAllowed AndAlso Not m_DragBox.IsEmpty AndAlso Not m_DragBox.Contains(e.Location) Then
            Dim hitInfo As GridHitInfo = gridDataView.CalcHitInfo(e.Location)
            If hitInfo.InDataRow Then
                Dim catalogueItem As clsCatalogueItem = TryCast(gridDataView.GetRow(hitInfo.RowHandle), clsCatalogueItem)
                If catalogueItem IsNot Nothing Then
                    gridData.DoDragDrop(catalogueItem.Node.Id, DragDropEffects.Move)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Remembers the press point for the hit tests, opens the drag box for a left press and focuses
    ''' the row under a right press before the context menu is asked for.
    ''' </summary>
    Private Sub gridDataView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
        m_CurrentMouseDownLocation = e.Location
        Dim hitInfo As GridHitInfo = gridDataView.CalcHitInfo(e.Location)
        If e.Button = MouseButtons.Left AndAlso m_DragAllowed AndAlso hitInfo.InDataRow Then
            ' Centers a box of the system drag size on the press point. With a 4 by 4 drag size
            ' and a press at (50, 30), the box is (48, 28, 4, 4).
            m_DragBox = New Drawing.Rectangle(e.X - SystemInformation.DragSize.Width \ 2, e.Y - SystemInformation.DragSize.Height \ 2, SystemInformation.DragSize.Width, SystemInformation.DragSize.Height)
        ElseIf e.Button = MouseButtons.Right Then
            ' Focuses the clicked row first so that context-menu handlers reading SelectedItem see
            ' it. The event is raised for right presses outside data rows too.
            If hitInfo.InDataRow Then gridDataView.FocusedRowHandle = hitInfo.RowHandle
            RaiseEvent ItemShowContextMenu(Me, e)
        End If
    End Sub

    Private Sub gridDataView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles gridDataView.MouseUp
        If m_DragAllowed Then
            ' Clearing the box stops MouseMove from starting a drag until the next left press on a
            ' row.
            m_DragBox = Rectangle.Empty
        End If
    End Sub

    ''' <summary>
    ''' Posting on each toggle runs the IsSetData branch at once, so ItemCheckedChanged fires per
    ''' click instead of when the cell editor closes.
    ''' </summary>
    Private Sub RepositoryItemCheckEdit_EditValueChanged(sender As Object, e As System.EventArgs) Handles RepositoryItemCheckEdit.EditValueChanged
        'We need to post Editor value to "CustomUnboundColumnData"
        gridDataView.PostEditor()
    End Sub
#End Region

End Class
