''' <summary>The program's name and version.</summary>
Public Class FrmAbout

    ''' <summary>
    ''' Name and version come from the assembly attributes; Version.ToString gives all four parts,
    ''' such as 1.0.0.0.
    ''' </summary>
    Private Sub FrmAbout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        LblName.Text = My.Application.Info.ProductName
        LblVersion.Text = "Version " & My.Application.Info.Version.ToString
    End Sub

    Private Sub ButOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButOK.Click
        Me.Close()
    End Sub

End Class
