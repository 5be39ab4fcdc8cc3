Option Explicit On 

Imports System.Diagnostics.Process

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Inits
#Region " Windows Form Designer generated code " 'Form Inits

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    'Constants
    Private Const DebugMode = False
    ''' <summary>
    ''' Counts passes of VerifyFiles in btnLaunch_Click that succeeded. It is reset before each
    ''' launch attempt, and together with HasPatched it limits the patch loop to three rounds.
    ''' </summary>
    Public PatchCount As Byte

    ''' <summary>
    ''' The button text also serves as the form's state. btnLaunch_Click compares btnLaunch.Text
    ''' against these constants and strErrorMessage to decide what a click does, so changing a
    ''' constant's wording changes only the display, but the comparisons must stay exact.
    ''' </summary>
    Public Const strCheckForPatches As String = "Check for New Patches and &Launch Obsidian"
    Public Const strUserIsOfflineMessage As String = "You do not appear to be online, please &try again"

    ''' <summary>
    ''' When the button shows this text, a click ends the application instead of retrying.
    ''' </summary>
    Public Const strOutOfDate As String = "Your client is outdated, please visit the website to get the latest patch!"

    Public Const strStatusOffline As String = "Failure to ping Obsidian Server. Try to login, but it might be down."
    Public Const strStatusError As String = "Error: Can't ping Obsidian, your network protocols may be out of date"

    ''' <summary>
    ''' NewsDownloaded and BottomDownloaded are set by the browsers' DocumentComplete handlers and
    ''' polled by the wait loops in LoadTheShiot. HasVoted is set only when the bottom browser lands
    ''' on one fixed page.
    ''' </summary>
    Dim HasVoted As Boolean = False
    Dim NewsDownloaded As Boolean = False
    Dim BottomDownloaded As Boolean = False
    Private strIPAddress As String
    Private strPort As String
    Private strLoginFileName As String

    ''' <summary>
    ''' Stays Nothing until tmrProcessCheck finds the client window. btnLaunch_Click waits on this
    ''' field before it closes the form.
    ''' </summary>
    Private ActualUOClient As System.Diagnostics.Process
    ''' <summary>
    ''' Filled from unapproved.txt just before launch and read on every tick of tmrProcessCheck, so
    ''' it must be loaded before that timer is enabled.
    ''' </summary>
    Dim UnapprovedCollection As New Collection()

#Region "Main" 'main sub calls, status and patch checking
    'Sub to actually start updating!
    Private Sub LoadTheShiot()
        'Set lblServerStatus and btnLauch
        lblServerStatus.Text = ""
        lblServerStatus.Visible = True

        ' tmrMessage animates dots onto strMessageBase, so each progress message is written to
        ' both strMessageBase and the button to keep the animation matching the text.
        strMessageBase = "Please wait while patcher verifies that Obsidian is online"

        btnLaunch.Text = strMessageBase
        btnLaunch.Visible = True

        'Get login
        If GetLogin() = False Then Exit Sub

        'Delete obsiconn if exists
        Dim FileToDel As New System.IO.FileInfo(strLoginFileName)

        ' The loop body runs once: it exits the loop after a successful delete and exits the sub
        ' on an exception. It removes the login file that GetLogin just wrote; btnLaunch_Click
        ' calls GetLogin again to rewrite it before launch.
        Do
            Try
                If FileToDel.Exists = True Then System.IO.File.Delete(strLoginFileName)
                Exit Do
            Catch
                strErrorMessage = "Error deleting old login information, please try again"
                btnLaunch.Text = strErrorMessage
                Exit Sub
            End Try
        Loop

        'Ping tester
        Try
            ' PingTest only updates lblServerStatus, and its result is ignored here. Any exception
            ' it raises is shown as strStatusError, and loading carries on.
            PingTest(strIPAddress, strPort)
        Catch
            lblServerStatus.Text = strStatusError
        End Try

        ' Pumps messages so the status label repaints before the blocking downloads that follow.
        Application.DoEvents()

        'Get website list
        Dim dfWebsites As New DownloadFile(URLBase + "websites.txt", DirectoryType.Temp, "obsiweb.tmp", "")
        Dim WebsiteArray As New Collection

        'Verify
        If Read(dfWebsites, WebsiteArray, True) = False Then
            strErrorMessage = "Error downloading website URL's from patch server, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Sub
        End If

        Dim strURLNews As String
        Dim strURLBottom As String

        Try
            ' If the list has fewer than two lines, Item throws, and the catch turns that into an
            ' error message.
            strURLNews = CStr(WebsiteArray.Item(1))
            strURLBottom = CStr(WebsiteArray.Item(2))
        Catch
            strErrorMessage = "Error reading website URL's, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Sub
        End Try

        'Load up website
        strMessageBase = "Loading Obsidian server status, please wait"
        btnLaunch.Text = strMessageBase

        ' The flag is cleared before Navigate so that an earlier page load cannot end the wait
        ' early. The loop below pumps messages until wbBottom_DocumentComplete sets it, with no
        ' timeout, so a page that never completes keeps the form in this loop.
        BottomDownloaded = False
        wbBottom.Navigate(strURLBottom)
        wbBottom.Visible = True

        'Wait for it to download
        Do
            Application.DoEvents()
        Loop While BottomDownloaded <> True

        ' Pages are loaded one after another: news loading only starts once the status page has
        ' completed.
        strMessageBase = "Loading Obsidian news, please wait"
        btnLaunch.Text = strMessageBase

        NewsDownloaded = False
        wbNews.Navigate(strURLNews)
        wbNews.Visible = True

        'Wait for it to download
        Do
            Application.DoEvents()
        Loop While NewsDownloaded <> True

        ' The button returns to strCheckForPatches and is enabled only after both pages have
        ' loaded, which is the state btnLaunch_Click needs before it starts patching.
        btnLaunch.Text = strCheckForPatches
        btnLaunch.Enabled = True

    End Sub

    Private Function GetLogin() As Boolean
        'Get web login
        Dim dfLogin As New DownloadFile(URLBase + "connect.txt", DirectoryType.Temp, "obsicon.tmp", "")
        Dim LoginCollection As New Collection
        If Read(dfLogin, LoginCollection, True) = False Then
            strErrorMessage = "Error downloading login information from patch server, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Function
        End If
        Dim strLoginFileData As String
        Try
            strLoginFileName = CStr(LoginCollection.Item(1))
            strLoginFileData = CStr(LoginCollection.Item(2))
            ' Print writes the data without adding a line ending. File number 1 is hard-coded, so
            ' no other file may be open on that number here.
            FileOpen(1, strLoginFileName, OpenMode.Output)
            Print(1, strLoginFileData)
            FileClose(1)
        Catch
            strErrorMessage = "Error reading login information, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Function
        End Try

        'Separate out data
        strIPAddress = Mid(strLoginFileData, InStr(strLoginFileData, "=") + 1, Len(strLoginFileData) - InStr(strLoginFileData, "=") - 5)
        strPort = Microsoft.VisualBasic.Right(strLoginFileData, 4)
        Return True
    End Function

    ''' <summary>
    ''' Returns True only when the port check passes, Open succeeds and the first ping is not -1.
    ''' Every other path updates the label and returns False, including the paths that end with Exit
    ''' Function, which return the default value.
    ''' </summary>
    Private Function PingTest(ByVal IPAddress As String, ByVal Port As String) As Boolean
        'Open new class instance for pinging
        Dim myCPing As New CPing

        'Set hostname, try pinging
        myCPing.HostName = IPAddress
        If (myCPing.HostName = "") OrElse Not myCPing.VerifyPort(strPort) Then
            lblServerStatus.Text = strStatusOffline
            Exit Function
        End If

        myCPing.HostName = IPAddress

        If (myCPing.HostName <> "") Then
            Dim dblAveragePing As Double

            ' A failed Open is reported as the user being offline. A failed first ping is reported
            ' as the server being down.
            If myCPing.Open() = True Then
                Dim dblPing As Double = myCPing.Ping()
                If dblPing <> -1 Then
                    Dim dblPing1 As Double = myCPing.Ping()
                    Dim dblPing2 As Double = myCPing.Ping()
                    Dim dblPing3 As Double = myCPing.Ping()
                    Dim dblPing4 As Double = myCPing.Ping()
                    ' Five pings are averaged and rounded to whole milliseconds. For example, 40,
                    ' 42, 38, 41 and 44 sum to 205, which gives 41ms.
                    dblAveragePing = System.Math.Round((dblPing + dblPing1 + dblPing2 + dblPing3 + dblPing4) / 5, 0)
                    lblServerStatus.Text = "Server Online - Average ping to server: " & dblAveragePing & "ms"
                    Return True
                Else
                    lblServerStatus.Text = strStatusOffline
                    Return False
                End If
            Else
                lblServerStatus.Text = strUserIsOfflineMessage
                Return False
            End If
        Else
            Exit Function
        End If

    End Function

    'Here's the logic actually accessing subs to update
    Private Function VerifyFiles() As Boolean

        'Patch prepatcher
        Dim dfPrePatcher As New DownloadFile(URLBase + "versionprepatcher.txt", DirectoryType.Temp, "obsiprepatch.tmp", "")
        Dim strPrePatcherVersion As String

        'Verify
        If Read(dfPrePatcher, strPrePatcherVersion, True) = False Then
            strErrorMessage = "Error downloading pre-patcher version file from server, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Function
        End If

        Dim ofPrePatcher As New ObsiFile("obsidian.exe", DirectoryType.UO, "", strPrePatcherVersion, "")
        Dim dfPrePatcherOBSI As New DownloadFile(URLBase + "obsidian.exe", DirectoryType.UO, "obsidian.exe", "Obsidian pre-patcher")

        ' A version mismatch ends this pass whether the download succeeds or not. After a
        ' successful patch the user must restart through the new obsidian.exe.
        If VerifyFileVersionVerbose(ofPrePatcher) = False Then
            If PatchFileVerbose(dfPrePatcherOBSI) = False Then
                strErrorMessage = "Error patching Obsidian pre-patcher, please try again"
                btnLaunch.Text = strErrorMessage
            Else
                'Prepatcher successful
                btnLaunch.Text = "Finished patching obsidian.exe, please close and launch obsidian.exe again"
            End If
            Exit Function
        End If
        ' This form never creates the marker; it only requires it here and deletes it on close.
        ' Without the marker, patching stops with a request to start from obsidian.exe.
        Dim FileToCheck As New System.IO.FileInfo(GetDirectory(DirectoryType.Temp) & "hasprepatched.tmp")
        If FileToCheck.Exists = False Then
            btnLaunch.Text = "Please start patching process from obsidian.exe not obsidianpatch.exe"
            Exit Function
        End If

        'Get versions
        Dim dfVersions As New DownloadFile(URLBase + "versions.txt", DirectoryType.Temp, "obsiver.tmp", "")
        Dim versionscollection As New Collection

        'Verify download
        If Read(dfVersions, versionscollection, True) = False Then
            strErrorMessage = "Error downloading version data from patch server, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Function
        End If

        Dim filecollection As New Collection
        Dim patchcollection As New Collection

        'Get a collection of all the files we want to patch
        Dim strVerdataSize As String
        Dim FirstSpace As Integer
        Dim SecondSpace As Integer
        Dim ThirdSpace As Integer
        Dim strFile As String
        Dim strDirectory As String
        Dim strSize As String
        Dim strURL As String
        Dim strFileName As String
        Dim ofUO As ObsiFile

        ' The first line that is neither blank nor a "//" comment holds the expected verdata.mul
        ' size. Each later line is "file directory size url", split at its first three spaces. For
        ' example, "art.mul UO 123456 srv/p/art.exe" gives file art.mul, directory UO, size 123456
        ' and URL srv/p/art.exe.
        For Each Line As String In versionscollection
            If Not (Line = "" Or Line = " ") Then
                If Not Mid(Line, 1, 2) = "//" Then
                    If strVerdataSize = "" Then
                        strVerdataSize = Line
                    Else
                        FirstSpace = InStr(Line, " ")
                        SecondSpace = InStr(Mid(Line, FirstSpace + 1), " ") + FirstSpace
                        ThirdSpace = InStr(Mid(Line, SecondSpace + 1), " ") + SecondSpace

                        strFile = Mid(Line, 1, FirstSpace - 1)
                        strDirectory = Mid(Line, FirstSpace + 1, SecondSpace - FirstSpace - 1)
                        strSize = Mid(Line, SecondSpace + 1, ThirdSpace - SecondSpace - 1)
                        strURL = Mid(Line, ThirdSpace + 1)

                        ' Each data line adds one entry to filecollection and one to
                        ' patchcollection, so the same index pairs a file with its patch. A
                        ' directory outside the three cases adds whatever ofUO already holds.
                        Select Case strDirectory
                            Case "UO"
                                ofUO = New ObsiFile(strFile, DirectoryType.UO, strSize, "", "")
                            Case "UOMusic"
                                ofUO = New ObsiFile(strFile, DirectoryType.UOMusic, strSize, "", "")
                            Case "Win"
                                ofUO = New ObsiFile(strFile, DirectoryType.Windows, strSize, "", "")
                        End Select
                        filecollection.Add(ofUO)

                        'Get the patch's file name, after the last slash of strURL
                        Dim LastSlash As Integer = 0
                        Dim Slash As Integer = 0
                        ' Finds the last "/" by scanning forward from each slash found. For
                        ' srv/p/art.exe, LastSlash becomes 4, then 6, so the file name is art.exe.
                        ' A URL with no slash is used whole.
                        Do
                            Slash = InStr(Mid(strURL, LastSlash + 1), "/")
                            If Slash = 0 Then Exit Do
                            LastSlash += Slash
                        Loop
                        strFileName = Mid(strURL, LastSlash + 1)

                        Dim dfUO As New DownloadFile(strURL, DirectoryType.Temp, strFileName, strFileName)

                        'Add to patchcollection
                        patchcollection.Add(dfUO)

                    End If
                End If
            End If
        Next

        'Now that we have allllllllll thats worth patching, let's go!
        'A verdata.mul of another size is an outdated client
        Dim ofVerdata = New ObsiFile("verdata.mul", DirectoryType.UO, strVerdataSize, "", "")
        If VerifyFileSizeVerbose(ofVerdata) = False Then
            btnLaunch.Text = strOutOfDate
            Exit Function
        End If

        ' Collections are 1-based. Only files whose size check fails are downloaded and run, and
        ' the first download or run failure stops the pass. The error names the patch's MaskName,
        ' or its FileName when MaskName is empty.
        For i As Integer = 1 To filecollection.Count
            If VerifyFileSizeVerbose(filecollection.Item(i)) = False Then
                If PatchFileVerbose(patchcollection.Item(i)) = False Then
                    If patchcollection.Item(i).MaskName = "" Then
                        strErrorMessage = "Error downloading patch for " & patchcollection.Item(i).FileName & ", please try again"
                    Else
                        strErrorMessage = "Error downloading patch for " & patchcollection.Item(i).MaskName & ", please try again"
                    End If
                    btnLaunch.Text = strErrorMessage
                    Exit Function
                Else
                    If RunPatch(patchcollection.Item(i)) = False Then
                        If patchcollection.Item(i).MaskName = "" Then
                            strErrorMessage = "Error patching " & patchcollection.Item(i).FileName & ", please try again"
                        Else
                            strErrorMessage = "Error patching " & patchcollection.Item(i).MaskName & ", please try again"
                        End If
                        btnLaunch.Text = strErrorMessage
                        Exit Function
                    End If
                End If
            End If
        Next

        Return True
    End Function
