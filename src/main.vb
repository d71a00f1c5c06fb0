' Registers file-type associations and per-user settings for a tool executable found in the
' working directory, and shows their current state. On load, the form records the designer's
' checkbox states and checks that the executable exists. It then calls init, which reads the
' stored path and version from the current user's registry, totals the cache files and ticks each
' extension already linked to the script class. The validate button offers to end running
' instances and writes the open command, extension links and settings. It then runs a purge helper
' and calls init again. Checkbox colours carry state between these steps: assocFileType unlinks
' only boxes that checkAssoc painted DarkGreen.
Imports System.Windows
Imports Microsoft.Win32

Public Class main

    ''' <summary>
    ''' Eleven slots, indices 0 to 10, one per extension checkbox, filled in the order main_Load
    ''' lists them.
    ''' </summary>
    Dim AssocList(10) As Integer
    ''' <summary>
    ''' Toggle for the select-all button: False means the next click checks every box.
    ''' </summary>
    Dim assocAll As Boolean = False
    ''' <summary>
    ''' Read once when the form is built. The executable path, the helper path and the path stored
    ''' in the registry all derive from it, so starting the program from another folder changes them
    ''' all.
    ''' </summary>
    Dim currentPath = System.IO.Directory.GetCurrentDirectory
    Dim poseidonPath As String = currentPath
    Dim poseidonExePath As String = poseidonPath + "\poseidon.exe"
    ''' <summary>
    ''' "Undefined" is the sentinel init compares against to colour the labels red when the registry
    ''' holds nothing. AppCurrentPath starts with the same text.
    ''' </summary>
    Dim AppCurrentVersion As String = "Undefined"
    Dim AppCurrentPath As String = AppCurrentVersion

    Const poseidon_URL As String = "http://tools.example"

    ''' <summary>
    ''' Handle to the cache-purge process started during validation.
    ''' </summary>
    Dim purge As Process

    Private Sub btn_about_Click(sender As Object, e As EventArgs)

        ' Hands the constant address to the shell's default handler.
        Process.Start(poseidon_URL)

    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As EventArgs) Handles btn_cancel.Click

        ExitApplication()

    End Sub
    Public Sub ExitApplication()

        ' exit the application (containing trapper) to avoid any writing while starting bi studio. Mainly to avoid configuration change
        Me.Close()

    End Sub

    ''' <summary>
    ''' Rebuilds every status label and checkbox from disk and the registry. It runs at load and
    ''' again after validation, so it must reflect whatever the registry holds at that moment.
    ''' </summary>
    Public Sub init()

        Me.Label6.Text = currentPath
        Dim sizeOfCache As Long = 0
        Dim cachedFile As System.IO.FileInfo

        ' A Nothing default tells a missing key or value apart from a present one. Only when the
        ' value is present is it copied, otherwise AppCurrentPath keeps "Undefined".
        If My.Computer.Registry.GetValue(
           "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
           "path",
            Nothing) IsNot Nothing Then

            AppCurrentPath = My.Computer.Registry.GetValue(
            "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
            "path",
            "")
        End If
        Me.Label5.Text = AppCurrentPath
        ' Red means nothing is stored and green means the stored path equals the running folder.
        ' Any other stored path keeps the default colour.
        If Me.Label5.Text = "Undefined" Then Me.Label5.ForeColor = Drawing.Color.DarkRed
        If currentPath = AppCurrentPath Then Me.Label5.ForeColor = Drawing.Color.DarkGreen

        If My.Computer.Registry.GetValue(
           "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
           "version",
            Nothing) IsNot Nothing Then

            AppCurrentVersion = My.Computer.Registry.GetValue(
            "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
            "version",
            "")
        End If
        Me.Label7.Text = AppCurrentVersion
        If Me.Label7.Text = "Undefined" Then Me.Label7.ForeColor = Drawing.Color.DarkRed
        ' Green only when the stored version equals the version resource built into this program.
        If AppCurrentVersion = My.Resources.str_version Then Me.Label7.ForeColor = Drawing.Color.DarkGreen

        Me.Label8.Text = My.Resources.str_version
        ' cache
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(
            currentPath,
            Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories,
            "*.cache")

            cachedFile = My.Computer.FileSystem.GetFileInfo(foundFile)
            sizeOfCache += cachedFile.Length
        Next
        For Each foundFile As String In My.Computer.FileSystem.GetFiles(
           currentPath,
           Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories,
           "*.pyc")

            cachedFile = My.Computer.FileSystem.GetFileInfo(foundFile)
            sizeOfCache += cachedFile.Length
        Next
        ' The file count walks the whole tree again for each pattern instead of reusing the loops
        ' above.
        Dim countFile As Integer = 0
        countFile += My.Computer.FileSystem.GetFiles(
           currentPath,
           Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories,
           "*.pyc").Count()
        countFile += My.Computer.FileSystem.GetFiles(
           currentPath,
           Microsoft.VisualBasic.FileIO.SearchOption.SearchAllSubDirectories,
           "*.cache").Count()
        ' Divides by 1000, not 1024, and keeps decimals: 2,500,000 bytes in 40 files shows "2500
        ' kb (40 files)", and 1500 bytes shows "1.5 kb".
        Me.Label10.Text = sizeOfCache / 1000 & " kb (" & countFile & " files)"

        ' Each checkbox caption is the extension key name, so its class key decides tick and
        ' colour. assocFileType later trusts these colours.
        checkAssoc(Me.sqm)
        checkAssoc(Me.sqf)
        checkAssoc(Me.sqs)
        checkAssoc(Me.ext)
        checkAssoc(Me.cpp)
        checkAssoc(Me.hpp)
        checkAssoc(Me.h)
        checkAssoc(Me.cfg)
        checkAssoc(Me.xml)
        checkAssoc(Me.rpt)
        checkAssoc(Me.bio2s)

    End Sub
    Public Sub main_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Each CheckState is stored as an Integer (0 unchecked, 1 checked, 2 indeterminate),
        ' captured before init overwrites the boxes.
        AssocList(0) = Me.sqm.CheckState
        AssocList(1) = Me.sqf.CheckState
        AssocList(2) = Me.sqs.CheckState
        AssocList(3) = Me.ext.CheckState
        AssocList(4) = Me.cpp.CheckState
        AssocList(5) = Me.hpp.CheckState
        AssocList(6) = Me.h.CheckState
        AssocList(7) = Me.cfg.CheckState
        AssocList(8) = Me.xml.CheckState
        AssocList(9) = Me.rpt.CheckState
        AssocList(10) = Me.bio2s.CheckState

        ' ensure executable is present
        If IO.File.Exists(poseidonExePath) = False Then
            MessageBox.Show("Cannot proceed, Poseidon exe is missing. " & poseidonExePath, "Critical error", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Me.Close()
        End If


        init()

        Me.stateDisp.Text = "READY TO PROCEED"
        Me.stateDisp.ForeColor = Drawing.Color.DarkRed

    End Sub

    ''' <summary>
    ''' Checks or clears all eleven boxes at once and flips the caption. Only the UI changes; the
    ''' registry is written on validation.
    ''' </summary>
    Private Sub btn_assoc_all_Click(sender As Object, e As EventArgs)
        If assocAll = False Then
            Me.sqm.CheckState = CheckState.Checked
            Me.sqf.CheckState = CheckState.Checked
            Me.sqs.CheckState = CheckState.Checked
            Me.ext.CheckState = CheckState.Checked
            Me.cpp.CheckState = CheckState.Checked
            Me.hpp.CheckState = CheckState.Checked
            Me.h.CheckState = CheckState.Checked
            Me.cfg.CheckState = CheckState.Checked
            Me.xml.CheckState = CheckState.Checked
            Me.rpt.CheckState = CheckState.Checked
            Me.bio2s.CheckState = CheckState.Checked


            Me.btn_assoc_all.Text = "Deselect All"
            assocAll = True

        Else

            ' unlist / click corresponding check
            Me.sqm.CheckState = CheckState.Unchecked
            Me.sqf.CheckState = CheckState.Unchecked
            Me.sqs.CheckState = CheckState.Unchecked
            Me.ext.CheckState = CheckState.Unchecked
            Me.cpp.CheckState = CheckState.Unchecked
            Me.hpp.CheckState = CheckState.Unchecked
            Me.h.CheckState = CheckState.Unchecked
            Me.cfg.CheckState = CheckState.Unchecked
            Me.xml.CheckState = CheckState.Unchecked
            Me.rpt.CheckState = CheckState.Unchecked
            Me.bio2s.CheckState = CheckState.Unchecked

            Me.btn_assoc_all.Text = "Select All"
            assocAll = False

        End If

    End Sub

    ''' <summary>
    ''' fileType has no declared type, so it is late bound and any control with Text, ForeColor and
    ''' CheckState works. "none" comes back when the key exists without a default value. A missing
    ''' key gives Nothing. Both cases fall to the red, unchecked branch.
    ''' </summary>
    Private Sub checkAssoc(ByVal fileType)
        Dim Value = My.Computer.Registry.GetValue(
            "HKEY_CLASSES_ROOT\" + fileType.Text, "", "none")
        If Value = "BIStudio Script" Then
            fileType.ForeColor = System.Drawing.Color.DarkGreen
            fileType.CheckState = CheckState.Checked
        Else
            fileType.ForeColor = System.Drawing.Color.DarkRed
            fileType.CheckState = CheckState.Unchecked
        End If

    End Sub
    ''' <summary>
    ''' DarkGreen, set by checkAssoc, marks an extension that was linked when init last ran; only
    ''' those are unlinked when unchecked.
    ''' </summary>
    Private Sub assocFileType(ByVal fileType)

        ' Shows which extension is being processed.
        Me.stateDisp.Text = "check " + fileType.text()

        If fileType.CheckState = CheckState.Checked Then
            Using extensionKey = My.Computer.Registry.ClassesRoot.CreateSubKey(fileType.Text)
                extensionKey.SetValue("", "BIStudio Script", Microsoft.Win32.RegistryValueKind.String)
            End Using
        ElseIf CType(fileType.ForeColor(), System.Drawing.Color) = System.Drawing.Color.DarkGreen Then
            ' This removes only the default value and keeps the rest of the extension key, such as
            ' its content type; a missing key or value raises no error.
            Using extensionKey = My.Computer.Registry.ClassesRoot.OpenSubKey(fileType.Text, True)
                extensionKey?.DeleteValue("", False)
            End Using
        End If
        ' Each of the eleven calls adds 2, so together they move the bar 22 points.
        ProgressBar1.Value = ProgressBar1.Value + 2
    End Sub


    Private Sub btn_validate_Click(sender As Object, e As EventArgs) Handles btn_validate.Click

        ' Each matching process is asked about on its own. Declining leaves it running, and the
        ' steps below still run.
        Dim proc() As Process = Process.GetProcessesByName("poseidon")

        For Each proce As Process In proc
            Console.Write(proce.ProcessName)

            If MsgBox("Terminate " + proce.ProcessName + "?", MsgBoxStyle.YesNo, "Terminate?") = MsgBoxResult.Yes Then
                proce.Kill()
            End If
        Next
        ' Progress restarts at 10 for this run.
        Me.ProgressBar1.Value = 10

        ' Deletes that class key with all its subkeys when it exists.
        Using armaFile = My.Computer.Registry.ClassesRoot.OpenSubKey("Arma File", True)
            If armaFile IsNot Nothing Then
                My.Computer.Registry.ClassesRoot.DeleteSubKeyTree("Arma File")
            End If
        End Using
        ' The open command must exist before the extensions point to it. With the folder
        ' C:\Program Files\Tools it reads "C:\Program Files\Tools\poseidon.exe" "%l" and a trailing space.
        Using openCommand = My.Computer.Registry.ClassesRoot.CreateSubKey("BIStudio Script\shell\open\command")
            openCommand.SetValue(
            "", """" + poseidonExePath + """ ""%l"" ", Microsoft.Win32.RegistryValueKind.String)
        End Using

        ' Runs after the open command exists. Each extension is linked or unlinked according to
        ' its box, and each call is independent of the others.
        assocFileType(sqf)
        assocFileType(sqm)
        assocFileType(sqs)
        assocFileType(ext)
        assocFileType(cpp)
        assocFileType(hpp)
        assocFileType(h)
        assocFileType(cfg)
        assocFileType(xml)
        assocFileType(rpt)
        assocFileType(bio2s)

        ' Creates the per-user settings key if needed; Close releases the returned handle at once.
        My.Computer.Registry.CurrentUser.CreateSubKey("SOFTWARE\Bohemia Interactive\Poseidon Tools", Microsoft.Win32.RegistryKeyPermissionCheck.Default).Close()
        ' Progress trace: 10, plus 22 from the extensions, plus four steps of 10, gives 72 before
        ' the purge.
        Me.ProgressBar1.Value = Me.ProgressBar1.Value + 10
        ' data version current version
        My.Computer.Registry.SetValue(
            "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
            "version",
            (My.Resources.str_version)
            )
        Me.ProgressBar1.Value = Me.ProgressBar1.Value + 10
        My.Computer.Registry.SetValue(
            "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
            "path",
            (currentPath)
            )
        Me.ProgressBar1.Value = Me.ProgressBar1.Value + 10


        My.Computer.Registry.SetValue(
            "HKEY_CURRENT_USER\SOFTWARE\Bohemia Interactive\Poseidon Tools",
            "gui",
            "poseidon.exe"
            )
        Me.ProgressBar1.Value = Me.ProgressBar1.Value + 10

        ' purge cache, by intending it

        Me.stateDisp.Text = "purge cache"


        ' Runs the restore helper from the working folder with "forced keepSettings". WaitForExit
        ' blocks the form until it finishes.
        Dim cmdPurge As New ProcessStartInfo(currentPath + "\restoreDefault.exe")
        cmdPurge.Arguments = "forced keepSettings"
        cmdPurge.FileName = currentPath + "\restoreDefault.exe"
        purge = Process.Start(cmdPurge)
        purge.WaitForExit()
        If purge.HasExited Then
            Me.stateDisp.Text = "purge done"
        End If

        ' Re-reading the registry just written turns the labels green and resets the checkbox
        ' colours that the next assocFileType run depends on.
        init()

        ' 72 plus 15 gives 87, then the bar is forced to 100 and hidden.
        Me.ProgressBar1.Value = Me.ProgressBar1.Value + 15
        Me.stateDisp.Text = "INSTALLATION DONE OR UPDATED"
        Me.stateDisp.ForeColor = Drawing.Color.DarkGreen
        Me.ProgressBar1.Value = 100
        Me.ProgressBar1.Hide()

        ' The caption reads "Refresh" only after an earlier run in which the user declined to
        ' launch, so this message appears from the second run on.
        If btn_validate.Text = "Refresh" Then
            MsgBox("Job done ;-)", MsgBoxStyle.Information, "Success")
            Me.stateDisp.Text = "REFRESHED"


        End If
        ' Yes starts the executable and closes the form. No relabels the button and moves focus to
        ' cancel.
        Dim returnValue As MsgBoxResult = MsgBox("Do you want to start Poseidon now?", MsgBoxStyle.YesNo, "INSTALLATION DONE OR UPDATED")

        If returnValue = MsgBoxResult.Yes Then
            Process.Start(currentPath + "\" + "poseidon.exe")
            Me.Close()
        Else
            btn_validate.Text = "Refresh"
            btn_cancel.Select()
        End If


    End Sub

    Private Sub btn_help_Click(sender As Object, e As EventArgs) Handles btn_help.Click
        Process.Start("https://community.bistudio.com/wiki/Poseidon_Tools")
    End Sub

    ''' <summary>
    ''' The handler wired to the button. It has the same body as btn_assoc_all_Click, so a change to
    ''' one should be made in both.
    ''' </summary>
    Private Sub btn_assoc_all_Click_1(sender As Object, e As EventArgs) Handles btn_assoc_all.Click
        If assocAll = False Then
            Me.sqm.CheckState = CheckState.Checked
            Me.sqf.CheckState = CheckState.Checked
            Me.sqs.CheckState = CheckState.Checked
            Me.ext.CheckState = CheckState.Checked
            Me.cpp.CheckState = CheckState.Checked
            Me.hpp.CheckState = CheckState.Checked
            Me.h.CheckState = CheckState.Checked
            Me.cfg.CheckState = CheckState.Checked
            Me.xml.CheckState = CheckState.Checked
            Me.rpt.CheckState = CheckState.Checked
            Me.bio2s.CheckState = CheckState.Checked


            Me.btn_assoc_all.Text = "Deselect All"
            assocAll = True

        Else

            ' unlist / click corresponding check
            Me.sqm.CheckState = CheckState.Unchecked
            Me.sqf.CheckState = CheckState.Unchecked
            Me.sqs.CheckState = CheckState.Unchecked
            Me.ext.CheckState = CheckState.Unchecked
            Me.cpp.CheckState = CheckState.Unchecked
            Me.hpp.CheckState = CheckState.Unchecked
            Me.h.CheckState = CheckState.Unchecked
            Me.cfg.CheckState = CheckState.Unchecked
            Me.xml.CheckState = CheckState.Unchecked
            Me.rpt.CheckState = CheckState.Unchecked
            Me.bio2s.CheckState = CheckState.Unchecked

            Me.btn_assoc_all.Text = "Select All"
            assocAll = False

        End If

    End Sub
End Class
