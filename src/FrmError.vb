''' <summary>Shows an error that nothing else caught: its message and stack trace.</summary>
Public Class FrmError

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click
        Me.Close()
    End Sub

End Class