#End Region

#Region "Sub button click handlers, basic functions that aren't in modTimers"

    'Delete temp dir
    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Removing the marker on close means the next run must again be started through
        ' obsidian.exe before VerifyFiles passes.
        Dim FileToDel As New System.IO.FileInfo(GetDirectory(DirectoryType.Temp) & "hasprepatched.tmp")
        If FileToDel.Exists = True Then System.IO.File.Delete(GetDirectory(DirectoryType.Temp) & "hasprepatched.tmp")
    End Sub

    'Close form
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click

        'Just a simple exit..
        Me.Close()

    End Sub

    'Handle button click functions
    Private Sub btnLaunch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLaunch.Click
        'Check for button type/function
        If btnLaunch.Text = strOutOfDate Then End

#Region "Redownloading and travel text..."
        'Redownload data!
        If ((btnLaunch.Text = strErrorMessage) And (wbBottom.Visible = False)) Or btnLaunch.Text = strUserIsOfflineMessage Then
            LoadTheShiot()
            Exit Sub
        End If
#End Region

        ' Any other text is a progress message, so clicks made while work is under way are
        ' ignored.
        If btnLaunch.Text <> strCheckForPatches And btnLaunch.Text <> strErrorMessage Then Exit Sub

        strMessageBase = "Now verifying Obsidian files, please wait"
        btnLaunch.Text = strMessageBase

        Application.DoEvents()

        ' VerifyFiles is repeated while a pass reports HasPatched, so patched files are checked
        ' again. Three successful passes that all patched give up. For example, passes one and two
        ' patch and loop, and pass three patches again, so PatchCount is 3 and the loop stops.
        PatchCount = 0
        Do
            HasPatched = False
            If VerifyFiles() = True Then
                'Let the patching roll!
                PatchCount += 1
            Else
                Exit Sub
            End If
            If PatchCount = 3 And HasPatched = True Then
                btnLaunch.Text = "Attempted to patch 3 times and failed, please close and restart patching"
                Exit Sub
            End If
        Loop While HasPatched = True

        'Get strUnapproved
        Dim dfUnapproved As New DownloadFile(URLBase + "unapproved.txt", DirectoryType.Temp, "obsua.tmp", "")
        ' The list is replaced on every launch so that tmrProcessCheck never works from a stale
        ' list.
        UnapprovedCollection = New Collection

        If Read(dfUnapproved, UnapprovedCollection, True) = False Then
            strErrorMessage = "Error recieving the list of unapproved processes, please try again"
            btnLaunch.Text = strErrorMessage
            Exit Sub

        End If

        'Start download/patch of obsidian.exe
        strMessageBase = "Now launching Obsidian, please wait"
        btnLaunch.Text = strMessageBase

        Application.DoEvents()

        'Get web login
        If GetLogin() = False Then Exit Sub

        ' The loader is started from the Windows directory that this object reports, not from the
        ' UO directory used while patching.
        Dim cytedor As New cytedorWindowsDirectories

        'using namespace to open obsidian loader
        Me.Visible = False

        Dim openextractor As System.Diagnostics.Process = Start(cytedor.WindowsDir & "\obsidian.exe")

        ' Enabling the timer starts the window scan. The loop then waits until a client window is
        ' recorded or the loader process exits, and only after that are the login file deleted and
        ' the form closed.
        tmrProcessCheck.Enabled = True

        Do
            Application.DoEvents()
        Loop While ActualUOClient Is Nothing AndAlso Not openextractor.HasExited

        'Delete obsiconn.txt
        System.IO.File.Delete(strLoginFileName)

        Me.Close()

    End Sub

    ''' <summary>
    ''' Also records whether the status browser has reached one particular page, by comparing its
    ''' exact URL.
    ''' </summary>
    Private Sub wbBottom__DocumentComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles wbBottom.DocumentComplete
        BottomDownloaded = True

        If Me.wbBottom.LocationURL = "http://www.gamesites200.com/ultimaonline/" Then HasVoted = True

    End Sub

    Private Sub wbNews_DocumentComplete(ByVal sender As Object, ByVal e As AxSHDocVw.DWebBrowserEvents2_DocumentCompleteEvent) Handles wbNews.DocumentComplete
        NewsDownloaded = True
    End Sub

