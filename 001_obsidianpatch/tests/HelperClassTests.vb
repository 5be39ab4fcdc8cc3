''' <summary>
''' Tests the helpers the patcher uses: CPing against a loopback listener, cytedorFileSystem walking
''' the game folder, cytedorFileSystemDrives read from WIN32_DRIVES, and cytedorWindows read from
''' WIN32_VERSION. Tests set those environment variables, and the shared TearDown clears both so
''' that no later test reads a drive list or version set here.
''' </summary>
<TestFixture>
Public Class HelperClassTests
    Inherits WorldFixture

    <TearDown>
    Public Sub TearDown()
        ' Setting a variable to Nothing removes it from the process environment.
        Environment.SetEnvironmentVariable("WIN32_DRIVES", Nothing)
        Environment.SetEnvironmentVariable("WIN32_VERSION", Nothing)
    End Sub

    <Test>
    Public Sub PingResolvesChecksThePortAndPings()
        ' Port 0 lets the system pick a free port, and the actual port is read back from
        ' LocalEndpoint, so the test needs no fixed port.
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        Try
            Dim Pinger As New CPing
            Pinger.HostName = "127.0.0.1"
            Assert.AreEqual("127.0.0.1", Pinger.HostName)
            Assert.IsTrue(Pinger.VerifyPort(CStr(CType(Listener.LocalEndpoint, Net.IPEndPoint).Port)))
            ' The test expects nothing to listen on the port Win32World.FreePort gives, so the
            ' two-second connect fails and VerifyPort answers False.
            Assert.IsFalse(Pinger.VerifyPort(CStr(Win32World.FreePort())))
            ' 70000 is above 65535, so VerifyPort answers False before any connection is tried.
            Assert.IsFalse(Pinger.VerifyPort("70000"))
            Assert.IsTrue(Pinger.Open())
            Assert.GreaterOrEqual(Pinger.Ping(), 0)
        Finally
            Listener.Stop()
        End Try
        Dim Nowhere As New CPing
        ' The .invalid top-level domain never resolves, so the setter leaves the address Nothing
        ' and the name empty; VerifyPort and Ping then answer False and -1 without touching the
        ' network.
        Nowhere.HostName = "no-such-host.invalid"
        Assert.AreEqual("", Nowhere.HostName)
        Assert.IsFalse(Nowhere.VerifyPort("2593"))
        Assert.AreEqual(-1, Nowhere.Ping())
    End Sub

    <Test>
    Public Sub FileSetWalksEverySubFolder()
        IO.Directory.CreateDirectory(World.UODir & "Music/Digital")
        IO.File.WriteAllText(World.UODir & "map0.mul", "")
        IO.File.WriteAllText(World.UODir & "Music/Digital/britain1.mp3", "")
        IO.File.WriteAllText(World.UODir & "Music/longfilename.txt", "")
        ' Sorting by name gives britain1.mp3, longfilename.txt, map0.mul, the order the index
        ' checks below depend on.
        Dim Files = (New cytedorFileSystem).FileSet(World.UODir).Cast(Of cytedorFileSystem.File)().OrderBy(Function(F) F.Name).ToList()
        Assert.AreEqual(3, Files.Count)
        Assert.AreEqual("britain1.mp3", Files(0).Name)
        ' Path keeps the root's forward slash, joins the walked folders with backslashes and ends
        ' with a separator.
        Assert.AreEqual(World.Root & "/UO\Music\Digital\", Files(0).Path)
        Assert.AreEqual(World.Root & "/UO\Music\Digital\britain1.mp3", Files(0).FullPath)
        ' britain1.mp3 fits an 8.3 name; longfilename.txt has twelve characters before the dot, so
        ' it does not.
        Assert.IsTrue(Files(0).EightDotThree)
        Assert.IsFalse(Files(1).EightDotThree)
        Assert.IsTrue(IO.File.Exists(Files(2).FullPath))
    End Sub

    <Test>
    Public Sub DrivesAreListedAndTheCDDoorOpensAndCloses()
        ' Each entry is a drive letter and a number; the asserts below tie A with 2 to
        ' RemovableDisks, C with 3 to FixedDisks, N with 4 to NetworkShares and D with 5 to
        ' CDROMs.
        Environment.SetEnvironmentVariable("WIN32_DRIVES", "A:2,C:3,D:5,N:4")
        Dim Drives As New cytedorFileSystemDrives
        Assert.AreEqual(New String() {"A:\"}, Drives.RemovableDisks.Cast(Of String).ToArray())
        Assert.AreEqual(New String() {"C:\"}, Drives.FixedDisks.Cast(Of String).ToArray())
        Assert.AreEqual(New String() {"N:\"}, Drives.NetworkShares.Cast(Of String).ToArray())
        Assert.AreEqual(New String() {"D:\"}, Drives.CDROMs.Cast(Of String).ToArray())
        Assert.IsTrue(Drives.CDROM_Open())
        ' The door state is read back from a file named after the CD drive's letter under the
        ' root's cdrom folder.
        Assert.AreEqual("open", IO.File.ReadAllText(IO.Path.Combine(World.Root, "cdrom/D")).Trim())
        Assert.IsTrue(Drives.CDROM_Close())
        Assert.AreEqual("closed", IO.File.ReadAllText(IO.Path.Combine(World.Root, "cdrom/D")).Trim())

        ' With no CD drive listed, CDROM_Open answers False.
        Environment.SetEnvironmentVariable("WIN32_DRIVES", "C:3")
        Assert.IsFalse(New cytedorFileSystemDrives().CDROM_Open())
    End Sub

    <Test>
    Public Sub WindowsNamesTheVersion()
        ' As LongName shows, the four parts read as v5.0, Build 2195 and Service Pack 4.
        Environment.SetEnvironmentVariable("WIN32_VERSION", "5.0.2195.4")
        Dim W2k As New cytedorWindows
        Assert.AreEqual("Windows 2000 Professional v5.0 Build 2195 Service Pack 4", W2k.LongName)
        Assert.AreEqual(World.Root & "/Windows", W2k.Directories.WindowsDir)
    End Sub

End Class
