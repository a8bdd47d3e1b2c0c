Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.ipchange.mainfrm
        End Sub

    End Class

End Namespace
