''' <summary>
''' Tests the cytedor helper classes against the test world: a registry kept as files under the
''' world's registry folder, Windows named from WIN32_VERSION, and folders under the world's root.
''' Registry calls answer Nothing on success and a text on failure, which InitializeObsidian checks
''' by its prefix. TearDown clears WIN32_VERSION so no later test reads the version set here.
''' </summary>
<TestFixture>
Public Class HelperClassTests
    Inherits WorldFixture

    <TearDown>
    Public Sub TearDown()
        Environment.SetEnvironmentVariable("WIN32_VERSION", Nothing)
    End Sub

    <Test>
    Public Sub RegistryKeepsKeysAndValues()
        Dim Registry As New cytedorWindowsRegistry
        Const Key As String = "HKEY_CURRENT_USER\Software\Obsidian\Test"
        ' Success comes back as Nothing, and failures as text, as RegistryAnswersErrorsAsText
        ' shows.
        Assert.IsNull(Registry.CreateKey(Key))
        Assert.IsNull(Registry.SetStringValue(Key, "Name", "Britain"))
        Assert.AreEqual("Britain", Registry.GetStringValue(Key, "Name"))
        ' Windows keeps what the size given covers, which must hold the terminating null
        Assert.AreEqual("1" & vbLf & "Britain" & vbNullChar, IO.File.ReadAllText(IO.Path.Combine(World.Root, "registry/HKEY_CURRENT_USER/Software/Obsidian/Test/Name")))
        Assert.IsNull(Registry.SetBinaryValue(Key, "Bytes", "AB"))
        Assert.AreEqual("AB", Registry.GetBinaryValue(Key, "Bytes"))
        ' -1 comes back as the text "-1", so DWORD values read back signed.
        Assert.IsNull(Registry.SetDWORDValue(Key, "Count", -1))
        Assert.AreEqual("-1", Registry.GetDWORDValue(Key, "Count"))
        Assert.IsNull(Registry.DeleteKey(Key))
        Assert.IsFalse(IO.Directory.Exists(IO.Path.Combine(World.Root, "registry/HKEY_CURRENT_USER/Software/Obsidian/Test")))
    End Sub

    <Test>
    Public Sub RegistryAnswersErrorsAsText()
        Dim Registry As New cytedorWindowsRegistry
        Assert.AreEqual("Error: Bad Key Name", Registry.GetStringValue("HKEY_LOCAL_MACHINE\SOFTWARE\Missing", "UODir"))
        Assert.AreEqual("Error: Bad Key Name", Registry.DeleteKey("HKEY_LOCAL_MACHINE\SOFTWARE\Missing"))
        Registry.CreateKey("HKEY_CURRENT_USER\Software\Obsidian\Sub")
        ' A key that still has a subkey cannot be deleted and answers with the access-denied text.
        Assert.AreEqual("Error: Access to this key is denied", Registry.DeleteKey("HKEY_CURRENT_USER\Software\Obsidian"))
        ' A key without a hive, or a hive with nothing after it, gets an Incorrect Format text
        ' that names the key.
        Assert.AreEqual("Incorrect Format:" & vbLf & vbLf & "SOFTWARE\Obsidian", Registry.GetStringValue("SOFTWARE\Obsidian", "UODir"))
        Assert.AreEqual("Incorrect Format:" & vbLf & vbLf & "HKEY_LOCAL_MACHINE\", Registry.CreateKey("HKEY_LOCAL_MACHINE\"))
    End Sub

    <Test>
    Public Sub WindowsNamesTheVersion()
        Environment.SetEnvironmentVariable("WIN32_VERSION", "5.1.2600.2")
        Dim XP As New cytedorWindows
        Assert.AreEqual(CByte(cytedorWindows.Versions.WXP32), XP.ID)
        Assert.AreEqual("Windows XP 32-bit Professional v5.1 Build 2600 Service Pack 2", XP.LongName)

        Environment.SetEnvironmentVariable("WIN32_VERSION", "5.2.3790.0")
        Dim Server As New cytedorWindows
        ' A service pack of 0 gives an empty ServicePack rather than "Service Pack 0".
        Assert.AreEqual("Windows Sever 2003 32-bit", Server.ShortName)
        Assert.AreEqual("", Server.ServicePack)

        ' An explorer.exe under SysWoW64 marks 64-bit Windows
        IO.Directory.CreateDirectory(IO.Path.Combine(World.Root, "Windows/SysWoW64"))
        IO.File.WriteAllText(IO.Path.Combine(World.Root, "Windows/SysWoW64/explorer.exe"), "")
        ' The same 5.2 version now reads as XP 64-bit because that file exists.
        Assert.AreEqual("Windows XP 64-bit", New cytedorWindows().ShortName)

        Environment.SetEnvironmentVariable("WIN32_VERSION", "4.10.1998.0")
        ' For 4.10 with pack 0 the long name carries no bitness and no service pack.
        Assert.AreEqual("Windows 98 v4.10 Build 1998", New cytedorWindows().LongName)
    End Sub

    <Test>
    Public Sub DirectoriesComeFromTheWin32Root()
        Dim Directories As New cytedorWindowsDirectories
        Assert.AreEqual(World.Root & "/Windows", Directories.WindowsDir)
        Assert.AreEqual(World.Root & "/Windows/System32", Directories.SystemDir)
        ' TempDir ends in a separator while WindowsDir and SystemDir do not, which is why
        ' GetDirectory adds one only for Windows.
        Assert.AreEqual(World.Root & "/Temp/", Directories.TempDir)
    End Sub

End Class
