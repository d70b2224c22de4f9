<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlDeviceList
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.gridData = New DevExpress.XtraGrid.GridControl()
        Me.gridDataView = New DevExpress.XtraGrid.Views.Grid.GridView()
        Me.gridColChecked = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.RepositoryItemCheckEdit = New DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit()
        Me.gridColDevice = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColProtocol = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColVendor = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColGroup = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColDeviceVersion = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColFDTVersion = New DevExpress.XtraGrid.Columns.GridColumn()
        Me.gridColDtmVersion = New DevExpress.XtraGrid.Columns.GridColumn()
        CType(Me.gridData, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.gridDataView, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.RepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'gridData
        '
        Me.gridData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.gridData.Location = New System.Drawing.Point(0, 0)
        Me.gridData.LookAndFeel.SkinName = "Seven Classic"
        Me.gridData.LookAndFeel.UseDefaultLookAndFeel = False
        Me.gridData.MainView = Me.gridDataView
        Me.gridData.Name = "gridData"
        Me.gridData.RepositoryItems.AddRange(New DevExpress.XtraEditors.Repository.RepositoryItem() {Me.RepositoryItemCheckEdit})
        Me.gridData.Size = New System.Drawing.Size(617, 288)
        Me.gridData.TabIndex = 38
        Me.gridData.ViewCollection.AddRange(New DevExpress.XtraGrid.Views.Base.BaseView() {Me.gridDataView})
        '
        'gridDataView
        '
        Me.gridDataView.Appearance.Empty.BackColor = System.Drawing.SystemColors.Control
        Me.gridDataView.Appearance.Empty.Options.UseBackColor = True
        Me.gridDataView.Appearance.EvenRow.BackColor = System.Drawing.SystemColors.Control
        Me.gridDataView.Appearance.EvenRow.Options.UseBackColor = True
        Me.gridDataView.Appearance.OddRow.BackColor = System.Drawing.SystemColors.Control
        Me.gridDataView.Appearance.OddRow.Options.UseBackColor = True
        Me.gridDataView.Columns.AddRange(New DevExpress.XtraGrid.Columns.GridColumn() {Me.gridColChecked, Me.gridColDevice, Me.gridColProtocol, Me.gridColVendor, Me.gridColGroup, Me.gridColDeviceVersion, Me.gridColFDTVersion, Me.gridColDtmVersion})
        Me.gridDataView.GridControl = Me.gridData
        Me.gridDataView.Name = "gridDataView"
        Me.gridDataView.OptionsCustomization.AllowGroup = False
        Me.gridDataView.OptionsDetail.EnableMasterViewMode = False
        Me.gridDataView.OptionsFind.AlwaysVisible = True
        Me.gridDataView.OptionsNavigation.UseTabKey = False
        Me.gridDataView.OptionsView.ColumnAutoWidth = False
        Me.gridDataView.OptionsView.ShowGroupPanel = False
        Me.gridDataView.OptionsView.ShowIndicator = False
        Me.gridDataView.RowHeight = 20
        Me.gridDataView.SortInfo.AddRange(New DevExpress.XtraGrid.Columns.GridColumnSortInfo() {New DevExpress.XtraGrid.Columns.GridColumnSortInfo(Me.gridColDevice, DevExpress.Data.ColumnSortOrder.Ascending)})
        '
        'gridColChecked
        '
        Me.gridColChecked.ColumnEdit = Me.RepositoryItemCheckEdit
        Me.gridColChecked.FieldName = "gridColChecked"
        Me.gridColChecked.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Left
        Me.gridColChecked.Name = "gridColChecked"
        Me.gridColChecked.OptionsColumn.AllowMove = False
        Me.gridColChecked.OptionsColumn.AllowShowHide = False
        Me.gridColChecked.OptionsColumn.AllowSize = False
        Me.gridColChecked.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColChecked.OptionsColumn.FixedWidth = True
        Me.gridColChecked.OptionsColumn.ShowCaption = False
        Me.gridColChecked.OptionsColumn.ShowInCustomizationForm = False
        Me.gridColChecked.UnboundType = DevExpress.Data.UnboundColumnType.[Boolean]
        Me.gridColChecked.Width = 30
        '
        'RepositoryItemCheckEdit
        '
        Me.RepositoryItemCheckEdit.AutoHeight = False
        Me.RepositoryItemCheckEdit.Name = "RepositoryItemCheckEdit"
        '
        'gridColDevice
        '
        Me.gridColDevice.Caption = "Device"
        Me.gridColDevice.FieldName = "gridColDevice"
        Me.gridColDevice.Fixed = DevExpress.XtraGrid.Columns.FixedStyle.Left
        Me.gridColDevice.Name = "gridColDevice"
        Me.gridColDevice.OptionsColumn.AllowEdit = False
        Me.gridColDevice.OptionsColumn.AllowFocus = False
        Me.gridColDevice.OptionsColumn.AllowMove = False
        Me.gridColDevice.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColDevice.OptionsColumn.FixedWidth = True
        Me.gridColDevice.OptionsColumn.ReadOnly = True
        Me.gridColDevice.SortMode = DevExpress.XtraGrid.ColumnSortMode.Custom
        Me.gridColDevice.UnboundType = DevExpress.Data.UnboundColumnType.[Object]
        Me.gridColDevice.Visible = True
        Me.gridColDevice.VisibleIndex = 0
        Me.gridColDevice.Width = 154
        '
        'gridColProtocol
        '
        Me.gridColProtocol.Caption = "Protocol"
        Me.gridColProtocol.FieldName = "gridColProtocol"
        Me.gridColProtocol.Name = "gridColProtocol"
        Me.gridColProtocol.OptionsColumn.AllowEdit = False
        Me.gridColProtocol.OptionsColumn.AllowFocus = False
        Me.gridColProtocol.OptionsColumn.AllowMove = False
        Me.gridColProtocol.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColProtocol.OptionsColumn.FixedWidth = True
        Me.gridColProtocol.OptionsColumn.ReadOnly = True
        Me.gridColProtocol.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColProtocol.Visible = True
        Me.gridColProtocol.VisibleIndex = 1
        Me.gridColProtocol.Width = 74
        '
        'gridColVendor
        '
        Me.gridColVendor.Caption = "Vendor"
        Me.gridColVendor.FieldName = "gridColVendor"
        Me.gridColVendor.Name = "gridColVendor"
        Me.gridColVendor.OptionsColumn.AllowEdit = False
        Me.gridColVendor.OptionsColumn.AllowFocus = False
        Me.gridColVendor.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColVendor.OptionsColumn.FixedWidth = True
        Me.gridColVendor.OptionsColumn.ReadOnly = True
        Me.gridColVendor.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColVendor.Visible = True
        Me.gridColVendor.VisibleIndex = 2
        '
        'gridColGroup
        '
        Me.gridColGroup.Caption = "Group"
        Me.gridColGroup.FieldName = "gridColGroup"
        Me.gridColGroup.Name = "gridColGroup"
        Me.gridColGroup.OptionsColumn.AllowEdit = False
        Me.gridColGroup.OptionsColumn.AllowFocus = False
        Me.gridColGroup.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColGroup.OptionsColumn.FixedWidth = True
        Me.gridColGroup.OptionsColumn.ReadOnly = True
        Me.gridColGroup.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColGroup.Visible = True
        Me.gridColGroup.VisibleIndex = 3
        '
        'gridColDeviceVersion
        '
        Me.gridColDeviceVersion.Caption = "Device Version"
        Me.gridColDeviceVersion.FieldName = "gridColDeviceVersion"
        Me.gridColDeviceVersion.Name = "gridColDeviceVersion"
        Me.gridColDeviceVersion.OptionsColumn.AllowEdit = False
        Me.gridColDeviceVersion.OptionsColumn.AllowFocus = False
        Me.gridColDeviceVersion.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColDeviceVersion.OptionsColumn.FixedWidth = True
        Me.gridColDeviceVersion.OptionsColumn.ReadOnly = True
        Me.gridColDeviceVersion.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColDeviceVersion.Visible = True
        Me.gridColDeviceVersion.VisibleIndex = 4
        Me.gridColDeviceVersion.Width = 102
        '
        'gridColFDTVersion
        '
        Me.gridColFDTVersion.Caption = "FDT version"
        Me.gridColFDTVersion.FieldName = "gridColFDTVersion"
        Me.gridColFDTVersion.Name = "gridColFDTVersion"
        Me.gridColFDTVersion.OptionsColumn.AllowEdit = False
        Me.gridColFDTVersion.OptionsColumn.AllowFocus = False
        Me.gridColFDTVersion.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColFDTVersion.OptionsColumn.FixedWidth = True
        Me.gridColFDTVersion.OptionsColumn.ReadOnly = True
        Me.gridColFDTVersion.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColFDTVersion.Visible = True
        Me.gridColFDTVersion.VisibleIndex = 5
        '
        'gridColDtmVersion
        '
        Me.gridColDtmVersion.Caption = "DTM version"
        Me.gridColDtmVersion.FieldName = "gridColDtmVersion"
        Me.gridColDtmVersion.Name = "gridColDtmVersion"
        Me.gridColDtmVersion.OptionsColumn.AllowEdit = False
        Me.gridColDtmVersion.OptionsColumn.AllowFocus = False
        Me.gridColDtmVersion.OptionsColumn.AllowSort = DevExpress.Utils.DefaultBoolean.[True]
        Me.gridColDtmVersion.OptionsColumn.ReadOnly = True
        Me.gridColDtmVersion.UnboundType = DevExpress.Data.UnboundColumnType.[String]
        Me.gridColDtmVersion.Visible = True
        Me.gridColDtmVersion.VisibleIndex = 6
        '
        'ctrlDeviceList
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.gridData)
        Me.Name = "ctrlDeviceList"
        Me.Size = New System.Drawing.Size(617, 288)
        CType(Me.gridData, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.gridDataView, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.RepositoryItemCheckEdit, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents gridData As DevExpress.XtraGrid.GridControl
    Friend WithEvents gridDataView As DevExpress.XtraGrid.Views.Grid.GridView
    Friend WithEvents gridColDevice As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColProtocol As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColVendor As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColGroup As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColDeviceVersion As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColFDTVersion As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColDtmVersion As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents gridColChecked As DevExpress.XtraGrid.Columns.GridColumn
    Friend WithEvents RepositoryItemCheckEdit As DevExpress.XtraEditors.Repository.RepositoryItemCheckEdit
End Class
