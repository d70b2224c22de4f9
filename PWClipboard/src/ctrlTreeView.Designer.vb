Partial Class ctrlTreeView
    Inherits System.Windows.Forms.TreeView

    ' This class inherits from System.ComponentModel.Component,
    ' which lets you use this class inside the Windows Forms
    ' Designers component tray.
    Private components As System.ComponentModel.IContainer

    ' Components inside the component tray that require Dispose get
    ' disposed here.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' Required by the Windows.Forms Class Composition Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
