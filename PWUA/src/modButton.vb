''' <summary>
''' Looks up a control by name and optional index through clsControl.GetControl and returns it as a
''' Button, or Nothing if the lookup or cast throws.
''' </summary>
Friend Module modButton
    Public Function GetButtonObj(ByRef ctrls As System.Windows.Forms.Control.ControlCollection, ByVal name As String, Optional ByVal index As Long = -1) As System.Windows.Forms.Button

        Try
            GetButtonObj = CType(PWUtil5.clsControl.GetControl(ctrls, name, index), System.Windows.Forms.Button)
        Catch
            GetButtonObj = Nothing
            Exit Function
        End Try

    End Function
End Module 
