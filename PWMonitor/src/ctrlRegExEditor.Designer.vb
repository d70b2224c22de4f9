<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ctrlRegExEditor
    Inherits System.Windows.Forms.UserControl

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ctrlRegExEditor))
        Me.btRegEx = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.txtRegEx = New System.Windows.Forms.TextBox
        Me.RegExContextMenu = New System.Windows.Forms.ContextMenu
        Me.mnRegExAnySingleChar = New System.Windows.Forms.MenuItem
        Me.mnRegExZeroOrMore = New System.Windows.Forms.MenuItem
        Me.mnRegExOneOrMore = New System.Windows.Forms.MenuItem
        Me.mnRegExSep1 = New System.Windows.Forms.MenuItem
        Me.mnRegExLineBegin = New System.Windows.Forms.MenuItem
        Me.mnRegExLineEnd = New System.Windows.Forms.MenuItem
        Me.mnRegExWordBegin = New System.Windows.Forms.MenuItem
        Me.mnRegExWordEnd = New System.Windows.Forms.MenuItem
        Me.mnRegExLineBreak = New System.Windows.Forms.MenuItem
        Me.mnRegExSep2 = New System.Windows.Forms.MenuItem
        Me.mnRegExAnyCharInSet = New System.Windows.Forms.MenuItem
        Me.mnRegExAnyCharNotInSet = New System.Windows.Forms.MenuItem
        Me.mnRegExOr = New System.Windows.Forms.MenuItem
        Me.mnRegExEscapeSpecChar = New System.Windows.Forms.MenuItem
        Me.mnRegExTagExpr = New System.Windows.Forms.MenuItem
        Me.mnRegExSep3 = New System.Windows.Forms.MenuItem
        Me.mnRegExCIdentifier = New System.Windows.Forms.MenuItem
        Me.mnRegExQuotStr = New System.Windows.Forms.MenuItem
        Me.mnRegExSpaceTab = New System.Windows.Forms.MenuItem
        Me.mnRegExInteger = New System.Windows.Forms.MenuItem
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btRegEx
        '
        Me.btRegEx.Dock = System.Windows.Forms.DockStyle.Right
        Me.btRegEx.Image = CType(resources.GetObject("btRegEx.Image"), System.Drawing.Image)
        Me.btRegEx.Location = New System.Drawing.Point(179, 0)
        Me.btRegEx.Name = "btRegEx"
        Me.btRegEx.Size = New System.Drawing.Size(21, 21)
        Me.btRegEx.TabIndex = 9
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.txtRegEx)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(179, 21)
        Me.Panel1.TabIndex = 10
        '
        'txtRegEx
        '
        Me.txtRegEx.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtRegEx.Location = New System.Drawing.Point(0, 0)
        Me.txtRegEx.Name = "txtRegEx"
        Me.txtRegEx.Size = New System.Drawing.Size(179, 20)
        Me.txtRegEx.TabIndex = 9
        '
        'RegExContextMenu
        '
        Me.RegExContextMenu.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnRegExAnySingleChar, Me.mnRegExZeroOrMore, Me.mnRegExOneOrMore, Me.mnRegExSep1, Me.mnRegExLineBegin, Me.mnRegExLineEnd, Me.mnRegExWordBegin, Me.mnRegExWordEnd, Me.mnRegExLineBreak, Me.mnRegExSep2, Me.mnRegExAnyCharInSet, Me.mnRegExAnyCharNotInSet, Me.mnRegExOr, Me.mnRegExEscapeSpecChar, Me.mnRegExTagExpr, Me.mnRegExSep3, Me.mnRegExCIdentifier, Me.mnRegExQuotStr, Me.mnRegExSpaceTab, Me.mnRegExInteger})
        '
        'mnRegExAnySingleChar
        '
        Me.mnRegExAnySingleChar.Index = 0
        Me.mnRegExAnySingleChar.Text = ".  Ein beliebiges einzelnes Zeichen"
        '
        'mnRegExZeroOrMore
        '
        Me.mnRegExZeroOrMore.Index = 1
        Me.mnRegExZeroOrMore.Text = "*  Grösser oder gleich Null"
        '
        'mnRegExOneOrMore
        '
        Me.mnRegExOneOrMore.Index = 2
        Me.mnRegExOneOrMore.Text = "+  Grösser oder gleich Eins"
        '
        'mnRegExSep1
        '
        Me.mnRegExSep1.Index = 3
        Me.mnRegExSep1.Text = "-"
        '
        'mnRegExLineBegin
        '
        Me.mnRegExLineBegin.Index = 4
        Me.mnRegExLineBegin.Text = "^  Zeilenanfang"
        '
        'mnRegExLineEnd
        '
        Me.mnRegExLineEnd.Index = 5
        Me.mnRegExLineEnd.Text = "$  Zeilenende"
        '
        'mnRegExWordBegin
        '
        Me.mnRegExWordBegin.Index = 6
        Me.mnRegExWordBegin.Text = "<  Wortanfang"
        '
        'mnRegExWordEnd
        '
        Me.mnRegExWordEnd.Index = 7
        Me.mnRegExWordEnd.Text = ">  Wortende"
        '
        'mnRegExLineBreak
        '
        Me.mnRegExLineBreak.Index = 8
        Me.mnRegExLineBreak.Text = "\n  Zeilenumbruch"
        '
        'mnRegExSep2
        '
        Me.mnRegExSep2.Index = 9
        Me.mnRegExSep2.Text = "-"
        '
        'mnRegExAnyCharInSet
        '
        Me.mnRegExAnyCharInSet.Index = 10
        Me.mnRegExAnyCharInSet.Text = "[ ]  Ein beliebiges Zeichen im Zeichensatz"
        '
        'mnRegExAnyCharNotInSet
        '
        Me.mnRegExAnyCharNotInSet.Index = 11
        Me.mnRegExAnyCharNotInSet.Text = "[^ ]  Ein beliebiges Zeichen, das nicht im Zeichensatz ist"
        '
        'mnRegExOr
        '
        Me.mnRegExOr.Index = 12
        Me.mnRegExOr.Text = "|  Oder"
        '
        'mnRegExEscapeSpecChar
        '
        Me.mnRegExEscapeSpecChar.Index = 13
        Me.mnRegExEscapeSpecChar.Text = "\  Escape-Sonderzeichen"
        '
        'mnRegExTagExpr
        '
        Me.mnRegExTagExpr.Index = 14
        Me.mnRegExTagExpr.Text = "{ }  Tagausdruck"
        '
        'mnRegExSep3
        '
        Me.mnRegExSep3.Index = 15
        Me.mnRegExSep3.Text = "-"
        '
        'mnRegExCIdentifier
        '
        Me.mnRegExCIdentifier.Index = 16
        Me.mnRegExCIdentifier.Text = ":i  C/C++-Bezeichner"
        '
        'mnRegExQuotStr
        '
        Me.mnRegExQuotStr.Index = 17
        Me.mnRegExQuotStr.Text = ":q  Zeichenfolge mit Anführungszeichen"
        '
        'mnRegExSpaceTab
        '
        Me.mnRegExSpaceTab.Index = 18
        Me.mnRegExSpaceTab.Text = ":b  Leerstelle oder Tabstopp"
        '
        'mnRegExInteger
        '
        Me.mnRegExInteger.Index = 19
        Me.mnRegExInteger.Text = ":z  Ganze Zahl"
        '
        'ctrlRegExEditor
        '
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.btRegEx)
        Me.Name = "ctrlRegExEditor"
        Me.Size = New System.Drawing.Size(200, 21)
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btRegEx As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents txtRegEx As System.Windows.Forms.TextBox
    Friend WithEvents RegExContextMenu As System.Windows.Forms.ContextMenu
    Friend WithEvents mnRegExAnySingleChar As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExZeroOrMore As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExOneOrMore As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExLineBegin As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExLineEnd As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExWordBegin As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExWordEnd As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExLineBreak As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExAnyCharInSet As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExAnyCharNotInSet As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExOr As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExEscapeSpecChar As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExTagExpr As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExSep3 As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExCIdentifier As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExQuotStr As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExSpaceTab As System.Windows.Forms.MenuItem
    Friend WithEvents mnRegExInteger As System.Windows.Forms.MenuItem

End Class