#End Region

#Region "Timer function subs and clicks"

    ''' <summary>
    ''' Disables itself on the first tick, so each time it is enabled it fires once.
    ''' </summary>
    Private Sub tmrExtractWait_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrExtractWait.Tick
        tmrExtractWait.Enabled = False
    End Sub

    ''' <summary>
    ''' Fades the form in by 0.05 per tick and calls LoadTheShiot once the opacity reaches 1. Error
    ''' flags stop the fade and show the form at full opacity. When several flags are set, the later
    ''' checks overwrite the text, so the temp directory message wins.
    ''' </summary>
    Private Sub tmrLoading_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLoading.Tick
        If InitError = True Or ConnError = True Or WinDirError = True Or TempDirError = True Then

            Me.Opacity = 1

            'Shut down everything

            tmrLoading.Enabled = False

            If InitError = True Then
                btnLaunch.Text = "Error locating Obsidian Registry entries. Please reinstall Obsidian."
            End If

            If ConnError = True Then
                btnLaunch.Text = "Error connecting to patch server, please close and try again."
            End If

            If WinDirError = True Then
                btnLaunch.Text = "Error determining the location of the windows directory."
            End If

            If TempDirError = True Then
                btnLaunch.Text = "Error determining the location of the temp directory."
            End If

            btnLaunch.Visible = True

            Exit Sub
        End If

        If Me.Opacity < 1 Then Me.Opacity += 0.05

        If Me.Opacity = 1 Then
            tmrLoading.Enabled = False
            LoadTheShiot()
        End If

    End Sub

    ''' <summary>
    ''' Cycles zero to five dots after strMessageBase. Text that is not built from strMessageBase,
    ''' such as an error, matches no case and stays unchanged, which stops the animation.
    ''' </summary>
    Private Sub tmrMessage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMessage.Tick
        Select Case btnLaunch.Text
            Case strMessageBase
                btnLaunch.Text = strMessageBase & "."
            Case strMessageBase & "."
                btnLaunch.Text = strMessageBase & ".."
            Case strMessageBase & ".."
                btnLaunch.Text = strMessageBase & "..."
            Case strMessageBase & "..."
                btnLaunch.Text = strMessageBase & "...."
            Case strMessageBase & "...."
                btnLaunch.Text = strMessageBase & "....."
            Case strMessageBase & "....."
                btnLaunch.Text = strMessageBase
        End Select
        Application.DoEvents()
    End Sub

