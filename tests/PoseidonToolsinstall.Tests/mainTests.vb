' Each test runs the form as the program does, in a new tools folder that is the current
' directory, and answers its message boxes as a user would.
Public Class mainTests
    Implements IDisposable

    ''' <summary>
    ''' The tests clear this per-user key before and after each test, so each test starts with no
    ''' stored path or version.
    ''' </summary>
    Const appKey As String = "SOFTWARE\Bohemia Interactive\Poseidon Tools"
    Const linked As String = "BIStudio Script"
    Shared ReadOnly version As String = Poseidon_Tools_install.My.Resources.str_version
    ''' <summary>
    ''' ClearRegistry deletes the class key of each of these extensions, the linked class and "Arma
    ''' File", so each test begins with no associations.
    ''' </summary>
    Shared ReadOnly extensions As String() = {".sqm", ".sqf", ".sqs", ".ext", ".cpp", ".hpp", ".h", ".cfg", ".xml", ".rpt", ".bio2s"}

    ''' <summary>
    ''' This is read when the instance is built, before the constructor moves into the tools folder,
    ''' so Dispose can step back out before deleting that folder.
    ''' </summary>
    ReadOnly startDir As String = Directory.GetCurrentDirectory
    ''' <summary>
    ''' The random name keeps each test's folder apart. The space in the name means the command line
    ''' written on install must quote the path.
    ''' </summary>
    ReadOnly tools As String = Path.Combine(Path.GetTempPath, "tools " & Path.GetRandomFileName)
    ''' <summary>
    ''' These are box captions the timer answers with something other than OK. Any caption not
    ''' listed here gets OK.
    ''' </summary>
    ReadOnly answers As New Dictionary(Of String, DialogResult) From {
        {"Terminate?", DialogResult.Yes}, {"INSTALLATION DONE OR UPDATED", DialogResult.No}}
    ''' <summary>
    ''' Every caption the timer answers is added here, so tests can assert which boxes appeared.
    ''' </summary>
    ReadOnly boxes As New List(Of String)
    ''' <summary>
    ''' The timer ticks through the message loop, including the loop of a modal box, so a box shown
    ''' during Start or a click is answered while the test waits on that call.
    ''' </summary>
    WithEvents answerer As New Timer With {.Interval = 100}

    ''' <summary>
    ''' xUnit builds one instance per test, so this is per-test setup and Dispose is teardown. The
    ''' stubs are copied before the form ever runs.
    ''' </summary>
    Public Sub New()
        ClearRegistry()
        Directory.CreateDirectory(tools)
        For Each exe In {"poseidon.exe", "restoreDefault.exe"}
            ' The executables are copied from the test output folder, so a test can delete
            ' poseidon.exe without affecting any other test.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), Path.Combine(tools, exe))
        Next
        Directory.SetCurrentDirectory(tools)
        answerer.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped first so it stops answering forms before teardown begins.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Dispose()
        Directory.SetCurrentDirectory(startDir)
        Directory.Delete(tools, True)
        ClearRegistry()
    End Sub

    Private Shared Sub ClearRegistry()
        ' Passing False makes a missing key a no-op rather than an error.
        Registry.CurrentUser.DeleteSubKeyTree(appKey, False)
        For Each key In extensions.Concat({linked, "Arma File"})
            Registry.ClassesRoot.DeleteSubKeyTree(key, False)
        Next
    End Sub

    ' Answers each box other than the main form, and notes its caption.
    Private Sub answerer_Tick(sender As Object, e As EventArgs) Handles answerer.Tick
        ' ToList takes a snapshot because closing a box removes it from OpenForms while the loop
        ' is running.
        For Each box As Form In Application.OpenForms.Cast(Of Form).ToList()
            ' The main form is never answered, so only boxes close.
            If Not TypeOf box Is main Then
                boxes.Add(box.Text)
                box.DialogResult = If(answers.ContainsKey(box.Text), answers(box.Text), DialogResult.OK)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Show returns at once, so the test can inspect the form and click its buttons while it stays
    ''' open.
    ''' </summary>
    Private Function Start() As main
        Dim form As New main
        form.Show()
        Return form
    End Function

    Private Sub WriteFile(name As String, length As Long)
        ' This creates the parent folders first, so names like "sub/b.pyc" work.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(tools, name)))
        Using stream = File.Create(Path.Combine(tools, name))
            ' SetLength gives the file its size without writing any data, which keeps the 3 GB
            ' case cheap.
            stream.SetLength(length)
        End Using
    End Sub

    Private Shared Function ClassValue(key As String) As Object
        ' The empty value name reads a key's default value. A missing key or value yields Nothing,
        ' which Assert.Null relies on.
        Return Registry.GetValue("HKEY_CLASSES_ROOT\" & key, "", Nothing)
    End Function

    <Fact>
    Public Sub Start_ShowsRegistryStateAndCache()
        Dim app = Registry.CurrentUser.CreateSubKey(appKey)
        app.SetValue("path", tools)
        app.SetValue("version", version)
        Registry.ClassesRoot.CreateSubKey(".sqf").SetValue("", linked)
        Registry.ClassesRoot.CreateSubKey(".cpp").SetValue("", "cppfile")
        WriteFile("a.cache", 1536)
        WriteFile("sub/b.pyc", 500)

        Using form = Start()
            Assert.Equal(tools, form.Label5.Text)
            Assert.Equal(Drawing.Color.DarkGreen, form.Label5.ForeColor)
            Assert.Equal(version, form.Label7.Text)
            Assert.Equal(Drawing.Color.DarkGreen, form.Label7.ForeColor)
            ' 1536 + 500 = 2036 bytes, shown as 2036 / 1000 = 2.036 kb. b.pyc sits in a subfolder,
            ' so both the size and the count must include subfolders.
            Assert.Equal((2.036).ToString() & " kb (2 files)", form.Label10.Text)
            ' .sqf points to the linked class and so shows checked and green. .cpp points
            ' elsewhere and so shows unchecked and red.
            Assert.Equal({True, Drawing.Color.DarkGreen}, {form.sqf.Checked, form.sqf.ForeColor})
            Assert.Equal({False, Drawing.Color.DarkRed}, {form.cpp.Checked, form.cpp.ForeColor})
            Assert.Equal("READY TO PROCEED", form.stateDisp.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Start_UndefinedRegistryAndCacheOver2GB()
        ' 3 × 1024³ = 3221225472 bytes, which is beyond Int32, so the total must be summed in 64
        ' bits. 3221225472 / 1000 gives the 3221225.472 expected below.
        WriteFile("big.cache", 3L * 1024 * 1024 * 1024)

        Using form = Start()
            Assert.Equal({"Undefined", "Undefined"}, {form.Label5.Text, form.Label7.Text})
            Assert.Equal(Drawing.Color.DarkRed, form.Label5.ForeColor)
            Assert.Equal(Drawing.Color.DarkRed, form.Label7.ForeColor)
            Assert.Equal((3221225.472).ToString() & " kb (1 files)", form.Label10.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithoutPoseidonExeShowsErrorAndCloses()
        File.Delete(Path.Combine(tools, "poseidon.exe"))

        Using form = Start()
            ' With the editor missing, a "Critical error" box must appear and the form must end up
            ' hidden.
            Assert.Contains("Critical error", boxes)
            Assert.False(form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub SelectAll_TogglesEveryCheckAndItsText()
        Using form = Start()
            ' OfType is lazy, so each All call rereads the current check states.
            Dim checks = form.GroupBox1.Controls.OfType(Of CheckBox)()
            form.btn_assoc_all.PerformClick()
            Assert.True(checks.All(Function(c) c.Checked))
            Assert.Equal("Deselect All", form.btn_assoc_all.Text)
            form.btn_assoc_all.PerformClick()
            Assert.True(checks.All(Function(c) Not c.Checked))
            Assert.Equal("Select All", form.btn_assoc_all.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Install_LinksWritesPurgesAndRefreshes()
        Registry.ClassesRoot.CreateSubKey("Arma File")
        WriteFile("a.cache", 1536)
        WriteFile("sub/b.pyc", 500)

        Using form = Start()
            form.sqm.Checked = True
            form.btn_validate.PerformClick()

            Assert.Equal(linked, ClassValue(".sqm"))
            Assert.Null(Registry.ClassesRoot.OpenSubKey("Arma File"))
            ' The expected command is the quoted exe path, then a quoted %l, then a trailing
            ' space.
            Assert.Equal("""" & tools & "\poseidon.exe"" ""%l"" ", ClassValue(linked & "\shell\open\command"))
            Dim app = Registry.CurrentUser.OpenSubKey(appKey)
            Assert.Equal({version, tools, "poseidon.exe"}, {app.GetValue("version"), app.GetValue("path"), app.GetValue("gui")})
            ' The copied cache-purge stub must have removed every cache file, including the one in
            ' the subfolder.
            Assert.Empty(Directory.GetFiles(tools, "*.cache", SearchOption.AllDirectories).Concat(Directory.GetFiles(tools, "*.pyc", SearchOption.AllDirectories)))
            Assert.Equal("0 kb (0 files)", form.Label10.Text)
            Assert.Equal("INSTALLATION DONE OR UPDATED", form.stateDisp.Text)
            Assert.Equal("Refresh", form.btn_validate.Text)

            ' The second click is the Refresh, which must report "Success".
            form.btn_validate.PerformClick()
            Assert.Contains("Success", boxes)
            Assert.Equal("REFRESHED", form.stateDisp.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Install_UnlinksOnlyLinkedAndEndsRunningPoseidon()
        ' The extra value shows that unlinking removes only the default value and keeps the key.
        Dim sqf = Registry.ClassesRoot.CreateSubKey(".sqf")
        sqf.SetValue("", linked)
        sqf.SetValue("Content Type", "text/plain")
        sqf.Close()
        Registry.ClassesRoot.CreateSubKey(".cpp").SetValue("", "cppfile")
        ' Mono names a managed process after its runtime, so a native program named poseidon
        ' stands for the running editor.
        File.Copy("/bin/sleep", Path.Combine(tools, "poseidon"))
        ' sleep runs for 60 seconds, so exiting within 5 seconds shows that the install ended it
        ' after "Terminate?" was answered Yes.
        Dim editor = Process.Start(Path.Combine(tools, "poseidon"), "60")

        Using form = Start()
            form.sqf.Checked = False
            form.btn_validate.PerformClick()

            Assert.Null(ClassValue(".sqf"))
            Assert.Equal("text/plain", Registry.ClassesRoot.OpenSubKey(".sqf").GetValue("Content Type"))
            ' .cpp is unchecked but points to another class, so it must stay as it was.
            Assert.Equal("cppfile", ClassValue(".cpp"))
            Assert.Contains("Terminate?", boxes)
            Assert.True(editor.WaitForExit(5000))
        End Using
    End Sub

    <Fact>
    Public Sub Exit_ClosesTheProgram()
        Using form = Start()
            form.btn_cancel.PerformClick()
            ' Exit must dispose the form, not just hide it.
            Assert.True(form.IsDisposed)
        End Using
    End Sub
End Class
