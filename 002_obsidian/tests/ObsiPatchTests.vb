''' <summary>
''' Tests the Obsidian patcher's routines against a Win32World of their own: a file-backed registry,
''' a local HTTP server and folders under a temporary root. SetUp seeds the registry, starts the
''' server, clears the shared flags and then calls InitializeObsidian, so each test begins with
''' URLBase and GetDirectory already resolved. The tests serve files through World.Serve, fetch them
''' with Read or PatchFileVerbose, check sizes and file versions, and run a shell script as a patch.
''' They then read the flags and strMessageBase that the routines leave behind.
''' </summary>
<TestFixture>
Public Class ObsiPatchTests
    Inherits WorldFixture

    <SetUp>
    Public Sub SetUp()
        ' The registry entries and the listening server must both exist before InitializeObsidian
        ' runs, because it reads PatchURL and contacts the server.
        World.SeedObsidian()
        World.StartServer()
        ' The tests read these flags after each call, so each test starts with them cleared.
        InitError = False
        ConnError = False
        HasPatched = False
        InitializeObsidian()
    End Sub

    <Test>
    Public Sub InitializeReadsTheRegistryAndReachesTheServer()
        Assert.IsFalse(InitError Or ConnError Or WinDirError Or TempDirError)
        Assert.AreEqual(World.URL, URLBase)
        Assert.AreEqual(World.Root & "/Temp/", GetDirectory(DirectoryType.Temp))
        Assert.AreEqual(World.UODir, GetDirectory(DirectoryType.UO))
        Assert.AreEqual(World.UODir & "Music\", GetDirectory(DirectoryType.UOMusic))
        Assert.AreEqual(World.Root & "/Windows\", GetDirectory(DirectoryType.Windows))
    End Sub

    <Test>
    Public Sub InitializeSetsInitErrorForAMissingEntryAndConnErrorForNoServer()
        ' SetValue stores each registry value as a file, so deleting this file removes the entry;
        ' only InitError is expected.
        IO.File.Delete(IO.Path.Combine(World.Root, "registry/HKEY_LOCAL_MACHINE/SOFTWARE/Obsidian/PatchURL"))
        InitializeObsidian()
        Assert.IsTrue(InitError)
        Assert.IsFalse(ConnError)

        InitError = False
        ' FreePort returns a port whose listener has already stopped, so nothing answers there and
        ' ConnError is expected.
        World.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Obsidian", "PatchURL", "http://127.0.0.1:" & Win32World.FreePort() & "/")
        InitializeObsidian()
        Assert.IsFalse(InitError)
        Assert.IsTrue(ConnError)
    End Sub

    <Test>
    Public Sub ReadGivesTheFirstLineOrEveryNonEmptyLine()
        World.Serve("list.txt", "one" & vbCrLf & vbCrLf & "two" & vbLf)
        Dim Text As String = Nothing
        Dim Lines As New Collection
        ' With a String target only the first line, "one", comes back, and False leaves list.tmp
        ' in Temp.
        Assert.IsTrue(Read(New DownloadFile(URLBase & "list.txt", DirectoryType.Temp, "list.tmp", ""), Text, False))
        Assert.AreEqual("one", Text)
        Assert.IsTrue(IO.File.Exists(GetDirectory(DirectoryType.Temp) & "list.tmp"))
        ' With a Collection target the blank line between "one" and "two" is dropped, and True
        ' expects list.tmp to be deleted afterwards.
        Assert.IsTrue(Read(New DownloadFile(URLBase & "list.txt", DirectoryType.Temp, "list.tmp", ""), Lines, True))
        Assert.AreEqual(New String() {"one", "two"}, Lines.Cast(Of String).ToArray())
        Assert.IsFalse(IO.File.Exists(GetDirectory(DirectoryType.Temp) & "list.tmp"))
        ' The server answers 404 for this file, so Read returns False.
        Assert.IsFalse(Read(New DownloadFile(URLBase & "missing.txt", DirectoryType.Temp, "list.tmp", ""), Text, True))
    End Sub

    <Test>
    Public Sub PatchFileVerboseDownloadsReportsAndMarksPatched()
        World.Serve("map0.mul", "12345")
        ' The description "the map" becomes the progress text "Downloading the map".
        Assert.IsTrue(PatchFileVerbose(New DownloadFile(URLBase & "map0.mul", DirectoryType.UO, "map0.mul", "the map")))
        Assert.AreEqual("Downloading the map", strMessageBase)
        Assert.IsTrue(HasPatched)
        Assert.AreEqual("12345", IO.File.ReadAllText(World.UODir & "map0.mul"))

        HasPatched = False
        Assert.IsFalse(PatchFileVerbose(New DownloadFile(URLBase & "gone.mul", DirectoryType.UO, "gone.mul", "")))
        Assert.IsFalse(HasPatched)
    End Sub

    <Test>
    Public Sub VerifyChecksSizeAndFileVersion()
        IO.File.WriteAllText(World.UODir & "map0.mul", "12345")
        ' The size is given as text: "5" matches the five bytes written, while "6" fails, and so
        ' does a file that does not exist.
        Assert.IsTrue(VerifyFileSizeVerbose(New ObsiFile("map0.mul", DirectoryType.UO, "5", "", "")))
        Assert.AreEqual("Verifying map0.mul", strMessageBase)
        Assert.IsFalse(VerifyFileSizeVerbose(New ObsiFile("map0.mul", DirectoryType.UO, "6", "", "")))
        Assert.IsFalse(VerifyFileSizeVerbose(New ObsiFile("map1.mul", DirectoryType.UO, "5", "", "")))

        IO.File.Copy(GetType(ObsiPatchTests).Assembly.Location, World.UODir & "obsidianpatch.exe")
        Assert.IsTrue(VerifyFileVersionSilent(New ObsiFile("obsidianpatch.exe", DirectoryType.UO, "", "1.0.0.0", "")))
        Assert.IsFalse(VerifyFileVersionVerbose(New ObsiFile("obsidianpatch.exe", DirectoryType.UO, "", "1.0.0.1", "patcher")))
        Assert.AreEqual("Verifying patcher", strMessageBase)
        Assert.IsFalse(VerifyFileVersionSilent(New ObsiFile("obsidian.exe", DirectoryType.UO, "", "1.0.0.0", "")))
    End Sub

    <Test>
    Public Sub RunPatchRunsInTheGameFolderAndAnswersItsExitCode()
        Dim Patch As New DownloadFile("", DirectoryType.Temp, "patch.sh", "")
        ' The script writes its working folder into ran.txt and exits with $CODE, which it
        ' inherits from this process's environment.
        IO.File.WriteAllText(GetDirectory(DirectoryType.Temp) & "patch.sh", "#!/bin/sh" & vbLf & "pwd > ran.txt" & vbLf & "exit $CODE" & vbLf)
        Process.Start("chmod", "+x " & GetDirectory(DirectoryType.Temp) & "patch.sh").WaitForExit()
        Environment.SetEnvironmentVariable("CODE", "0")
        Assert.IsTrue(RunPatch(Patch))
        ' Finding ran.txt in UODir, holding Root/UO, shows that the patch ran in the game folder.
        Assert.AreEqual(World.Root & "/UO", IO.File.ReadAllText(World.UODir & "ran.txt").Trim())
        Environment.SetEnvironmentVariable("CODE", "3")
        Assert.IsFalse(RunPatch(Patch))
    End Sub

End Class
