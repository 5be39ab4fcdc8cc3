''' <summary>
''' obsidianpatch.exe's jobs: its Main run in this process, in the game folder of a world of the
''' test's own, the window driven from inside its message loop; the launch, which waits for the
''' game to end, and the ending click run in a world of stubs/start.sh, clicked with xdotool.
''' </summary>
<TestFixture>
Public Class JobTests
    Inherits WorldFixture

    ''' <summary>
    ''' Stopping this listener, as one test does, makes the next run show strStatusOffline; TearDown
    ''' stops it after every test.
    ''' </summary>
    Private Login As Net.Sockets.TcpListener
    Private Const Ready As String = frmMain.strCheckForPatches

    <SetUp>
    Public Sub SetUp()
        ' Each test starts from a seeded world whose server lists and serves both pages, so the
        ' window loads fully unless a test takes a file away.
        World.SeedObsidian()
        World.StartServer()
        Login = World.StartLogin()
        World.Serve("websites.txt", World.URL & "news.html" & vbLf & World.URL & "status.html")
        World.Serve("news.html", "<p>Obsidian news</p>")
        World.Serve("status.html", "<p>Server status</p>")
    End Sub

    <TearDown>
    Public Sub TearDown()
        Login.Stop()
        ' RunPatcher moved the working directory into the game folder, and this puts it back for
        ' later tests.
        Environment.CurrentDirectory = TestContext.CurrentContext.TestDirectory
    End Sub

    ' Runs Main from the game folder. Script drives the window from inside its message loop; a
    ' second after it the window is closed, when it is still open, and True answered
    Private Function RunPatcher(ByVal Script As Action(Of frmMain)) As Boolean
        ' An exception thrown in the tick would surface inside the message loop, so it is kept
        ' here and rethrown once Main has returned.
        Dim Failure As Exception = Nothing
        Dim Form As frmMain = Nothing
        Dim Done, LeftOpen As Boolean
        ' The timer only ticks while a message loop runs, which here is the one Application.Run
        ' starts inside Main.
        Dim Go As New Timer With {.Interval = 10, .Enabled = True}
        AddHandler Go.Tick, Sub()
                                If Done Then
                                    Go.Enabled = False
                                    ' LeftOpen tells whether Script left the window open; closing
                                    ' it ends Application.Run and so Main.
                                    LeftOpen = Not Form.IsDisposed
                                    If LeftOpen Then Form.Close()
                                ElseIf Form Is Nothing Then
                                    ' Main set StatusControl to btnLaunch before Application.Run,
                                    ' so its form is the running window.
                                    Form = CType(StatusControl.FindForm(), frmMain)
                                    ' The closing tick then comes a second later, giving the
                                    ' window time to react to whatever Script did last.
                                    Go.Interval = 1000
                                    Try
                                        ' Script runs inside a tick, so the window handles
                                        ' messages only while Script calls WaitFor or DoEvents.
                                        Script(Form)
                                    Catch ex As Exception
                                        Failure = ex
                                    End Try
                                    Done = True
                                    ' Stop followed by Start restarts the interval, so the closing
                                    ' tick comes a full second after Script returns.
                                    Go.Stop()
                                    Go.Start()
                                End If
                            End Sub
        ' InitializeObsidian only ever sets these shared flags, so without this reset an earlier
        ' run's errors would carry into this one.
        InitError = False
        ConnError = False
        Environment.CurrentDirectory = World.UODir
        ' Main returns only after Application.Run ends, that is once the window has closed.
        modMain.Main()
        Go.Dispose()
        ' Rethrowing turns an assert that failed inside the window into this test's failure.
        If Failure IsNot Nothing Then Throw Failure
        Return LeftOpen
    End Function

    ' Lets the window run until Condition holds, at most 30 seconds
    Private Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Deadline As Date = Now.AddSeconds(30)
        ' Condition is checked before each DoEvents, so one already true returns at once; after 30
        ' seconds the loop gives up silently and the caller's assert reports it.
        Do Until Condition() OrElse Now > Deadline
            Application.DoEvents()
        Loop
    End Sub

    Private Shared Sub Loaded(ByVal Form As frmMain)
        ' The button shows strCheckForPatches once the window has finished loading.
        WaitFor(Function() Form.btnLaunch.Text = Ready)
    End Sub

    ' Clicks the patcher's window at X, Y with xdotool, as a user does; False when it shows none
    Private Shared Function ClickAt(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' The window is matched by its exact title among visible windows only; any nonzero exit
        ' from xdotool makes ClickAt answer False.
        Dim Click As Process = Process.Start("xdotool", "search --onlyvisible --name ""^Obsidian Patcher$"" mousemove --window %1 " & X & " " & Y & " click 1")
        Click.WaitForExit()
        Return Click.ExitCode = 0
    End Function

    <Test>
    Public Sub StartUpFadesInAndShowsAnInitializationError()
        RunPatcher(Sub(Form)
                       ' The window starts below full opacity and fades in, so this must be
                       ' checked before any waiting.
                       Assert.Less(Form.Opacity, 1)
                       WaitFor(Function() Form.Opacity = 1)
                       Loaded(Form)
                       Assert.AreEqual(Ready, Form.btnLaunch.Text)
                   End Sub)
        ' Without the UODir value the registry answers with an error text, InitError is set, and
        ' the button shows the reinstall message.
        IO.File.Delete(World.Root & "/registry/HKEY_LOCAL_MACHINE/SOFTWARE/Obsidian/UODir")
        RunPatcher(Sub(Form)
                       WaitFor(Function() Form.btnLaunch.Visible)
                       Assert.AreEqual("Error locating Obsidian Registry entries. Please reinstall Obsidian.", Form.btnLaunch.Text)
                   End Sub)
    End Sub

    <Test>
    Public Sub LoadingPingsShowsThePagesAndRetriesAfterAnError()
        ' Without websites.txt the page list fails, yet the asserts show that the ping still runs
        ' and login.cfg is not written.
        IO.File.Delete(World.WebRoot & "/websites.txt")
        RunPatcher(Sub(Form)
                       WaitFor(Function() Form.btnLaunch.Text Like "Error*")
                       Assert.AreEqual("Error downloading website URL's from patch server, please try again", Form.btnLaunch.Text)
                       StringAssert.IsMatch("^Server Online - Average ping to server: \d+ms$", Form.lblServerStatus.Text)
                       Assert.IsFalse(IO.File.Exists(World.UODir & "login.cfg"))

                       World.Serve("websites.txt", World.URL & "news.html" & vbLf & World.URL & "status.html")
                       ' A click on the error text loads again; PerformClick returns only when
                       ' loading is over, so the next asserts need no waiting.
                       Form.btnLaunch.PerformClick()
                       Assert.AreEqual(Ready, Form.btnLaunch.Text)
                       Assert.AreEqual("Obsidian news", Form.wbNews.Text)
                       Assert.AreEqual("Server status", Form.wbBottom.Text)
                   End Sub)
        ' With the login listener stopped, the next run reports the server offline.
        Login.Stop()
        RunPatcher(Sub(Form)
                       Loaded(Form)
                       Assert.AreEqual(frmMain.strStatusOffline, Form.lblServerStatus.Text)
                   End Sub)
    End Sub

    <Test>
    Public Sub AFailedLoginDownloadStaysOnTheButtonUntilAClickLoads()
        Dim Connect As String = World.WebRoot & "/connect.txt"
        ' Moving connect.txt aside makes the login download fail; the script moves it back before
        ' its click loads again.
        IO.File.Move(Connect, Connect & ".off")
        ' IsTrue means the window was still open at the closing tick, so the error did not end the
        ' patcher.
        Assert.IsTrue(RunPatcher(Sub(Form)
                                     WaitFor(Function() Form.btnLaunch.Text Like "Error*")
                                     Assert.AreEqual("Error downloading login information from patch server, please try again", Form.btnLaunch.Text)

                                     IO.File.Move(Connect & ".off", Connect)
                                     Form.btnLaunch.PerformClick()
                                     Assert.AreEqual(Ready, Form.btnLaunch.Text)
                                 End Sub))

        ' A login file left from an earlier launch stays when the game folder lets nothing be deleted
        IO.File.WriteAllText(World.UODir & "login.cfg", "")
        ' chattr +i makes the game folder immutable so login.cfg in it cannot be deleted; the
        ' Finally clears the flag even when an assert fails, so that cleanup can remove the
        ' folder.
        Dim Chattr = Sub(Flag As String) Process.Start("chattr", Flag & " " & World.UODir).WaitForExit()
        Chattr("+i")
        Try
            Assert.IsTrue(RunPatcher(Sub(Form)
                                         WaitFor(Function() Form.btnLaunch.Text Like "Error*")
                                         Assert.AreEqual("Error deleting old login information, please try again", Form.btnLaunch.Text)

                                         Chattr("-i")
                                         Form.btnLaunch.PerformClick()
                                         Assert.AreEqual(Ready, Form.btnLaunch.Text)
                                     End Sub))
        Finally
            Chattr("-i")
        End Try
    End Sub

    ' A game folder with a current pre-patcher, a verdata.mul of 4 bytes and hasprepatched.tmp,
    ' patched by a click with this versions.txt; the click's answer
    Private Function Patch(ByVal Versions As String) As String
        Dim Answer As String = Nothing
        IO.File.Copy(GetType(JobTests).Assembly.Location, World.UODir & "obsidian.exe", True)
        World.Serve("versionprepatcher.txt", "1.0.0.0")
        IO.File.WriteAllText(World.UODir & "verdata.mul", "1234")
        ' After the comment line comes the version line, then one line per file: name, folder,
        ' expected size in bytes and patch URL.
        World.Serve("versions.txt", "// Obsidian" & vbLf & Versions)
        ' The uopatch stub is the patch that the file lines point at.
        IO.File.Copy(Win32World.Built("stubs/uopatch") & "uopatch.exe", World.WebRoot & "/uopatch.exe")
        ' Without hasprepatched.tmp the click refuses and asks for a start from obsidian.exe, as
        ' the last check of the next test shows.
        IO.File.WriteAllText(World.Root & "/Temp/hasprepatched.tmp", "HasPatched")
        RunPatcher(Sub(Form)
                       Loaded(Form)
                       Form.btnLaunch.PerformClick()
                       ' The text is read as soon as PerformClick returns, when the click has
                       ' finished all its checks.
                       Answer = Form.btnLaunch.Text
                   End Sub)
        Return Answer
    End Function

    <Test>
    Public Sub PatchingChecksThePrePatcherTheStartAndTheClient()
        ' A newer served pre-patcher version makes the click replace obsidian.exe with the served
        ' file and ask for a restart.
        World.Serve("obsidian.exe", "new pre-patcher")
        World.Serve("versionprepatcher.txt", "2.0.0.0")
        RunPatcher(Sub(Form)
                       Loaded(Form)
                       Form.btnLaunch.PerformClick()
                       Assert.AreEqual("Finished patching obsidian.exe, please close and launch obsidian.exe again", Form.btnLaunch.Text)
                   End Sub)
        Assert.AreEqual("new pre-patcher", IO.File.ReadAllText(World.UODir & "obsidian.exe"))

        ' With 5 as the version line the click answers strOutOfDate; the other Patch calls give 4
        ' and go on to the file lines.
        Assert.AreEqual(frmMain.strOutOfDate, Patch("5"))
        ' Without hasprepatched.tmp the same click stops at the start check.
        IO.File.Delete(World.Root & "/Temp/hasprepatched.tmp")
        RunPatcher(Sub(Form)
                       Loaded(Form)
                       Form.btnLaunch.PerformClick()
                       Assert.AreEqual("Please start patching process from obsidian.exe not obsidianpatch.exe", Form.btnLaunch.Text)
                   End Sub)
    End Sub

    <Test>
    Public Sub AMissingFileIsPatchedThenVerified()
        ' Size is the length of a map0.mul beside the stub's build output, which the game folder's
        ' copy must reach after the patch runs.
        Dim Size As Long = New IO.FileInfo(Win32World.Built("stubs/uopatch") & "../../../map0.mul").Length
        ' unapproved.txt is missing, so the click stops after the files verify
        Assert.AreEqual("Error recieving the list of unapproved processes, please try again", Patch("4" & vbLf & "map0.mul UO " & Size & " " & World.URL & "uopatch.exe"))
        Assert.AreEqual(Size, New IO.FileInfo(World.UODir & "map0.mul").Length)
        ' The patch is left in the Temp folder it was downloaded to.
        Assert.IsTrue(IO.File.Exists(World.Root & "/Temp/uopatch.exe"))
    End Sub

    <Test>
    Public Sub VersionsListsFilesOfEachFolder()
        IO.Directory.CreateDirectory(World.UODir & "Music")
        IO.Directory.CreateDirectory(World.Root & "/Windows")
        IO.File.WriteAllText(World.UODir & "map0.mul", "12345")
        IO.File.WriteAllText(World.UODir & "Music/britain.mp3", "123")
        IO.File.WriteAllText(World.Root & "/Windows/uo.dll", "12")
        ' Blank lines and the // line are skipped; map0.mul, britain.mp3 and uo.dll already have
        ' their listed sizes in UO, Music and Windows, so only the missing map1.mul is fetched,
        ' and its URL fails.
        Assert.AreEqual("Error downloading patch for gone.exe, please try again", Patch("4" & vbLf & vbLf &
            "map0.mul UO 5 " & World.URL & "none.exe" & vbLf & "// comment" & vbLf &
            "britain.mp3 UOMusic 3 " & World.URL & "none.exe" & vbLf & vbLf &
            "uo.dll Win 2 " & World.URL & "none.exe" & vbLf &
            "map1.mul UO 7 " & World.URL & "patches/gone.exe"))
    End Sub

    <Test>
    Public Sub PatchingStopsAfterThreeRounds()
        ' A size of 999 never matches what the stub writes, so the rounds repeat until the limit
        ' of three.
        Assert.AreEqual("Attempted to patch 3 times and failed, please close and restart patching", Patch("4" & vbLf & "map0.mul UO 999 " & World.URL & "uopatch.exe"))
    End Sub

    <Test>
    Public Sub TheCloseBoxClosesAndDeletesHasPrePatched()
        IO.File.WriteAllText(World.Root & "/Temp/hasprepatched.tmp", "HasPatched")
        Assert.IsFalse(RunPatcher(Sub(Form)
                                      Loaded(Form)
                                      ' The click at 620, 14 lands where the test expects the
                                      ' close box; closing there deletes hasprepatched.tmp and
                                      ' leaves nothing for RunPatcher to close.
                                      Assert.IsTrue(ClickAt(620, 14))
                                  End Sub))
        Assert.IsFalse(IO.File.Exists(World.Root & "/Temp/hasprepatched.tmp"))
    End Sub

    <Test>
    Public Sub LaunchStartsTheLoaderAndEndsWithIt()
        Dim Launched As Boolean
        ' Launched carries state from one call of the function to the next: early calls click
        ' until the loader runs with login.cfg written, and later calls wait for the patcher to
        ' end with login.cfg gone.
        Assert.IsTrue(Win32World.RunWorld(World.Root, Function()
                                                          If Launched Then Return Not Win32World.Running(World.Root, "obsidianpatch.exe") AndAlso Not IO.File.Exists(World.UODir & "login.cfg")
                                                          ClickAt(300, 445)
                                                          Launched = Win32World.Running(World.Root, "Windows\obsidian.exe") AndAlso IO.File.Exists(World.UODir & "login.cfg")
                                                          ' the game ends
                                                          If Launched Then Process.Start("pkill", "-f " & World.Root & "/win32/Windows.obsidian.exe").WaitForExit()
                                                          Return False
                                                      End Function))
    End Sub

    <Test>
    Public Sub AClickOnTheOutdatedMessageEndsThePatcher()
        Dim Clicked As Boolean
        Assert.IsTrue(Win32World.RunWorld(World.Root, Function()
                                                          ' A verdata.mul of 1024 bytes is replaced by a
                                                          ' 3-byte one, which the test expects the patcher to
                                                          ' report as outdated.
                                                          If IO.File.Exists(World.UODir & "verdata.mul") AndAlso New IO.FileInfo(World.UODir & "verdata.mul").Length = 1024 Then IO.File.WriteAllText(World.UODir & "verdata.mul", "old")
                                                          If ClickAt(300, 445) Then Clicked = True
                                                          ' The job is done once a click has landed and
                                                          ' obsidianpatch.exe is no longer running.
                                                          Return Clicked AndAlso Not Win32World.Running(World.Root, "obsidianpatch.exe")
                                                      End Function))
    End Sub

End Class
