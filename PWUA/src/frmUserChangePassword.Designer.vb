<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUserChangePassword
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
        Me.Font = New System.Drawing.Font(System.Windows.Forms.SystemInformation.MenuFont, FontStyle.Regular)
		'Add any initialization after the InitializeComponent() call.
	End Sub
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
            m_Language = Nothing
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents btCancel As System.Windows.Forms.Button
	Public WithEvents btOk As System.Windows.Forms.Button
	Public WithEvents Image1 As System.Windows.Forms.PictureBox
	Public WithEvents lblPassword1 As System.Windows.Forms.Label
	Public WithEvents lblPassword0 As System.Windows.Forms.Label
	Public WithEvents txtPassword1 As System.Windows.Forms.TextBox
    Public WithEvents txtPassword0 As System.Windows.Forms.TextBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmUserChangePassword))
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.txtPassword1 = New System.Windows.Forms.TextBox
		Me.btCancel = New System.Windows.Forms.Button
        Me.txtPassword0 = New System.Windows.Forms.TextBox
		Me.btOk = New System.Windows.Forms.Button
		Me.Image1 = New System.Windows.Forms.PictureBox
		Me.lblPassword1 = New System.Windows.Forms.Label
        Me.lblPassword0 = New System.Windows.Forms.Label
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
		Me.txtPassword1.AcceptsReturn = True
		Me.txtPassword1.BackColor = System.Drawing.SystemColors.Window
		Me.txtPassword1.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPassword1.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtPassword1.Location = New System.Drawing.Point(177, 37)
		Me.txtPassword1.MaxLength = 8
		Me.txtPassword1.Name = "txtPassword1"
		Me.txtPassword1.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.txtPassword1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtPassword1.Size = New System.Drawing.Size(125, 20)
		Me.txtPassword1.TabIndex = 1
		Me.btCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btCancel.Location = New System.Drawing.Point(222, 62)
		Me.btCancel.Name = "btCancel"
		Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btCancel.Size = New System.Drawing.Size(80, 22)
		Me.btCancel.TabIndex = 3
		Me.btCancel.TabStop = False
		Me.btCancel.Text = "&Abbruch"
		Me.btCancel.UseVisualStyleBackColor = False
		Me.txtPassword0.AcceptsReturn = True
		Me.txtPassword0.BackColor = System.Drawing.SystemColors.Window
		Me.txtPassword0.Cursor = System.Windows.Forms.Cursors.IBeam
		Me.txtPassword0.ForeColor = System.Drawing.SystemColors.WindowText
		Me.txtPassword0.Location = New System.Drawing.Point(177, 9)
		Me.txtPassword0.MaxLength = 8
		Me.txtPassword0.Name = "txtPassword0"
		Me.txtPassword0.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
		Me.txtPassword0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.txtPassword0.Size = New System.Drawing.Size(125, 20)
		Me.txtPassword0.TabIndex = 0
		Me.btOk.BackColor = System.Drawing.SystemColors.Control
		Me.btOk.Cursor = System.Windows.Forms.Cursors.Default
		Me.btOk.FlatStyle = System.Windows.Forms.FlatStyle.System
		Me.btOk.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btOk.Location = New System.Drawing.Point(130, 62)
		Me.btOk.Name = "btOk"
		Me.btOk.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btOk.Size = New System.Drawing.Size(80, 22)
		Me.btOk.TabIndex = 2
		Me.btOk.TabStop = False
		Me.btOk.Text = "&OK"
		Me.btOk.UseVisualStyleBackColor = False
		Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
		Me.Image1.Location = New System.Drawing.Point(6, 8)
		Me.Image1.Name = "Image1"
		Me.Image1.Size = New System.Drawing.Size(34, 34)
		Me.Image1.TabIndex = 4
		Me.Image1.TabStop = False
		Me.lblPassword1.BackColor = System.Drawing.SystemColors.Control
		Me.lblPassword1.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblPassword1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblPassword1.Location = New System.Drawing.Point(48, 40)
		Me.lblPassword1.Name = "lblPassword1"
		Me.lblPassword1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblPassword1.Size = New System.Drawing.Size(131, 13)
		Me.lblPassword1.TabIndex = 5
		Me.lblPassword1.Text = "Passwort bestätigen"
		Me.lblPassword0.BackColor = System.Drawing.SystemColors.Control
		Me.lblPassword0.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblPassword0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblPassword0.Location = New System.Drawing.Point(48, 12)
		Me.lblPassword0.Name = "lblPassword0"
		Me.lblPassword0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblPassword0.Size = New System.Drawing.Size(131, 13)
		Me.lblPassword0.TabIndex = 4
		Me.lblPassword0.Text = "Passwort"
		Me.AcceptButton = Me.btOk
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.btCancel
		Me.ClientSize = New System.Drawing.Size(310, 90)
		Me.Controls.Add(Me.txtPassword1)
		Me.Controls.Add(Me.txtPassword0)
		Me.Controls.Add(Me.lblPassword1)
		Me.Controls.Add(Me.lblPassword0)
		Me.Controls.Add(Me.btCancel)
		Me.Controls.Add(Me.btOk)
		Me.Controls.Add(Me.Image1)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(380, 188)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "frmUserChangePassword"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.Text = "Passwort %s"
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

	End Sub
#End Region 
End Class