#End Region

#Region "Check those suckas..."
    ''' <summary>
    ''' On each tick, every process with a window title is checked against the unapproved list. A
    ''' title containing any non-blank entry gets the process killed, and kill failures are ignored.
    ''' Because the match uses Like, the characters ?, # and [ in an entry act as pattern
    ''' characters. The first window whose title starts with the 13-character prefix is recorded as
    ''' the client after WaitForInputIdle returns.
    ''' </summary>
    Private Sub tmrProcessCheck_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrProcessCheck.Tick
        'First, find flow the shiot for the processes
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses()
        For Each Process As System.Diagnostics.Process In processes
            Application.DoEvents()
            If Process.MainWindowTitle = "" Then Continue For
            Dim SN As String
            For Each SN In UnapprovedCollection
                If Trim(SN) = "" Then Continue For
                If Process.MainWindowTitle Like "*" & SN & "*" Then
                    Try
                        Process.Kill()
                    Catch
                        'Nothing
                    End Try
                End If
            Next

            'If any other UOClients arent already loaded, and the title is Obsidian:
            If (ActualUOClient Is Nothing) AndAlso Microsoft.VisualBasic.Left(Process.MainWindowTitle, 13) = "Obsidian: T3A" Then
                Process.WaitForInputIdle()
                ActualUOClient = Process
            End If
        Next

    End Sub

#End Region

End Class
