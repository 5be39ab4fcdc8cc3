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
        For Try_ As Integer = 1 To 100
            Try
                Using Client As New Net.Sockets.TcpClient("127.0.0.1", Port)
                End Using
                Exit Sub
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Server IsNot Nothing AndAlso Not Server.HasExited Then Server.Kill()
        If Server IsNot Nothing Then Server.WaitForExit()
        Environment.SetEnvironmentVariable("WIN32_ROOT", Nothing)
        IO.Directory.Delete(Root, True)
    End Sub
End Class
