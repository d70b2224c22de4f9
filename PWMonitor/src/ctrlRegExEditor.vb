''' <summary>
''' A Windows Forms user control for editing a regular-expression pattern. It wraps a text box and a
''' button that opens a context menu of pattern tokens. Picking a menu item inserts its token at the
''' caret or wraps the current selection, then returns focus to the text box. Text reads and writes
''' the text box directly. Valid turns the box red when set to False, and any later text change
''' resets it to True. SetLanguage sets the menu captions, passing each item's key along with a
''' default caption.
''' </summary>
Public Class ctrlRegExEditor
    Inherits System.Windows.Forms.UserControl
    ''' <summary>
    ''' Starts True so the flag agrees with the text box's normal window background.
    ''' </summary>
    Dim m_bValid As Boolean = True
    
    Public Sub SetLanguage(ByVal mlanguage As PWUtil5.clsLanguage)
        ' The class name from TypeName(Me) is the lookup section, so a derived control would look
        ' up its captions under its own name.
        Dim containername As String = TypeName(Me)
        mnRegExAnySingleChar.Text = mlanguage.GetString(containername, "mnRegExAnySingleChar", ".  Ein beliebiges einzelnes Zeichen")
        mnRegExZeroOrMore.Text = mlanguage.GetString(containername, "mnRegExZeroOrMore", "*  Grösser oder gleich Null")
        mnRegExOneOrMore.Text = mlanguage.GetString(containername, "mnRegExOneOrMore", "+  Grösser oder gleich Eins")
        mnRegExLineBegin.Text = mlanguage.GetString(containername, "mnRegExLineBegin", "^  Zeilenanfang")
        mnRegExLineEnd.Text = mlanguage.GetString(containername, "mnRegExLineEnd", "$  Zeilenende")
        mnRegExWordBegin.Text = mlanguage.GetString(containername, "mnRegExWordBegin", "<  Wortanfang")
        mnRegExWordEnd.Text = mlanguage.GetString(containername, "mnRegExWordEnd", ">  Wortende")
        ' VB strings have no escape sequences, so "\n" here is the two literal characters
        ' backslash and n, the same token the menu inserts.
        mnRegExLineBreak.Text = mlanguage.GetString(containername, "mnRegExLineBreak", "\n" & "  Zeilenumbruch")
        mnRegExAnyCharInSet.Text = mlanguage.GetString(containername, "mnRegExAnyCharInSet", "[ ]  Ein beliebiges Zeichen im Zeichensatz")
        mnRegExAnyCharNotInSet.Text = mlanguage.GetString(containername, "mnRegExAnyCharNotInSet", "[^ ]  Ein beliebiges Zeichen, das nicht im Zeichensatz ist")
        mnRegExOr.Text = mlanguage.GetString(containername, "mnRegExOr", "|  Oder")
        mnRegExEscapeSpecChar.Text = mlanguage.GetString(containername, "mnRegExEscapeSpecChar", "\  Escape-Sonderzeichen")
        mnRegExTagExpr.Text = mlanguage.GetString(containername, "mnRegExTagExpr", "{ }  Tagausdruck")
        mnRegExCIdentifier.Text = mlanguage.GetString(containername, "mnRegExCIdentifier", ":i  C/C++-Bezeichner")
        mnRegExQuotStr.Text = mlanguage.GetString(containername, "mnRegExQuotStr", ":q  Zeichenfolge mit Anführungszeichen")
        mnRegExSpaceTab.Text = mlanguage.GetString(containername, "mnRegExSpaceTab", ":b  Leerstelle oder Tabstopp")
        mnRegExInteger.Text = mlanguage.GetString(containername, "mnRegExInteger", ":z  Ganze Zahl")
    End Sub
    ''' <summary>
    ''' Overrides Text so that callers get and set the pattern text rather than the UserControl's
    ''' own caption.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            Text = txtRegEx.Text
        End Get
        Set(ByVal Value As String)
            ' Assigning a different value raises txtRegEx.TextChanged, which sets Valid back to
            ' True, so set Text before marking the pattern invalid.
            txtRegEx.Text = Value
        End Set
    End Property
    Public Property Valid() As Boolean
        Get
            Valid = m_bValid
        End Get
        Set(ByVal Value As Boolean)
            m_bValid = Value
            If m_bValid Then
                txtRegEx.BackColor = SystemColors.Window
            Else
                txtRegEx.BackColor = Color.Red
            End If
        End Set
    End Property
    Private Sub btRegEx_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btRegEx.Click
        ' Opens the menu at the button's right edge, level with its top.
        RegExContextMenu.Show(btRegEx, New Drawing.Point(btRegEx.Width, 0))
    End Sub
    Private Sub mnRegEx_Click( _
      ByVal sender As System.Object, _
      ByVal e As System.EventArgs) _
      Handles _
        mnRegExSpaceTab.Click, _
        mnRegExQuotStr.Click, _
        mnRegExInteger.Click, _
        mnRegExCIdentifier.Click, _
        mnRegExTagExpr.Click, _
        mnRegExEscapeSpecChar.Click, _
        mnRegExOr.Click, _
        mnRegExAnyCharNotInSet.Click, _
        mnRegExZeroOrMore.Click, _
        mnRegExOneOrMore.Click, _
        mnRegExLineBegin.Click, _
        mnRegExLineEnd.Click, _
        mnRegExWordBegin.Click, _
        mnRegExWordEnd.Click, _
        mnRegExLineBreak.Click, _
        mnRegExAnySingleChar.Click, _
        mnRegExAnyCharInSet.Click
        Dim i As Integer
        ' Saves the selection length before any insertion changes it. Later steps use it to find
        ' the end of the original selection.
        i = txtRegEx.SelectionLength
        If sender Is mnRegExAnySingleChar Then
            txtRegEx.SelectedText = "."
        ElseIf sender Is mnRegExZeroOrMore Then
            ' Wraps a selection in parentheses so the quantifier covers all of it. With "abc" and
            ' "bc" selected (start 1, length 2), "(" makes "a(bc" with the caret at 2. The caret
            ' then moves to 4 and ")" gives "a(bc)", and "*" gives "a(bc)*". With no selection,
            ' only "*" is inserted at the caret.
            If i > 0 Then
                txtRegEx.Select(txtRegEx.SelectionStart, 0)
                txtRegEx.SelectedText = "("
                txtRegEx.Select(txtRegEx.SelectionStart + i, 0)
                txtRegEx.SelectedText = ")"
            End If
            txtRegEx.SelectedText = "*"
        ElseIf sender Is mnRegExOneOrMore Then
            If i > 0 Then
                txtRegEx.Select(txtRegEx.SelectionStart, 0)
                txtRegEx.SelectedText = "("
                txtRegEx.Select(txtRegEx.SelectionStart + i, 0)
                txtRegEx.SelectedText = ")"
            End If
            txtRegEx.SelectedText = "+"
        ElseIf sender Is mnRegExLineBegin Then
            txtRegEx.SelectedText = "^"
        ElseIf sender Is mnRegExLineEnd Then
            txtRegEx.SelectedText = "$"
        ElseIf sender Is mnRegExWordBegin Then
            txtRegEx.SelectedText = "<"
        ElseIf sender Is mnRegExWordEnd Then
            txtRegEx.SelectedText = ">"
        ElseIf sender Is mnRegExLineBreak Then
            txtRegEx.SelectedText = "\n"
        ElseIf sender Is mnRegExAnyCharInSet Then
            ' Surrounds the selection with brackets and puts the caret after "[". With "bc"
            ' selected in "abc", the text becomes "a[bc]" with the caret at 5, and 5-2-1 puts it
            ' at 2. With no selection, the caret lands between "[" and "]".
            txtRegEx.Select(txtRegEx.SelectionStart, 0)
            txtRegEx.SelectedText = "["
            txtRegEx.Select(txtRegEx.SelectionStart + i, 0)
            txtRegEx.SelectedText = "]"
            txtRegEx.Select(txtRegEx.SelectionStart - i - 1, 0)
        ElseIf sender Is mnRegExAnyCharNotInSet Then
            txtRegEx.Select(txtRegEx.SelectionStart, 0)
            txtRegEx.SelectedText = "[^"
            txtRegEx.Select(txtRegEx.SelectionStart + i, 0)
            txtRegEx.SelectedText = "]"
            ' Here the caret goes to just before "]", at the end of the set's contents. For
            ' "a[^bc]" that is position 5.
            txtRegEx.Select(txtRegEx.SelectionStart - 1, 0)
        ElseIf sender Is mnRegExOr Then
            txtRegEx.SelectedText = "|"
        ElseIf sender Is mnRegExEscapeSpecChar Then
            txtRegEx.SelectedText = "\"
        ElseIf sender Is mnRegExTagExpr Then
            txtRegEx.Select(txtRegEx.SelectionStart, 0)
            txtRegEx.SelectedText = "{"
            txtRegEx.Select(txtRegEx.SelectionStart + i, 0)
            txtRegEx.SelectedText = "}"
            txtRegEx.Select(txtRegEx.SelectionStart - i - 1, 0)
        ElseIf sender Is mnRegExCIdentifier Then
            txtRegEx.SelectedText = ":i"
        ElseIf sender Is mnRegExQuotStr Then
            txtRegEx.SelectedText = ":q"
        ElseIf sender Is mnRegExSpaceTab Then
            txtRegEx.SelectedText = ":b"
        ElseIf sender Is mnRegExInteger Then
            txtRegEx.SelectedText = ":z"
        End If
        'Move insertion point to end of inserted text
        txtRegEx.Select(txtRegEx.SelectionStart + txtRegEx.SelectionLength, 0)
        txtRegEx.Focus()

    End Sub

    Private Sub txtRegEx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRegEx.TextChanged
        ' Every edit clears the invalid marking, including menu insertions and assignments through
        ' Text.
        Valid = True
    End Sub
End Class
