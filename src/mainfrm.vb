''' <summary>
''' Runs rip() as the form loads and changeip() on each Command1 click.
''' </summary>
Public Class mainfrm

    Private Sub mainfrm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        rip()
    End Sub

    Private Sub Command1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Command1.Click
        changeip()
    End Sub

End Class
