' Stand-in for restoreDefault.exe, the tools folder's cache purge, which the installer runs with
' "forced keepSettings" in the tools folder: it deletes the *.cache and *.pyc files below the
' current directory and leaves everything else.
Module restoreDefault

    Sub Main()
        For Each pattern As String In {"*.cache", "*.pyc"}
            For Each cached As String In System.IO.Directory.GetFiles(System.IO.Directory.GetCurrentDirectory, pattern, System.IO.SearchOption.AllDirectories)
                System.IO.File.Delete(cached)
            Next
        Next
    End Sub
End Module
