Public Class AboutSolnoRen

    Private Sub AboutSolnoRen_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "About " & My.Application.Info.Title
        labelTitle.Text = My.Application.Info.Title
        labelVersion.Text = "Version " & My.Application.Info.Version.ToString()
        labelCopyright.Text = My.Application.Info.Copyright
        labelDescription.Text = My.Application.Info.Description
    End Sub

    Private Sub buttonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonOK.Click
        Close()
    End Sub
End Class
