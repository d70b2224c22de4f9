<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlUserLogin
    Inherits PWUtil5.ctrlPWBase

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    Public WithEvents cmbUser As System.Windows.Forms.ComboBox
    Public WithEvents btCancel As System.Windows.Forms.Button
    Public WithEvents txtPassword As System.Windows.Forms.TextBox
    Public WithEvents btOk As System.Windows.Forms.Button
    Public WithEvents Image1 As System.Windows.Forms.PictureBox
    Public WithEvents lblPassword As System.Windows.Forms.Label
    Public WithEvents lblUser As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Control Designer
    'It can be modified using the Control Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlUserLogin))
        Me.cmbUser = New System.Windows.Forms.ComboBox
        Me.btCancel = New System.Windows.Forms.Button
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.btOk = New System.Windows.Forms.Button
        Me.Image1 = New System.Windows.Forms.PictureBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.lblUser = New System.Windows.Forms.Label
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmbUser
        '
        Me.cmbUser.BackColor = System.Drawing.SystemColors.Window
        Me.cmbUser.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmbUser.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbUser.ForeColor = System.Drawing.SystemColors.WindowText
        Me.cmbUser.Location = New System.Drawing.Point(148, 8)
        Me.cmbUser.Name = "cmbUser"
        Me.cmbUser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmbUser.Size = New System.Drawing.Size(153, 21)
        Me.cmbUser.TabIndex = 6
        Me.cmbUser.Tag = "NOLANG"
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btCancel.Location = New System.Drawing.Point(224, 68)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCancel.Size = New System.Drawing.Size(80, 22)
        Me.btCancel.TabIndex = 9
        Me.btCancel.Text = "&Abbruch"
        Me.btCancel.UseVisualStyleBackColor = False
        '
        'txtPassword
        '
        Me.txtPassword.AcceptsReturn = True
        Me.txtPassword.BackColor = System.Drawing.SystemColors.Window
        Me.txtPassword.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtPassword.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtPassword.Location = New System.Drawing.Point(148, 32)
        Me.txtPassword.MaxLength = 8
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtPassword.Size = New System.Drawing.Size(153, 20)
        Me.txtPassword.TabIndex = 7
        '
        'btOk
        '
        Me.btOk.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btOk.BackColor = System.Drawing.SystemColors.Control
        Me.btOk.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOk.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOk.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOk.Location = New System.Drawing.Point(128, 68)
        Me.btOk.Name = "btOk"
        Me.btOk.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOk.Size = New System.Drawing.Size(80, 22)
        Me.btOk.TabIndex = 8
        Me.btOk.Text = "&OK"
        Me.btOk.UseVisualStyleBackColor = False
        '
        'Image1
        '
        Me.Image1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Image1.Image = CType(resources.GetObject("Image1.Image"), System.Drawing.Image)
        Me.Image1.Location = New System.Drawing.Point(16, 16)
        Me.Image1.Name = "Image1"
        Me.Image1.Size = New System.Drawing.Size(32, 32)
        Me.Image1.TabIndex = 11
        Me.Image1.TabStop = False
        '
        'lblPassword
        '
        Me.lblPassword.BackColor = System.Drawing.SystemColors.Control
        Me.lblPassword.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPassword.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPassword.Location = New System.Drawing.Point(56, 32)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPassword.Size = New System.Drawing.Size(92, 21)
        Me.lblPassword.TabIndex = 12
        Me.lblPassword.Text = "Passwort"
        Me.lblPassword.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser
        '
        Me.lblUser.BackColor = System.Drawing.SystemColors.Control
        Me.lblUser.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblUser.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblUser.Location = New System.Drawing.Point(56, 8)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblUser.Size = New System.Drawing.Size(92, 21)
        Me.lblUser.TabIndex = 10
        Me.lblUser.Text = "Benutzer"
        Me.lblUser.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ctrlUserLogin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.cmbUser)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.btOk)
        Me.Controls.Add(Me.Image1)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUser)
        Me.Name = "ctrlUserLogin"
        Me.Size = New System.Drawing.Size(312, 100)
        CType(Me.Image1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
