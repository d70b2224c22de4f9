Partial Class ctrlErrorMsg

#Region "Design environment generated code"
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Public WithEvents Frame1 As System.Windows.Forms.GroupBox
    Public WithEvents Image1 As System.Windows.Forms.PictureBox
    Friend WithEvents panButtons As System.Windows.Forms.Panel
    Public WithEvents chkError As CheckBox
    Public WithEvents btOK As Button
    Friend WithEvents lblSource As Label
    Public WithEvents imgSource As PictureBox
    Friend WithEvents imgListTemp As ImageList


    Friend WithEvents txtMsg As RichTextBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlErrorMsg))
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Frame1 = New System.Windows.Forms.GroupBox
        Me.txtMsg = New System.Windows.Forms.RichTextBox()
        Me.imgSource = New System.Windows.Forms.PictureBox()
        Me.lblSource = New System.Windows.Forms.Label()
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.panButtons = New System.Windows.Forms.Panel
        Me.chkError = New System.Windows.Forms.CheckBox
        Me.btOK = New System.Windows.Forms.Button
        Me.imgListTemp = New System.Windows.Forms.ImageList(Me.components)
        Me.Frame1.SuspendLayout()
        CType(Me.imgSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'Frame1
        '
        Me.Frame1.BackColor = System.Drawing.SystemColors.Control
        Me.Frame1.Controls.Add(Me.txtMsg)
        Me.Frame1.Controls.Add(Me.imgSource)
        Me.Frame1.Controls.Add(Me.lblSource)
        Me.Frame1.Controls.Add(Me.Image1)
        Me.Frame1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.Frame1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Frame1.Location = New System.Drawing.Point(4, 0)
        Me.Frame1.Name = "Frame1"
        Me.Frame1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Frame1.Size = New System.Drawing.Size(528, 220)
        Me.Frame1.TabIndex = 1
        Me.Frame1.TabStop = False
        Me.Frame1.Tag = "NOLANG"

        '
        'txtMsg
        '
        Me.txtMsg.BackColor = System.Drawing.SystemColors.Control
        Me.txtMsg.Location = New System.Drawing.Point(72, 40)
        Me.txtMsg.Name = "txtMsg"
        Me.txtMsg.ReadOnly = True
        Me.txtMsg.Size = New System.Drawing.Size(448, 172)
        Me.txtMsg.TabIndex = 6
        Me.txtMsg.Text = "RichTextBox1"
        '
        'imgSource
        '
        Me.imgSource.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgSource.Image = CType(resources.GetObject("imgSource.Image"), System.Drawing.Image)
        Me.imgSource.Location = New System.Drawing.Point(20, 20)
        Me.imgSource.Name = "imgSource"
        Me.imgSource.Size = New System.Drawing.Size(32, 32)
        Me.imgSource.TabIndex = 5
        Me.imgSource.TabStop = False
        '
        'lblSource
        '
        Me.lblSource.Location = New System.Drawing.Point(72, 20)
        Me.lblSource.Name = "lblSource"
        Me.lblSource.Size = New System.Drawing.Size(448, 16)
        Me.lblSource.TabIndex = 4
        Me.lblSource.Tag = "NOLANG"

        '
        'Image1
        '
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(20, 64)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(32, 32)
        Me.Image1.TabIndex = 3
        Me.Image1.TabStop = False
        '
        'panButtons
        '
        Me.panButtons.Controls.Add(Me.chkError)
        Me.panButtons.Controls.Add(Me.btOK)
        Me.panButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.panButtons.Location = New System.Drawing.Point(0, 224)
        Me.panButtons.Name = "panButtons"
        Me.panButtons.Size = New System.Drawing.Size(536, 32)
        Me.panButtons.TabIndex = 2
        '
        'chkError
        '
        Me.chkError.BackColor = System.Drawing.SystemColors.Control
        Me.chkError.Cursor = System.Windows.Forms.Cursors.Default
        Me.chkError.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkError.ForeColor = System.Drawing.SystemColors.ControlText
        Me.chkError.Location = New System.Drawing.Point(8, 6)
        Me.chkError.Name = "chkError"
        Me.chkError.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.chkError.Size = New System.Drawing.Size(344, 17)
        Me.chkError.TabIndex = 5
        Me.chkError.Text = "&Weitere Fehlermeldungen dieser Quelle ignorieren"
        Me.chkError.UseVisualStyleBackColor = False
        '
        'btOK
        '
        Me.btOK.BackColor = System.Drawing.SystemColors.Control
        Me.btOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOK.Location = New System.Drawing.Point(448, 6)
        Me.btOK.Name = "btOK"
        Me.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOK.Size = New System.Drawing.Size(80, 22)
        Me.btOK.TabIndex = 4
        Me.btOK.Text = "&OK"
        Me.btOK.UseVisualStyleBackColor = False
        '
        'imgListTemp
        '
        Me.imgListTemp.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.imgListTemp.ImageSize = New System.Drawing.Size(32, 32)
        Me.imgListTemp.TransparentColor = System.Drawing.Color.Transparent

        '
        'ctrlErrorMsg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.panButtons)
        Me.Controls.Add(Me.Frame1)
        Me.Name = "ctrlErrorMsg"
        Me.Size = New System.Drawing.Size(536, 256)
        Me.Frame1.ResumeLayout(False)
        CType(Me.imgSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
