''' <summary>
''' A Windows of files for one test: its own WIN32_ROOT in a temporary folder, registry values
''' seeded as the stand-in keeps them, and a patch server (python3 -m http.server) on 127.0.0.1.
''' </summary>
Public Class Win32World
    Implements IDisposable

    Public ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "win32-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly WebRoot As String = IO.Path.Combine(Root, "web")
    Public ReadOnly UODir As String = IO.Path.Combine(Root, "UO") & "/"
    Public Port As Integer
    Private Server As Process

    Public Sub New()
        IO.Directory.CreateDirectory(WebRoot)
        IO.Directory.CreateDirectory(UODir)
        IO.Directory.CreateDirectory(IO.Path.Combine(Root, "Temp"))
        Environment.SetEnvironmentVariable("WIN32_ROOT", Root)
        Port = FreePort()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    Public ReadOnly Property URL As String
        Get
            Return "http://127.0.0.1:" & Port & "/"
        End Get
    End Property

    ' Seeds the Obsidian registry entries, pointing PatchURL at this world's server
    Public Sub SeedObsidian()
        SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Obsidian", "UODir", UODir)
        SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Obsidian", "PatchURL", URL)
    End Sub

    Public Sub SetValue(ByVal Key As String, ByVal Name As String, ByVal Text As String)
        Dim Folder As String = IO.Path.Combine(Root, "registry", Key.Replace("\", "/"))
        IO.Directory.CreateDirectory(Folder)
        IO.File.WriteAllText(IO.Path.Combine(Folder, Name), "1" & vbLf & Text)
    End Sub

    Public Sub Serve(ByVal Name As String, ByVal Text As String)
        IO.File.WriteAllText(IO.Path.Combine(WebRoot, Name), Text)
    End Sub

    Public Sub StartServer()
        Dim Start As New ProcessStartInfo("python3", "-m http.server --bind 127.0.0.1 " & Port)
        Start.WorkingDirectory = WebRoot
        Start.UseShellExecute = False
        Start.RedirectStandardError = True
        Start.RedirectStandardOutput = True
        Server = Process.Start(Start)
        Server.BeginErrorReadLine()
        Server.BeginOutputReadLine()
        For Attempt As Integer = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit Sub
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ' Where a project of this repository puts what it builds
    Public Shared Function Built(ByVal Project As String) As String
        Return IO.Path.GetFullPath(TestContext.CurrentContext.TestDirectory & "/../../../../../" & Project & "/bin/Debug/net48") & "/"
    End Function

    ' A login server: a TCP listener on 127.0.0.1 at the four-digit port that connect.txt names
    Public Function StartLogin() As Net.Sockets.TcpListener
        Dim Random As New Random
        Do
            Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, Random.Next(1024, 10000))
            Try
                Listener.Start()
                Serve("connect.txt", "login.cfg" & vbLf & "LoginServer=127.0.0.1," & CType(Listener.LocalEndpoint, Net.IPEndPoint).Port & vbLf)
                Return Listener
            Catch
            End Try
        Loop
    End Function

    ' Whether a process of the world at WorldRoot (told by its WIN32_ROOT) runs Program
    Public Shared Function Running(ByVal WorldRoot As String, ByVal Program As String) As Boolean
        For Each Folder As String In IO.Directory.GetDirectories("/proc")
            Try
                If IO.File.ReadAllText(Folder & "/cmdline").Contains(Program & vbNullChar) AndAlso IO.File.ReadAllText(Folder & "/environ").Contains("WIN32_ROOT=" & WorldRoot & "/win32" & vbNullChar) Then Return True
            Catch
            End Try
        Next
        Return False
    End Function

    ' Runs "stubs/start.sh obsidian" in WorldRoot, as a user starts it, until Done holds (at most a
    ' minute), then ends the script and with it every program of that world
    Public Shared Function RunWorld(ByVal WorldRoot As String, ByVal Done As Func(Of Boolean)) As Boolean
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
                RunWorld = Done()
            Loop Until RunWorld OrElse Now > Deadline
            Process.Start("kill", CStr(Script.Id)).WaitForExit()
            Script.WaitForExit()
        End Using
        Assert.IsFalse(Running(WorldRoot, "obsidianpatch.exe"))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Server.Kill()
        If Server IsNot Nothing Then Server.WaitForExit()
        Environment.SetEnvironmentVariable("WIN32_ROOT", Nothing)
        IO.Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' A fixture whose every test has a Win32World of its own.
''' </summary>
Public MustInherit Class WorldFixture

    Protected World As Win32World

    <SetUp>
    Public Sub NewWorld()
        World = New Win32World
    End Sub

    <TearDown>
    Public Sub EndWorld()
        World.Dispose()
    End Sub

End Class
