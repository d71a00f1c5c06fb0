' Plain stand-in for poseidon.exe, the editor that the installer links file types to and offers
' to start: a window that stays until it is closed or killed, showing the file it was given.
Module poseidon

    Sub Main(args As String())
        Dim file As String = String.Join(" ", args)
        Dim window As New System.Windows.Forms.Form With {.Text = "poseidon " & file}
        window.Controls.Add(New System.Windows.Forms.Label With {.Text = file, .AutoSize = True})
        System.Windows.Forms.Application.Run(window)
    End Sub
End Module
