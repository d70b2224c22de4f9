<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlMonitor
    Inherits PWUtil5.ctrlPWBase

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        m_Language = Nothing
        m_AddLogDelegate = Nothing
        m_ClearLogsDelegate = Nothing

        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents flxComm As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents btClear As PWUtil5.ButtonLibrary.CommandButton
    Friend WithEvents btSave As PWUtil5.ButtonLibrary.CommandButton
    Friend WithEvents btSettings As PWUtil5.ButtonLibrary.CommandButton
    Friend WithEvents comdlgSave As System.Windows.Forms.SaveFileDialog
    Friend WithEvents comdlgOpen As System.Windows.Forms.OpenFileDialog
    Friend WithEvents timUpdate As System.Windows.Forms.Timer
    Friend WithEvents btOpen As PWUtil5.ButtonLibrary.CommandButton
    Friend WithEvents cmnComm As System.Windows.Forms.ContextMenu
    Friend WithEvents mnColumnSource As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnDestination As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnTimeStamp As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnMsgClass As System.Windows.Forms.MenuItem
    Friend WithEvents mnColumnMsgText As System.Windows.Forms.MenuItem
    Friend WithEvents ButtonBar As PWUtil5.ButtonLibrary.ButtonBar
    Friend WithEvents panelMode As System.Windows.Forms.Panel
    Friend WithEvents rdModeShow As System.Windows.Forms.RadioButton
    Friend WithEvents rdModeSave As System.Windows.Forms.RadioButton
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlMonitor))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.flxComm = New C1.Win.C1FlexGrid.C1FlexGrid
        Me.cmnComm = New System.Windows.Forms.ContextMenu
        Me.mnColumnSource = New System.Windows.Forms.MenuItem
        Me.mnColumnDestination = New System.Windows.Forms.MenuItem
        Me.mnColumnTimeStamp = New System.Windows.Forms.MenuItem
        Me.mnColumnMsgClass = New System.Windows.Forms.MenuItem
        Me.mnColumnMsgText = New System.Windows.Forms.MenuItem
        Me.btClear = New PWUtil5.ButtonLibrary.CommandButton
        Me.btSave = New PWUtil5.ButtonLibrary.CommandButton
        Me.btOpen = New PWUtil5.ButtonLibrary.CommandButton
        Me.btSettings = New PWUtil5.ButtonLibrary.CommandButton
        Me.comdlgSave = New System.Windows.Forms.SaveFileDialog
        Me.comdlgOpen = New System.Windows.Forms.OpenFileDialog
        Me.timUpdate = New System.Windows.Forms.Timer(Me.components)
        Me.ButtonBar = New PWUtil5.ButtonLibrary.ButtonBar
        Me.panelMode = New System.Windows.Forms.Panel
        Me.rdModeSave = New System.Windows.Forms.RadioButton
        Me.rdModeShow = New System.Windows.Forms.RadioButton
        CType(Me.flxComm, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ButtonBar.SuspendLayout()
        Me.panelMode.SuspendLayout()
        Me.SuspendLayout()
        '
        'flxComm
        '
        Me.flxComm.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.flxComm.ColumnInfo = resources.GetString("flxComm.ColumnInfo")
        Me.flxComm.ContextMenu = Me.cmnComm
        Me.flxComm.ExtendLastCol = True
        Me.flxComm.Location = New System.Drawing.Point(0, 0)
        Me.flxComm.Name = "flxComm"
        Me.flxComm.Rows.Count = 1
        Me.flxComm.Rows.DefaultSize = 17
        Me.flxComm.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        Me.flxComm.Size = New System.Drawing.Size(847, 293)
        Me.flxComm.StyleInfo = resources.GetString("flxComm.StyleInfo")
        Me.flxComm.TabIndex = 0
        '
        'cmnComm
        '
        Me.cmnComm.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnColumnSource, Me.mnColumnDestination, Me.mnColumnTimeStamp, Me.mnColumnMsgClass, Me.mnColumnMsgText})
        '
        'mnColumnSource
        '
        Me.mnColumnSource.Checked = True
        Me.mnColumnSource.Index = 0
        Me.mnColumnSource.Text = "Quelle"
        '
        'mnColumnDestination
        '
        Me.mnColumnDestination.Checked = True
        Me.mnColumnDestination.Index = 1
        Me.mnColumnDestination.Text = "Ziel"
        '
        'mnColumnTimeStamp
        '
        Me.mnColumnTimeStamp.Checked = True
        Me.mnColumnTimeStamp.Index = 2
        Me.mnColumnTimeStamp.Text = "Zeitstempel"
        '
        'mnColumnMsgClass
        '
        Me.mnColumnMsgClass.Checked = True
        Me.mnColumnMsgClass.Index = 3
        Me.mnColumnMsgClass.Text = "Klasse"
        '
        'mnColumnMsgText
        '
        Me.mnColumnMsgText.Checked = True
        Me.mnColumnMsgText.Index = 4
        Me.mnColumnMsgText.Text = "Meldungs-Text"
        '
        'btClear
        '
        Me.btClear.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btClear.BackColor = System.Drawing.SystemColors.Control
        Me.btClear.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClear.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClear.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClear.Location = New System.Drawing.Point(706, 3)
        Me.btClear.Name = "btClear"
        Me.btClear.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClear.Size = New System.Drawing.Size(94, 22)
        Me.btClear.TabIndex = 7
        Me.btClear.Text = "&Löschen"
        Me.btClear.UseVisualStyleBackColor = False
        '
        'btSave
        '
        Me.btSave.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btSave.BackColor = System.Drawing.SystemColors.Control
        Me.btSave.Cursor = System.Windows.Forms.Cursors.Default
        Me.btSave.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSave.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btSave.Location = New System.Drawing.Point(606, 3)
        Me.btSave.Name = "btSave"
        Me.btSave.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btSave.Size = New System.Drawing.Size(94, 22)
        Me.btSave.TabIndex = 6
        Me.btSave.Text = "&Speichern"
        Me.btSave.UseVisualStyleBackColor = False
        '
        'btOpen
        '
        Me.btOpen.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btOpen.BackColor = System.Drawing.SystemColors.Control
        Me.btOpen.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOpen.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOpen.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOpen.Location = New System.Drawing.Point(506, 3)
        Me.btOpen.Name = "btOpen"
        Me.btOpen.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOpen.Size = New System.Drawing.Size(94, 22)
        Me.btOpen.TabIndex = 5
        Me.btOpen.Text = "&Öffnen"
        Me.btOpen.UseVisualStyleBackColor = False
        '
        'btSettings
        '
        Me.btSettings.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btSettings.BackColor = System.Drawing.SystemColors.Control
        Me.btSettings.Cursor = System.Windows.Forms.Cursors.Default
        Me.btSettings.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btSettings.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btSettings.Location = New System.Drawing.Point(391, 3)
        Me.btSettings.Name = "btSettings"
        Me.btSettings.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btSettings.Size = New System.Drawing.Size(109, 22)
        Me.btSettings.TabIndex = 4
        Me.btSettings.Text = "&Einstellung..."
        Me.btSettings.UseVisualStyleBackColor = False
        '
        'comdlgSave
        '
        Me.comdlgSave.DefaultExt = "LOG"
        Me.comdlgSave.Filter = "Log Files (*.LOG)|*.LOG"
        '
        'comdlgOpen
        '
        Me.comdlgOpen.DefaultExt = "LOG"
        Me.comdlgOpen.Filter = "Log Files (*.LOG)|*.LOG"
        '
        'timUpdate
        '
        Me.timUpdate.Enabled = True
        Me.timUpdate.Interval = 1
        '
        'ButtonBar
        '
        Me.ButtonBar.Controls.Add(Me.btClear)
        Me.ButtonBar.Controls.Add(Me.btSave)
        Me.ButtonBar.Controls.Add(Me.btOpen)
        Me.ButtonBar.Controls.Add(Me.btSettings)
        Me.ButtonBar.Controls.Add(Me.panelMode)
        Me.ButtonBar.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonBar.Location = New System.Drawing.Point(0, 296)
        Me.ButtonBar.Name = "ButtonBar"
        Me.ButtonBar.Size = New System.Drawing.Size(847, 56)
        Me.ButtonBar.TabIndex = 13
        Me.ButtonBar.UseMaxLeftOffset = False
        '
        'panelMode
        '
        Me.panelMode.Controls.Add(Me.rdModeSave)
        Me.panelMode.Controls.Add(Me.rdModeShow)
        Me.panelMode.Location = New System.Drawing.Point(0, 0)
        Me.panelMode.Name = "panelMode"
        Me.panelMode.Size = New System.Drawing.Size(385, 51)
        Me.panelMode.TabIndex = 3
        '
        'rdModeSave
        '
        Me.rdModeSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.rdModeSave.Location = New System.Drawing.Point(8, 28)
        Me.rdModeSave.Name = "rdModeSave"
        Me.rdModeSave.Size = New System.Drawing.Size(374, 19)
        Me.rdModeSave.TabIndex = 2
        Me.rdModeSave.TabStop = True
        Me.rdModeSave.Text = "Aufzeichungsmodus (Meldungen speichern und  anzeigen)"
        Me.rdModeSave.UseVisualStyleBackColor = True
        '
        'rdModeShow
        '
        Me.rdModeShow.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.rdModeShow.Location = New System.Drawing.Point(8, 3)
        Me.rdModeShow.Name = "rdModeShow"
        Me.rdModeShow.Size = New System.Drawing.Size(374, 19)
        Me.rdModeShow.TabIndex = 1
        Me.rdModeShow.TabStop = True
        Me.rdModeShow.Text = "Anzeigemodus (Meldungen nur anzeigen)"
        Me.rdModeShow.UseVisualStyleBackColor = True
        '
        'ctrlMonitor
        '
        Me.Controls.Add(Me.ButtonBar)
        Me.Controls.Add(Me.flxComm)
        Me.Name = "ctrlMonitor"
        Me.Size = New System.Drawing.Size(847, 352)
        CType(Me.flxComm, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ButtonBar.ResumeLayout(False)
        Me.panelMode.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
