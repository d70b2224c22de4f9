Imports PWUtil5

''' <summary>
''' Progress dialog of clsProgressAction ("######PROGRESSDIALOG#######"). It registers itself with
''' its source; Cancel sets UserCancel and closes the window.
''' </summary>
Public Class ctrlProgress
    Inherits ctrlPWBase

    Friend WithEvents lblState As System.Windows.Forms.Label
    Friend WithEvents pbProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents btCancel As System.Windows.Forms.Button

    ''' <summary>
    ''' Only the Cancel button sets this flag, and nothing in this class resets it.
    ''' </summary>
    Private m_UserCancel As Boolean = False

    Public Sub New()
        MyBase.New()
        lblState = New System.Windows.Forms.Label
        pbProgress = New System.Windows.Forms.ProgressBar
        btCancel = New System.Windows.Forms.Button
        lblState.SetBounds(12, 12, 336, 20)
        pbProgress.SetBounds(12, 36, 336, 20)
        btCancel.SetBounds(264, 66, 84, 24)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {lblState, pbProgress, btCancel})
        Me.Size = New System.Drawing.Size(360, 102)
    End Sub

    Public ReadOnly Property UserCancel As Boolean
        Get
            Return m_UserCancel
        End Get
    End Property

    ''' <summary>
    ''' Shows percent (0..100) and text; returns False once the user has cancelled.
    ''' </summary>
    Public Function OnProgress(ByVal percent As Double, ByVal text As String) As Boolean
        ' Out-of-range input is clamped to the bar's 0..100 range: 150 shows 100, -5 shows 0, and
        ' 42.6 rounds to 43.
        pbProgress.Value = CInt(Math.Max(0, Math.Min(100, percent)))
        lblState.Text = text
        Return Not m_UserCancel
    End Function

    Protected Overrides Function OnInitialized() As Boolean
        If Not MyBase.OnInitialized() Then Return False
        btCancel.Text = MainLanguage.GetString(TypeName(Me), "btCancel", "Abbrechen")
        ' The control registers itself with the progress action only after the base init and the
        ' button text are done. Source must be a clsProgressAction, otherwise CType throws.
        CType(Source, clsProgressAction).OnProgressControlInitialised(Me)
        Return True
    End Function

    Private Sub btCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btCancel.Click
        ' The flag is set before the unload starts, so a later OnProgress call returns False even
        ' while the window is still closing.
        m_UserCancel = True
        Wnd.BeginUnload(clsGuid.GetGuid(False), Nothing, Nothing)
    End Sub

End Class
