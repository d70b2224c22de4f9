Partial Public Class ctrlClipboard

    'Control überschreibt den Löschvorgang zum bereinigen der Komponentenliste.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            m_Disposed = True
            m_Language = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form Designer verlangt.
    Private components As System.ComponentModel.IContainer

    'ACHTUNG: Die folgende Prozedur ist für den Windows Form Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    Friend WithEvents imgTree As System.Windows.Forms.ImageList
    Friend WithEvents btPaste As PWUtil5.ButtonLibrary.CommandButton
    Friend WithEvents treeProject As ctrlTreeView
    Friend WithEvents picButtons As PWUtil5.ButtonLibrary.ButtonBar
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlClipboard))
        Me.imgTree = New System.Windows.Forms.ImageList(Me.components)
        Me.btPaste = New PWUtil5.ButtonLibrary.CommandButton
        Me.treeProject = New PWClipboard.ctrlTreeView
        Me.picButtons = New PWUtil5.ButtonLibrary.ButtonBar
        Me.picButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgTree
        '
        Me.imgTree.ImageStream = CType(resources.GetObject("imgTree.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgTree.TransparentColor = System.Drawing.Color.Transparent
        Me.imgTree.Images.SetKeyName(0, "")
        Me.imgTree.Images.SetKeyName(1, "")
        Me.imgTree.Images.SetKeyName(2, "")
        Me.imgTree.Images.SetKeyName(3, "")
        Me.imgTree.Images.SetKeyName(4, "")
        Me.imgTree.Images.SetKeyName(5, "")
        '
        'btPaste
        '
        Me.btPaste.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btPaste.Enabled = False
        Me.btPaste.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.btPaste.Location = New System.Drawing.Point(308, 6)
        Me.btPaste.Name = "btPaste"
        Me.btPaste.Size = New System.Drawing.Size(80, 22)
        Me.btPaste.TabIndex = 0
        Me.btPaste.Text = "&Einfügen"
        '
        'treeProject
        '
        Me.treeProject.AllowDrop = True
        Me.treeProject.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.treeProject.HideSelection = False
        Me.treeProject.ImageIndex = 0
        Me.treeProject.ImageList = Me.imgTree
        Me.treeProject.Location = New System.Drawing.Point(0, 0)
        Me.treeProject.Name = "treeProject"
        Me.treeProject.SelectedImageIndex = 0
        Me.treeProject.Size = New System.Drawing.Size(396, 352)
        Me.treeProject.TabIndex = 0
        '
        'picButtons
        '
        Me.picButtons.Controls.Add(Me.btPaste)
        Me.picButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.picButtons.Location = New System.Drawing.Point(0, 347)
        Me.picButtons.Name = "picButtons"
        Me.picButtons.Size = New System.Drawing.Size(394, 33)
        Me.picButtons.TabIndex = 2
        Me.picButtons.UseMaxLeftOffset = False
        '
        'ctrlClipboard
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.picButtons)
        Me.Controls.Add(Me.treeProject)
        Me.Name = "ctrlClipboard"
        Me.Size = New System.Drawing.Size(394, 380)
        Me.picButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
