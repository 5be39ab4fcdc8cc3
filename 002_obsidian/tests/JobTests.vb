''' <summary>
''' obsidian.exe's jobs, run as a user runs them: its Main in this process where it ends in its
''' window, and stubs/start.sh in a world of its own where it hands over to obsidianpatch.exe.
''' </summary>
<TestFixture>
Public Class JobTests
    Inherits WorldFixture

    ' Runs Main and answers the error its window shows, closing the window. Again, when given, runs
    ' at the error, and the window is then minimized and activated again before it is read
    Private Shared Function MainMessage(Optional ByVal Again As Action = Nothing) As String
        Dim Message As String = Nothing
        Dim Watch As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler Watch.Tick, Sub()
                                   If modMain.MainForm IsNot Nothing AndAlso modMain.MainForm.lblPatchMessage.Text Like "Error*" Then
                                       Watch.Enabled = False
                                       If Again IsNot Nothing Then
                                           Again()
                                           modMain.MainForm.WindowState = FormWindowState.Minimized
                                           Pause()
                                           modMain.MainForm.WindowState = FormWindowState.Normal
                                           modMain.MainForm.Activate()
                                           Pause()
                                       End If
                                       Message = modMain.MainForm.lblPatchMessage.Text
                                       modMain.MainForm.Close()
                                   End If
                               End Sub
        modMain.MainForm = Nothing
        modMain.Main()
        Watch.Dispose()
        Return Message
    End Function

    Private Shared Sub Pause()
        Dim Deadline As Date = Now.AddSeconds(2)
        Do While Now < Deadline
            Application.DoEvents()
        Loop
    End Sub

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
        Assert.AreEqual("Error patching the Obsidian patcher, please try again", MainMessage(Sub() IO.File.Delete(World.WebRoot & "/versionpatcher.txt")))
    End Sub

    ' obsidian.exe has written hasprepatched.tmp, started obsidianpatch.exe and ended
    Private Function HandsOver() As Boolean
        Return Win32World.RunWorld(World.Root, Function() IO.File.Exists(World.Root & "/win32/Temp/hasprepatched.tmp") AndAlso Win32World.Running(World.Root, "obsidianpatch.exe") AndAlso Not Win32World.Running(World.Root, "obsidian.exe"))
    End Function

    <Test>
    Public Sub ACurrentPatcherIsLaunched()
        Dim Patcher As String = World.UODir & "obsidianpatch.exe"
        IO.File.Copy(Win32World.Built("001_obsidianpatch/src") & "obsidianpatch.exe", Patcher)
        IO.File.SetLastWriteTime(Patcher, #1/1/2020#)
        Assert.IsTrue(HandsOver())
        Assert.AreEqual(#1/1/2020#, IO.File.GetLastWriteTime(Patcher))
    End Sub

    <Test>
    Public Sub AMissingPatcherIsDownloadedAndLaunched()
        Assert.IsTrue(HandsOver())
        Assert.IsTrue(IO.File.Exists(World.UODir & "obsidianpatch.exe"))
    End Sub

End Class
