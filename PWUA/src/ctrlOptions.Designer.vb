Partial Class ctrlOptions
#Region " Windows-Form-Designer-Generated-Code "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Protect the dispose.
    ''' </summary>
    ''' <param name="disposing">Disopose beim dispose aufrufen.</param>
    ''' -----------------------------------------------------------------------------
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            'Sprache freigeben
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btCancel = New System.Windows.Forms.Button
        Me.btOK = New System.Windows.Forms.Button
        Me.btPassword4 = New System.Windows.Forms.Button
        Me.btPassword3 = New System.Windows.Forms.Button
        Me.btPassword2 = New System.Windows.Forms.Button
        Me.btPassword1 = New System.Windows.Forms.Button
        Me.btPassword0 = New System.Windows.Forms.Button
        Me.lblUser4 = New System.Windows.Forms.Label
        Me.lblUser3 = New System.Windows.Forms.Label
        Me.lblUser1 = New System.Windows.Forms.Label
        Me.lblUser2 = New System.Windows.Forms.Label
        Me.lblUser0 = New System.Windows.Forms.Label
        Me.chkUser0 = New System.Windows.Forms.CheckBox
        Me.chkUser1 = New System.Windows.Forms.CheckBox
        Me.chkUser2 = New System.Windows.Forms.CheckBox
        Me.chkUser3 = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btCancel.Location = New System.Drawing.Point(249, 152)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btCancel.Size = New System.Drawing.Size(80, 22)
        Me.btCancel.TabIndex = 9
        Me.btCancel.Text = "&Abbruch"
        Me.btCancel.UseVisualStyleBackColor = False
        '
        'btOK
        '
        Me.btOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btOK.BackColor = System.Drawing.SystemColors.Control
        Me.btOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btOK.Location = New System.Drawing.Point(157, 152)
        Me.btOK.Name = "btOK"
        Me.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btOK.Size = New System.Drawing.Size(80, 22)
        Me.btOK.TabIndex = 10
        Me.btOK.Text = "&OK"
        Me.btOK.UseVisualStyleBackColor = False
        '
        'btPassword4
        '
        Me.btPassword4.BackColor = System.Drawing.SystemColors.Control
        Me.btPassword4.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPassword4.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPassword4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPassword4.Location = New System.Drawing.Point(206, 116)
        Me.btPassword4.Name = "btPassword4"
        Me.btPassword4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPassword4.Size = New System.Drawing.Size(123, 22)
        Me.btPassword4.TabIndex = 25
        Me.btPassword4.Text = "Passwort &ändern"
        Me.btPassword4.UseVisualStyleBackColor = False
        '
        'btPassword3
        '
        Me.btPassword3.BackColor = System.Drawing.SystemColors.Control
        Me.btPassword3.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPassword3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPassword3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPassword3.Location = New System.Drawing.Point(206, 88)
        Me.btPassword3.Name = "btPassword3"
        Me.btPassword3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPassword3.Size = New System.Drawing.Size(123, 22)
        Me.btPassword3.TabIndex = 24
        Me.btPassword3.Text = "Passwort &ändern"
        Me.btPassword3.UseVisualStyleBackColor = False
        '
        'btPassword2
        '
        Me.btPassword2.BackColor = System.Drawing.SystemColors.Control
        Me.btPassword2.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPassword2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPassword2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPassword2.Location = New System.Drawing.Point(206, 60)
        Me.btPassword2.Name = "btPassword2"
        Me.btPassword2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPassword2.Size = New System.Drawing.Size(123, 22)
        Me.btPassword2.TabIndex = 22
        Me.btPassword2.Text = "Passwort &ändern"
        Me.btPassword2.UseVisualStyleBackColor = False
        '
        'btPassword1
        '
        Me.btPassword1.BackColor = System.Drawing.SystemColors.Control
        Me.btPassword1.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPassword1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPassword1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPassword1.Location = New System.Drawing.Point(206, 32)
        Me.btPassword1.Name = "btPassword1"
        Me.btPassword1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPassword1.Size = New System.Drawing.Size(123, 22)
        Me.btPassword1.TabIndex = 20
        Me.btPassword1.Text = "Passwort &ändern"
        Me.btPassword1.UseVisualStyleBackColor = False
        '
        'btPassword0
        '
        Me.btPassword0.BackColor = System.Drawing.SystemColors.Control
        Me.btPassword0.Cursor = System.Windows.Forms.Cursors.Default
        Me.btPassword0.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPassword0.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btPassword0.Location = New System.Drawing.Point(206, 4)
        Me.btPassword0.Name = "btPassword0"
        Me.btPassword0.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btPassword0.Size = New System.Drawing.Size(123, 22)
        Me.btPassword0.TabIndex = 18
        Me.btPassword0.Text = "Passwort &ändern"
        Me.btPassword0.UseVisualStyleBackColor = False
        '
        'lblUser4
        '
        Me.lblUser4.Location = New System.Drawing.Point(8, 116)
        Me.lblUser4.Name = "lblUser4"
        Me.lblUser4.Size = New System.Drawing.Size(162, 22)
        Me.lblUser4.TabIndex = 35
        Me.lblUser4.Text = "Administrator"
        Me.lblUser4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser3
        '
        Me.lblUser3.Location = New System.Drawing.Point(8, 88)
        Me.lblUser3.Name = "lblUser3"
        Me.lblUser3.Size = New System.Drawing.Size(162, 22)
        Me.lblUser3.TabIndex = 34
        Me.lblUser3.Text = "Planungs Ingenieur"
        Me.lblUser3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser1
        '
        Me.lblUser1.Location = New System.Drawing.Point(8, 32)
        Me.lblUser1.Name = "lblUser1"
        Me.lblUser1.Size = New System.Drawing.Size(162, 22)
        Me.lblUser1.TabIndex = 33
        Me.lblUser1.Text = "Bediener"
        Me.lblUser1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser2
        '
        Me.lblUser2.Location = New System.Drawing.Point(8, 60)
        Me.lblUser2.Name = "lblUser2"
        Me.lblUser2.Size = New System.Drawing.Size(162, 22)
        Me.lblUser2.TabIndex = 32
        Me.lblUser2.Text = "Wartungs-Personal"
        Me.lblUser2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUser0
        '
        Me.lblUser0.Location = New System.Drawing.Point(8, 4)
        Me.lblUser0.Name = "lblUser0"
        Me.lblUser0.Size = New System.Drawing.Size(162, 22)
        Me.lblUser0.TabIndex = 31
        Me.lblUser0.Text = "Beobachter"
        Me.lblUser0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkUser0
        '
        Me.chkUser0.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUser0.Location = New System.Drawing.Point(176, 4)
        Me.chkUser0.Name = "chkUser0"
        Me.chkUser0.Size = New System.Drawing.Size(20, 22)
        Me.chkUser0.TabIndex = 36
        Me.chkUser0.Tag = "NOLANG"
        '
        'chkUser1
        '
        Me.chkUser1.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUser1.Location = New System.Drawing.Point(176, 32)
        Me.chkUser1.Name = "chkUser1"
        Me.chkUser1.Size = New System.Drawing.Size(20, 24)
        Me.chkUser1.TabIndex = 37
        Me.chkUser1.Tag = "NOLANG"
        '
        'chkUser2
        '
        Me.chkUser2.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUser2.Location = New System.Drawing.Point(176, 60)
        Me.chkUser2.Name = "chkUser2"
        Me.chkUser2.Size = New System.Drawing.Size(20, 22)
        Me.chkUser2.TabIndex = 38
        Me.chkUser2.Tag = "NOLANG"
        '
        'chkUser3
        '
        Me.chkUser3.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.chkUser3.Location = New System.Drawing.Point(176, 88)
        Me.chkUser3.Name = "chkUser3"
        Me.chkUser3.Size = New System.Drawing.Size(20, 22)
        Me.chkUser3.TabIndex = 39
        Me.chkUser3.Tag = "NOLANG"
        '
        'ctrlOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.chkUser3)
        Me.Controls.Add(Me.chkUser2)
        Me.Controls.Add(Me.chkUser1)
        Me.Controls.Add(Me.chkUser0)
        Me.Controls.Add(Me.lblUser4)
        Me.Controls.Add(Me.lblUser3)
        Me.Controls.Add(Me.lblUser1)
        Me.Controls.Add(Me.lblUser2)
        Me.Controls.Add(Me.lblUser0)
        Me.Controls.Add(Me.btPassword4)
        Me.Controls.Add(Me.btPassword3)
        Me.Controls.Add(Me.btPassword2)
        Me.Controls.Add(Me.btPassword1)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.btPassword0)
        Me.Name = "ctrlOptions"
        Me.Size = New System.Drawing.Size(337, 184)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents btOK As System.Windows.Forms.Button
    Friend WithEvents lblUser4 As System.Windows.Forms.Label
    Friend WithEvents lblUser3 As System.Windows.Forms.Label
    Friend WithEvents lblUser0 As System.Windows.Forms.Label
    Public WithEvents btPassword4 As System.Windows.Forms.Button
    Public WithEvents btPassword3 As System.Windows.Forms.Button
    Public WithEvents btPassword2 As System.Windows.Forms.Button
    Public WithEvents btPassword1 As System.Windows.Forms.Button
    Public WithEvents btPassword0 As System.Windows.Forms.Button
    Friend WithEvents chkUser0 As System.Windows.Forms.CheckBox
    Friend WithEvents chkUser1 As System.Windows.Forms.CheckBox
    Friend WithEvents chkUser2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkUser3 As System.Windows.Forms.CheckBox
    Public WithEvents btCancel As System.Windows.Forms.Button
    Friend WithEvents lblUser1 As System.Windows.Forms.Label
    Friend WithEvents lblUser2 As System.Windows.Forms.Label

#End Region
End Class
