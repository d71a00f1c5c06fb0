Namespace My

    Partial Friend Class MyApplication

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Poseidon_Tools_install.main
        End Sub
    End Class
End Namespace
