<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsgProperties
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsgProperties))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btNext = New System.Windows.Forms.Button
        Me.ImageListButtons = New System.Windows.Forms.ImageList(Me.components)
        Me.btPrev = New System.Windows.Forms.Button
        Me.frameData = New System.Windows.Forms.GroupBox
        Me.txtMsgClass = New System.Windows.Forms.TextBox
        Me.lblMsgClass = New System.Windows.Forms.Label
        Me.txtTimeStamp = New System.Windows.Forms.TextBox
        Me.lblTimeStamp = New System.Windows.Forms.Label
        Me.txtMsgText = New System.Windows.Forms.TextBox
        Me.txtSource = New System.Windows.Forms.TextBox
        Me.txtDestination = New System.Windows.Forms.TextBox
        Me.lblMsgText = New System.Windows.Forms.Label
        Me.lblSource = New System.Windows.Forms.Label
        Me.lblDestination = New System.Windows.Forms.Label
        Me.picButtons = New System.Windows.Forms.Panel
        Me.btExpand = New System.Windows.Forms.Button
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.btClose = New System.Windows.Forms.Button
        Me.pnlExpand = New System.Windows.Forms.Panel
        Me.frameRegEx = New System.Windows.Forms.GroupBox
        Me.lblRegEx = New System.Windows.Forms.Label
        Me.CtrlRegExEditor1 = New PWMonitor.ctrlRegExEditor
        Me.frameData.SuspendLayout()
        Me.picButtons.SuspendLayout()
        Me.pnlExpand.SuspendLayout()
        Me.frameRegEx.SuspendLayout()
        Me.SuspendLayout()
        '
        'btNext
        '
        Me.btNext.BackColor = System.Drawing.SystemColors.Control
        Me.btNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.btNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btNext.ImageIndex = 1
        Me.btNext.ImageList = Me.ImageListButtons
        Me.btNext.Location = New System.Drawing.Point(292, 13)
        Me.btNext.Name = "btNext"
        Me.btNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btNext.Size = New System.Drawing.Size(22, 22)
        Me.btNext.TabIndex = 11
        Me.btNext.TabStop = False
        Me.btNext.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip.SetToolTip(Me.btNext, "Nächster")
        Me.btNext.UseVisualStyleBackColor = False
        '
        'ImageListButtons
        '
        Me.ImageListButtons.ImageStream = CType(resources.GetObject("ImageListButtons.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageListButtons.TransparentColor = System.Drawing.Color.Silver
        Me.ImageListButtons.Images.SetKeyName(0, "")
        Me.ImageListButtons.Images.SetKeyName(1, "")
        '
        'btPrev
        '
        Me.btPrev.BackColor = System.Drawing.SystemColors.Control
        Me.btPrev.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPrev.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPrev.ImageIndex = 0
        Me.btPrev.ImageList = Me.ImageListButtons
        Me.btPrev.Location = New System.Drawing.Point(268, 13)
        Me.btPrev.Name = "btPrev"
        Me.btPrev.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPrev.Size = New System.Drawing.Size(22, 22)
        Me.btPrev.TabIndex = 10
        Me.btPrev.TabStop = False
        Me.btPrev.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.ToolTip.SetToolTip(Me.btPrev, "Vorheriger Fehler")
        Me.btPrev.UseVisualStyleBackColor = False
        '
        'frameData
        '
        Me.frameData.BackColor = System.Drawing.SystemColors.Control
        Me.frameData.Controls.Add(Me.txtMsgClass)
        Me.frameData.Controls.Add(Me.lblMsgClass)
        Me.frameData.Controls.Add(Me.txtTimeStamp)
        Me.frameData.Controls.Add(Me.lblTimeStamp)
        Me.frameData.Controls.Add(Me.txtMsgText)
        Me.frameData.Controls.Add(Me.btNext)
        Me.frameData.Controls.Add(Me.btPrev)
        Me.frameData.Controls.Add(Me.txtSource)
        Me.frameData.Controls.Add(Me.txtDestination)
        Me.frameData.Controls.Add(Me.lblMsgText)
        Me.frameData.Controls.Add(Me.lblSource)
        Me.frameData.Controls.Add(Me.lblDestination)
        Me.frameData.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.frameData.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frameData.Location = New System.Drawing.Point(4, 4)
        Me.frameData.Name = "frameData"
        Me.frameData.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frameData.Size = New System.Drawing.Size(443, 297)
        Me.frameData.TabIndex = 2
        Me.frameData.TabStop = False
        Me.frameData.Tag = "NOLANG"
        '
        'txtMsgClass
        '
        Me.txtMsgClass.AcceptsReturn = True
        Me.txtMsgClass.BackColor = System.Drawing.SystemColors.Control
        Me.txtMsgClass.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtMsgClass.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtMsgClass.Location = New System.Drawing.Point(105, 85)
        Me.txtMsgClass.MaxLength = 0
        Me.txtMsgClass.Name = "txtMsgClass"
        Me.txtMsgClass.ReadOnly = True
        Me.txtMsgClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtMsgClass.Size = New System.Drawing.Size(160, 20)
        Me.txtMsgClass.TabIndex = 16
        Me.txtMsgClass.TabStop = False
        '
        'lblMsgClass
        '
        Me.lblMsgClass.BackColor = System.Drawing.SystemColors.Control
        Me.lblMsgClass.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMsgClass.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsgClass.Location = New System.Drawing.Point(8, 88)
        Me.lblMsgClass.Name = "lblMsgClass"
        Me.lblMsgClass.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMsgClass.Size = New System.Drawing.Size(102, 21)
        Me.lblMsgClass.TabIndex = 15
        Me.lblMsgClass.Text = "Klasse"
        '
        'txtTimeStamp
        '
        Me.txtTimeStamp.AcceptsReturn = True
        Me.txtTimeStamp.BackColor = System.Drawing.SystemColors.Control
        Me.txtTimeStamp.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtTimeStamp.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtTimeStamp.Location = New System.Drawing.Point(105, 61)
        Me.txtTimeStamp.MaxLength = 0
        Me.txtTimeStamp.Name = "txtTimeStamp"
        Me.txtTimeStamp.ReadOnly = True
        Me.txtTimeStamp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtTimeStamp.Size = New System.Drawing.Size(160, 20)
        Me.txtTimeStamp.TabIndex = 14
        Me.txtTimeStamp.TabStop = False
        '
        'lblTimeStamp
        '
        Me.lblTimeStamp.BackColor = System.Drawing.SystemColors.Control
        Me.lblTimeStamp.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTimeStamp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTimeStamp.Location = New System.Drawing.Point(8, 64)
        Me.lblTimeStamp.Name = "lblTimeStamp"
        Me.lblTimeStamp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTimeStamp.Size = New System.Drawing.Size(102, 24)
        Me.lblTimeStamp.TabIndex = 13
        Me.lblTimeStamp.Text = "Zeitstempel"
        '
        'txtMsgText
        '
        Me.txtMsgText.BackColor = System.Drawing.SystemColors.Control
        Me.txtMsgText.Location = New System.Drawing.Point(105, 112)
        Me.txtMsgText.Multiline = True
        Me.txtMsgText.Name = "txtMsgText"
        Me.txtMsgText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtMsgText.Size = New System.Drawing.Size(332, 176)
        Me.txtMsgText.TabIndex = 12
        '
        'txtSource
        '
        Me.txtSource.AcceptsReturn = True
        Me.txtSource.BackColor = System.Drawing.SystemColors.Control
        Me.txtSource.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtSource.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtSource.Location = New System.Drawing.Point(105, 13)
        Me.txtSource.MaxLength = 0
        Me.txtSource.Name = "txtSource"
        Me.txtSource.ReadOnly = True
        Me.txtSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtSource.Size = New System.Drawing.Size(160, 20)
        Me.txtSource.TabIndex = 6
        Me.txtSource.TabStop = False
        '
        'txtDestination
        '
        Me.txtDestination.AcceptsReturn = True
        Me.txtDestination.BackColor = System.Drawing.SystemColors.Control
        Me.txtDestination.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtDestination.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtDestination.Location = New System.Drawing.Point(105, 37)
        Me.txtDestination.MaxLength = 0
        Me.txtDestination.Name = "txtDestination"
        Me.txtDestination.ReadOnly = True
        Me.txtDestination.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtDestination.Size = New System.Drawing.Size(160, 20)
        Me.txtDestination.TabIndex = 4
        Me.txtDestination.TabStop = False
        '
        'lblMsgText
        '
        Me.lblMsgText.BackColor = System.Drawing.SystemColors.Control
        Me.lblMsgText.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblMsgText.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblMsgText.Location = New System.Drawing.Point(8, 112)
        Me.lblMsgText.Name = "lblMsgText"
        Me.lblMsgText.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblMsgText.Size = New System.Drawing.Size(102, 32)
        Me.lblMsgText.TabIndex = 7
        Me.lblMsgText.Text = "Meldungs-Text"
        '
        'lblSource
        '
        Me.lblSource.BackColor = System.Drawing.SystemColors.Control
        Me.lblSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSource.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSource.Location = New System.Drawing.Point(8, 16)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSource.Size = New System.Drawing.Size(102, 19)
        Me.lblSource.TabIndex = 5
        Me.lblSource.Text = "Quelle"
        '
        'lblDestination
        '
        Me.lblDestination.BackColor = System.Drawing.SystemColors.Control
        Me.lblDestination.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDestination.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblDestination.Location = New System.Drawing.Point(8, 40)
        Me.lblDestination.Name = "lblDestination"
        Me.lblDestination.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblDestination.Size = New System.Drawing.Size(102, 18)
        Me.lblDestination.TabIndex = 3
        Me.lblDestination.Text = "Ziel"
        '
        'picButtons
        '
        Me.picButtons.BackColor = System.Drawing.SystemColors.Control
        Me.picButtons.Controls.Add(Me.btExpand)
        Me.picButtons.Controls.Add(Me.btClose)
        Me.picButtons.Cursor = System.Windows.Forms.Cursors.Default
        Me.picButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picButtons.ForeColor = System.Drawing.SystemColors.ControlText
        Me.picButtons.Location = New System.Drawing.Point(0, 304)
        Me.picButtons.Name = "picButtons"
        Me.picButtons.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picButtons.Size = New System.Drawing.Size(451, 36)
        Me.picButtons.TabIndex = 0
        Me.picButtons.TabStop = True
        '
        'btExpand
        '
        Me.btExpand.BackColor = System.Drawing.SystemColors.Control
        Me.btExpand.Cursor = System.Windows.Forms.Cursors.Default
        Me.btExpand.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btExpand.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btExpand.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.btExpand.ImageIndex = 0
        Me.btExpand.ImageList = Me.ImageList1
        Me.btExpand.Location = New System.Drawing.Point(273, 8)
        Me.btExpand.Name = "btExpand"
        Me.btExpand.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btExpand.Size = New System.Drawing.Size(80, 22)
        Me.btExpand.TabIndex = 2
        Me.btExpand.Text = "&Erweitern"
        Me.btExpand.UseVisualStyleBackColor = False
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "")
        Me.ImageList1.Images.SetKeyName(1, "")
        '
        'btClose
        '
        Me.btClose.BackColor = System.Drawing.SystemColors.Control
        Me.btClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.btClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btClose.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btClose.Location = New System.Drawing.Point(361, 8)
        Me.btClose.Name = "btClose"
        Me.btClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btClose.Size = New System.Drawing.Size(80, 22)
        Me.btClose.TabIndex = 1
        Me.btClose.Text = "&Schließen"
        Me.btClose.UseVisualStyleBackColor = False
        '
        'pnlExpand
        '
        Me.pnlExpand.Controls.Add(Me.frameRegEx)
        Me.pnlExpand.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlExpand.Location = New System.Drawing.Point(0, 340)
        Me.pnlExpand.Name = "pnlExpand"
        Me.pnlExpand.Size = New System.Drawing.Size(451, 64)
        Me.pnlExpand.TabIndex = 3
        '
        'frameRegEx
        '
        Me.frameRegEx.Controls.Add(Me.CtrlRegExEditor1)
        Me.frameRegEx.Controls.Add(Me.lblRegEx)
        Me.frameRegEx.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.frameRegEx.Location = New System.Drawing.Point(4, 4)
        Me.frameRegEx.Name = "frameRegEx"
        Me.frameRegEx.Size = New System.Drawing.Size(416, 56)
        Me.frameRegEx.TabIndex = 10
        Me.frameRegEx.TabStop = False
        '
        'lblRegEx
        '
        Me.lblRegEx.Location = New System.Drawing.Point(8, 12)
        Me.lblRegEx.Name = "lblRegEx"
        Me.lblRegEx.Size = New System.Drawing.Size(220, 16)
        Me.lblRegEx.TabIndex = 12
        Me.lblRegEx.Text = "Regulärer Filter-Ausdruck"
        '
        'CtrlRegExEditor1
        '
        Me.CtrlRegExEditor1.Location = New System.Drawing.Point(8, 28)
        Me.CtrlRegExEditor1.Name = "CtrlRegExEditor1"
        Me.CtrlRegExEditor1.Size = New System.Drawing.Size(264, 20)
        Me.CtrlRegExEditor1.TabIndex = 13
        Me.CtrlRegExEditor1.Valid = True
        '
        'frmMsgProperties
        '
        Me.AcceptButton = Me.btClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.btClose
        Me.ClientSize = New System.Drawing.Size(451, 404)
        Me.Controls.Add(Me.picButtons)
        Me.Controls.Add(Me.pnlExpand)
        Me.Controls.Add(Me.frameData)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMsgProperties"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Meldungs-Eigenschaften"
        Me.frameData.ResumeLayout(False)
        Me.frameData.PerformLayout()
        Me.picButtons.ResumeLayout(False)
        Me.pnlExpand.ResumeLayout(False)
        Me.frameRegEx.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
            If Not (m_Language Is Nothing) Then
                m_Language.Dispose()
            End If
        End If
        m_Language = Nothing
        m_MainLanguage = Nothing
        MyBase.Dispose(Disposing)
    End Sub
    Private components As System.ComponentModel.IContainer
	Public WithEvents btNext As System.Windows.Forms.Button
	Public WithEvents btPrev As System.Windows.Forms.Button
	Public WithEvents frameData As System.Windows.Forms.GroupBox
	Public WithEvents btClose As System.Windows.Forms.Button
	Public WithEvents picButtons As System.Windows.Forms.Panel
	Public WithEvents btExpand As System.Windows.Forms.Button
	Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents pnlExpand As System.Windows.Forms.Panel
	Public WithEvents txtSource As System.Windows.Forms.TextBox
    Public WithEvents lblSource As System.Windows.Forms.Label
    Public WithEvents txtDestination As System.Windows.Forms.TextBox
    Public WithEvents lblDestination As System.Windows.Forms.Label
    Friend WithEvents txtMsgText As System.Windows.Forms.TextBox
    Public WithEvents lblMsgText As System.Windows.Forms.Label
    Public WithEvents lblTimeStamp As System.Windows.Forms.Label
    Public WithEvents txtTimeStamp As System.Windows.Forms.TextBox
    Public WithEvents lblMsgClass As System.Windows.Forms.Label
    Public WithEvents txtMsgClass As System.Windows.Forms.TextBox
    Friend WithEvents frameRegEx As System.Windows.Forms.GroupBox
    Friend WithEvents CtrlRegExEditor1 As PWMonitor.ctrlRegExEditor
    Friend WithEvents lblRegEx As System.Windows.Forms.Label
	Friend WithEvents ImageListButtons As System.Windows.Forms.ImageList
    Public ToolTip As System.Windows.Forms.ToolTip
#End Region 
End Class
