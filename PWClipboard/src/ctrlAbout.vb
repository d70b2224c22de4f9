Imports PWUtil5

''' <summary>
''' The about view of the clipboard add-in: product, add-in name, version and copyright; OK closes it.
''' </summary>
Public Class ctrlAbout
    Inherits ctrlPWBase

    Private lblTitle As New Label With {.Location = New Point(12, 12), .Size = New Size(316, 18), .Tag = "NOLANG"}
    Private lblVersion As New Label With {.Location = New Point(12, 40), .Size = New Size(316, 18), .Tag = "NOLANG"}
    Private lblCopyright As New Label With {.Location = New Point(12, 64), .Size = New Size(316, 18), .Tag = "NOLANG"}
    Private WithEvents btOK As New Button With {.Text = "&OK", .Location = New Point(248, 96), .Size = New Size(80, 22)}

    Public Sub New()
        MyBase.New()
        ' The labels stay empty here and get their text only in OnInitialized, once Source is
        ' available.
        Controls.AddRange(New Control() {lblTitle, lblVersion, lblCopyright, btOK})
        Size = New Size(340, 128)
    End Sub

    Protected Overrides Function OnInitialized() As Boolean
        ' Source must be a clsAddin: any other type makes CType throw, and Nothing fails at
        ' addin.Name.
        Dim addin As clsAddin = CType(Source, clsAddin)
        lblTitle.Text = PWVersion.CPRODUCT & " - " & addin.Name
        lblVersion.Text = "Version " & PWVersion.CVERSION
        lblCopyright.Text = PWVersion.CCOPYRIGHT
        ' The window caption comes from the add-in's language table, looked up under this
        ' control's type name.
        Wnd.BeginSetCaption(clsGuid.GetGuid(False), addin.MainLanguage.GetString(TypeName(Me), TypeName(Me), "Info"), Nothing, Nothing)
        Return True
    End Function

    Private Sub btOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btOK.Click
        ' OK closes the hosting window, passing a fresh GUID and no callbacks.
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

End Class
