''' <summary>
''' The Obsidian layer shared by obsidian.exe and obsidianpatch.exe: where the game and the patch
''' server are, and the downloads, checks and patches both programs run. Verbose forms show what
''' they do on StatusControl; Silent ones don't.
''' </summary>
Public Module ObsiPatch

    ''' <summary>
    ''' Where a listed file lives; GetDirectory maps each value to a folder path.
    ''' </summary>
    Public Enum DirectoryType
        Temp
        UO
        UOMusic
        Windows
    End Enum

    ''' <summary>
    ''' Read from the registry by InitializeObsidian, which also checks that the server answers at
    ''' it.
    ''' </summary>
    Public URLBase As String
    ''' <summary>
    ''' InitializeObsidian only ever sets these flags to True, so a caller that runs it again must
    ''' clear them first.
    ''' </summary>
    Public InitError As Boolean
    Public ConnError As Boolean
    Public WinDirError As Boolean
    Public TempDirError As Boolean
    ''' <summary>
    ''' Set by each successful PatchFileVerbose and never cleared in this module.
    ''' </summary>
    Public HasPatched As Boolean
    ' The control that shows the running status, animated by each program's tmrMessage
    Public StatusControl As Control

    Private Const ObsidianKey As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Obsidian"
    Private Const ProxyKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Windows\CurrentVersion\Internet Settings"
    ''' <summary>
    ''' Ends with a separator once InitializeObsidian gets past its error check, so file names can
    ''' be appended directly.
    ''' </summary>
    Private m_UODir As String
    Private m_WindowsDir As String
    Private m_TempDir As String

    ''' <summary>
    ''' One file to fetch: its URL, the folder and name it is saved under, and a MaskName that
    ''' ShowStatus shows in place of FileName when not empty.
    ''' </summary>
    Public Class DownloadFile
        Public Sub New(ByVal URL As String, ByVal Directory As DirectoryType, ByVal FileName As String, ByVal MaskName As String)
            Me.URL = URL
            Me.Directory = Directory
            Me.FileName = FileName
            Me.MaskName = MaskName
        End Sub
        Public ReadOnly Property URL As String
        Public ReadOnly Property Directory As DirectoryType
        Public ReadOnly Property FileName As String
        Public ReadOnly Property MaskName As String
    End Class

    ''' <summary>
    ''' One file of the version list: Size is compared as text with the length in bytes, Version
    ''' with the file version.
    ''' </summary>
    Public Class ObsiFile
        Public Sub New(ByVal FileName As String, ByVal Directory As DirectoryType, ByVal Size As String, ByVal Version As String, ByVal MaskName As String)
            Me.FileName = FileName
            Me.Directory = Directory
            Me.Size = Size
            Me.Version = Version
            Me.MaskName = MaskName
        End Sub
        Public ReadOnly Property FileName As String
        Public ReadOnly Property Directory As DirectoryType
        Public ReadOnly Property Size As String
        Public ReadOnly Property Version As String
        Public ReadOnly Property MaskName As String
    End Class

    ' Sends downloads through the user's Internet Explorer proxy when one is enabled
    Public Sub LoadProxySettings()
        Dim Registry As New cytedorWindowsRegistry
        ' GetDWORDValue answers text, so an enabled proxy reads as "1".
        If Registry.GetDWORDValue(ProxyKey, "ProxyEnable") = "1" Then
            ' DefaultWebProxy affects every later WebRequest and WebClient in the process,
            ' including the connection check in InitializeObsidian, which Main calls afterwards.
            Net.WebRequest.DefaultWebProxy = New Net.WebProxy(Registry.GetStringValue(ProxyKey, "ProxyServer"))
        End If
    End Sub

    Public Sub InitializeObsidian()
        Dim Windows As New cytedorWindows

        m_UODir = Windows.Registry.GetStringValue(ObsidianKey, "UODir")
        URLBase = Windows.Registry.GetStringValue(ObsidianKey, "PatchURL")
        m_WindowsDir = Windows.Directories.WindowsDir
        m_TempDir = Windows.Directories.TempDir
        ' An empty folder only raises a flag; initialization carries on.
        If m_WindowsDir = "" Then WinDirError = True
        If m_TempDir = "" Then TempDirError = True
        ' The registry class answers a missing key or value with a text instead of failing
        If Left(m_UODir, 6) = "Error:" Or Left(URLBase, 6) = "Error:" Then
            InitError = True
            Exit Sub
        End If
        ' Either separator counts, so C:\UO and C:\UO\ both end up as C:\UO\.
        If Right(m_UODir, 1) <> "\" And Right(m_UODir, 1) <> "/" Then m_UODir &= "\"

        Try
            ' Any response counts as reachable; only a failure with no response at all, such as an
            ' unknown host or a refused connection, sets ConnError.
            Net.WebRequest.Create(URLBase).GetResponse().Close()
        Catch ex As Net.WebException When ex.Response IsNot Nothing
            ' An HTTP error status is still an answer from the server
        Catch
            ConnError = True
        End Try
    End Sub

    Public Function GetDirectory(ByVal Directory As DirectoryType) As String
        Select Case Directory
            Case DirectoryType.Temp
                Return m_TempDir
            Case DirectoryType.UO
                Return m_UODir
            Case DirectoryType.UOMusic
                Return m_UODir & "Music\"
            Case Else
                ' The Windows folder comes without a trailing separator, so one is added; TempDir
                ' already ends in one.
                Return m_WindowsDir & "\"
        End Select
    End Function

    ' The first line of the downloaded file
    Public Function Read(ByVal File As DownloadFile, ByRef Text As String, ByVal DeleteAfter As Boolean) As Boolean
        Dim Lines() As String = ReadLines(File, DeleteAfter)
        If Lines Is Nothing Then Return False
        ' An empty file gives "" instead of a failure.
        Text = If(Lines.Length > 0, Lines(0), "")
        Return True
    End Function

    ' Every non-empty line of the downloaded file
    Public Function Read(ByVal File As DownloadFile, ByRef Lines As Collection, ByVal DeleteAfter As Boolean) As Boolean
        ' Lines is only appended to, so the caller must pass a new or empty collection.
        Dim AllLines() As String = ReadLines(File, DeleteAfter)
        If AllLines Is Nothing Then Return False
        For Each Line As String In AllLines
            If Line <> "" Then Lines.Add(Line)
        Next
        Return True
    End Function

    Private Function ReadLines(ByVal File As DownloadFile, ByVal DeleteAfter As Boolean) As String()
        ' The file is saved under this name in its folder, so a later read of the same name
        ' overwrites it.
        Dim Path As String = GetDirectory(File.Directory) & File.FileName
        If Not Download(File) Then Return Nothing
        Try
            ' Assigning the function name sets the result; if the delete then fails, the Catch
            ' answers Nothing and the whole read counts as failed.
            ReadLines = IO.File.ReadAllLines(Path)
            If DeleteAfter Then IO.File.Delete(Path)
        Catch
            Return Nothing
        End Try
    End Function

    ' Lets the window go on painting, and tmrMessage animating, while the file comes in
    Private Function Download(ByVal File As DownloadFile) As Boolean
        Try
            Using Client As New Net.WebClient
                ' The download runs asynchronously while this thread loops on DoEvents, so the
                ' window stays responsive until the task completes.
                Dim Pending As Threading.Tasks.Task = Client.DownloadFileTaskAsync(File.URL, GetDirectory(File.Directory) & File.FileName)
                Do Until Pending.IsCompleted
                    Application.DoEvents()
                Loop
                ' Wait rethrows a failed download's exception, wrapped in an AggregateException,
                ' and the Catch turns it into False.
                Pending.Wait()
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub ShowStatus(ByVal Action As String, ByVal MaskName As String, ByVal FileName As String)
        ' strMessageBase holds the text that tmrMessage animates; "Downloading " with MaskName ""
        ' and FileName "map0.mul" gives "Downloading map0.mul".
        strMessageBase = Action & If(MaskName <> "", MaskName, FileName)
        If StatusControl IsNot Nothing Then StatusControl.Text = strMessageBase
        Application.DoEvents()
    End Sub

    Public Function VerifyFileVersionSilent(ByVal File As ObsiFile) As Boolean
        Dim Path As String = GetDirectory(File.Directory) & File.FileName
        Return IO.File.Exists(Path) AndAlso FileVersionInfo.GetVersionInfo(Path).FileVersion = File.Version
    End Function

    Public Function VerifyFileVersionVerbose(ByVal File As ObsiFile) As Boolean
        ShowStatus("Verifying ", File.MaskName, File.FileName)
        Return VerifyFileVersionSilent(File)
    End Function

    Public Function VerifyFileSizeVerbose(ByVal File As ObsiFile) As Boolean
        ShowStatus("Verifying ", File.MaskName, File.FileName)
        Dim Info As New IO.FileInfo(GetDirectory(File.Directory) & File.FileName)
        ' The length is compared as its decimal string, so a Size of "0005" never matches a 5-byte
        ' file.
        Return Info.Exists AndAlso Info.Length.ToString = File.Size
    End Function

    Public Function PatchFileVerbose(ByVal File As DownloadFile) As Boolean
        ShowStatus("Downloading ", File.MaskName, File.FileName)
        If Not Download(File) Then Return False
        ' Only a successful download sets HasPatched.
        HasPatched = True
        Return True
    End Function

    ' Runs a downloaded patch in the game folder and waits for it
    Public Function RunPatch(ByVal File As DownloadFile) As Boolean
        Dim Start As New ProcessStartInfo(GetDirectory(File.Directory) & File.FileName)
        Start.WorkingDirectory = GetDirectory(DirectoryType.UO)
        ' With UseShellExecute off the file is started directly as an executable, in the game
        ' folder as working directory.
        Start.UseShellExecute = False
        Try
            Using Patch As Process = Process.Start(Start)
                Patch.WaitForExit()
                ' Only exit code 0 counts as success; a patch that cannot start answers False
                ' through the Catch.
                Return Patch.ExitCode = 0
            End Using
        Catch
            Return False
        End Try
    End Function

End Module
