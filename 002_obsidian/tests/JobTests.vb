''' <summary>
''' obsidian.exe's jobs, run as a user runs them: its Main in this process where it ends in its
''' window, and stubs/start.sh in a world of its own where it hands over to obsidianpatch.exe.
''' </summary>
<TestFixture>
Public Class JobTests

    Private World As Win32World

    <SetUp>
    Public Sub SetUp()
        World = New Win32World
    End Sub

    <TearDown>
    Public Sub TearDown()
        World.Dispose()
    End Sub

    ' Runs Main and answers the error its window shows, closing the window
    Private Shared Function MainMessage() As String
        Dim Message As String = Nothing
        Dim Watch As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler Watch.Tick, Sub()
                                   If modMain.MainForm IsNot Nothing AndAlso modMain.MainForm.lblPatchMessage.Text Like "Error*" Then
                                       Message = modMain.MainForm.lblPatchMessage.Text
                                       modMain.MainForm.Close()
                                   End If
                               End Sub
        modMain.MainForm = Nothing
        modMain.Main()
        Watch.Dispose()
        Return Message
    End Function

    <Test>
    Public Sub StartUpChecksShowTheirMessage()
        Assert.AreEqual("Error locating Obsidian Registry entries. Please reinstall Obsidian.", MainMessage())
        World.SeedObsidian()
        Assert.AreEqual("Error connecting to patch server, please close and try again.", MainMessage())

        ' Through the user's proxy an unknown host still gets an answer (404), so the version file is what fails
        World.StartServer()
        World.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Obsidian", "PatchURL", "http://obsidian.invalid/")
        World.SetValue("HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Internet Settings", "ProxyServer", "127.0.0.1:" & World.Port)
        IO.File.WriteAllBytes(IO.Path.Combine(World.Root, "registry/HKEY_CURRENT_USER/Software/Microsoft/Windows/CurrentVersion/Internet Settings/ProxyEnable"), New Byte() {52, 10, 1, 0, 0, 0})
        Try
            Assert.AreEqual("Error downloading patcher version info from server, please try again", MainMessage())
        Finally
            Net.WebRequest.DefaultWebProxy = Nothing
        End Try
    End Sub

    <Test>
    Public Sub AFailedSelfUpdateShowsItsMessage()
        World.SeedObsidian()
        World.StartServer()
        World.Serve("versionpatcher.txt", "1.0.0.0")
        Assert.AreEqual("Error patching the Obsidian patcher, please try again", MainMessage())
    End Sub

    ' Whether a process of this world (told by its WIN32_ROOT) runs Program
    Private Shared Function Running(ByVal WorldRoot As String, ByVal Program As String) As Boolean
        For Each Folder As String In IO.Directory.GetDirectories("/proc")
            Try
                If IO.File.ReadAllText(Folder & "/cmdline").Contains(Program & vbNullChar) AndAlso IO.File.ReadAllText(Folder & "/environ").Contains("WIN32_ROOT=" & WorldRoot & "/win32" & vbNullChar) Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    ' Runs "stubs/start.sh obsidian" in WorldRoot until obsidian.exe has handed over to obsidianpatch.exe, then ends it all
    Public Shared Function HandsOver(ByVal WorldRoot As String) As Boolean
        Dim Start As New ProcessStartInfo("bash", "../../../../../stubs/start.sh obsidian")
        Start.WorkingDirectory = TestContext.CurrentContext.TestDirectory
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Start.EnvironmentVariables("WORLD") = WorldRoot
        Using Script As Process = Process.Start(Start)
            Script.BeginOutputReadLine()
            Dim Deadline As Date = Now.AddSeconds(60)
            Do
                Threading.Thread.Sleep(250)
                HandsOver = IO.File.Exists(WorldRoot & "/win32/Temp/hasprepatched.tmp") AndAlso Running(WorldRoot, "obsidianpatch.exe") AndAlso Not Running(WorldRoot, "obsidian.exe")
            Loop Until HandsOver OrElse Now > Deadline
            Process.Start("kill", CStr(Script.Id)).WaitForExit()
            Script.WaitForExit()
        End Using
        Assert.IsFalse(Running(WorldRoot, "obsidianpatch.exe"))
    End Function

    <Test>
    Public Sub ACurrentPatcherIsLaunched()
        Dim Patcher As String = World.UODir & "obsidianpatch.exe"
        IO.File.Copy(TestContext.CurrentContext.TestDirectory & "/../../../../../001_obsidianpatch/src/bin/Debug/net48/obsidianpatch.exe", Patcher)
        IO.File.SetLastWriteTime(Patcher, #1/1/2020#)
        Assert.IsTrue(HandsOver(World.Root))
        Assert.AreEqual(#1/1/2020#, IO.File.GetLastWriteTime(Patcher))
    End Sub

    <Test>
    Public Sub AMissingPatcherIsDownloadedAndLaunched()
        Assert.IsTrue(HandsOver(World.Root))
        Assert.IsTrue(IO.File.Exists(World.UODir & "obsidianpatch.exe"))
    End Sub

End Class
