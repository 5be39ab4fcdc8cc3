Option Explicit On
Option Strict On
Public Module modMain

    Public strMessageBase As String
    ''' <summary>
    ''' Holds whichever dialog the current path shows; each error branch and the update branch
    ''' assign a new form here before calling ShowDialog.
    ''' </summary>
    Public MainForm As frmMain

    <STAThread()> _
    Sub Main()
        Dim f_DownloadFile As ObsiPatch.DownloadFile
        Dim f_ObsiFile As ObsiPatch.ObsiFile

        ' The four flags are cleared before InitializeObsidian runs, so the check below reacts
        ' only to errors raised during this start-up.
        ObsiPatch.InitError = False
        ObsiPatch.ConnError = False
        ObsiPatch.WinDirError = False
        ObsiPatch.TempDirError = False

        'Obsidian specific layer
        Call ObsiPatch.LoadProxySettings()
        ObsiPatch.InitializeObsidian()


        ' If several flags are set, each later If overwrites MainForm, so only the last matching
        ' message is shown; the temp-directory error takes precedence over all the others.
        If ObsiPatch.InitError = True Or ObsiPatch.ConnError = True Or ObsiPatch.WinDirError = True Or ObsiPatch.TempDirError = True Then ' Initialization error
            If ObsiPatch.InitError = True Then
                modMain.MainForm = New frmMain("Error locating Obsidian Registry entries. Please reinstall Obsidian.")
            End If
            If ObsiPatch.ConnError = True Then
                modMain.MainForm = New frmMain("Error connecting to patch server, please close and try again.")
            End If
            If ObsiPatch.WinDirError = True Then
                modMain.MainForm = New frmMain("Error determining the location of the windows directory.")
            End If
            If ObsiPatch.TempDirError = True Then
                modMain.MainForm = New frmMain("Error determining the location of the temp directory.")
            End If

            modMain.MainForm.ShowDialog()
            Exit Sub
        End If

        ' Process application/window events
        System.Windows.Forms.Application.DoEvents()

        ' Prepatch self and launch obsidianpatch.exe
        ' Download versionpatcher.txt from server
        Dim strNewVersion As String
        ' Fetches the patcher's expected version string from the server into a temp file named
        ' obsipatch.tmp.
        f_DownloadFile = New ObsiPatch.DownloadFile(ObsiPatch.URLBase & "versionpatcher.txt", ObsiPatch.DirectoryType.Temp, "obsipatch.tmp", "")
        ' On success strNewVersion holds the server version; a failed read falls through to the
        ' download error dialog at the end.
        If ObsiPatch.Read(f_DownloadFile, strNewVersion, True) Then
            ' Verify obsidianpatch.exe
            f_ObsiFile = New ObsiPatch.ObsiFile("obsidianpatch.exe", ObsiPatch.DirectoryType.UO, "", strNewVersion, "")
            ' A mismatch between the installed obsidianpatch.exe and the server version sends
            ' control to the update dialog instead of launching it.
            If ObsiPatch.VerifyFileVersionSilent(f_ObsiFile) = False Then
                f_DownloadFile = New ObsiPatch.DownloadFile(ObsiPatch.URLBase & "obsidianpatch.exe", ObsiPatch.DirectoryType.UO, "obsidianpatch.exe", "")
                modMain.MainForm = New frmMain
                ' StatusControl is pointed at the dialog's label before ShowDialog, so status text
                ' from ObsiPatch appears in the open dialog.
                ObsiPatch.StatusControl = modMain.MainForm.lblPatchMessage
                modMain.MainForm.ShowDialog()
                Exit Sub
            Else
                ' Already current, launch instantly

                Try
                    ' Write temporary file so patchlauncher knows preprocessing has been done
                    Try
                        ' The marker is written before the patcher starts; if writing fails, the
                        ' patcher is never launched.
                        FileOpen(1, ObsiPatch.GetDirectory(ObsiPatch.DirectoryType.Temp) & "hasprepatched.tmp", OpenMode.Output)
                        Print(1, "HasPatched")
                        FileClose(1)
                    Catch
                        modMain.MainForm = New frmMain("Error launching Obsidian patcher, please close and try again")
                        modMain.MainForm.ShowDialog()
                        Exit Sub
                    End Try
                    ' The relative name is resolved against the current working directory, not the
                    ' UO directory. If Start throws, the outer Catch shows the launch error;
                    ' otherwise End terminates the process at once.
                    Diagnostics.Process.Start("obsidianpatch.exe")

                    ' End application
                    End
                Catch
                    modMain.MainForm = New frmMain("Error launching Obsidian patcher, please close and try again")
                    modMain.MainForm.ShowDialog()
                End Try
            End If
        Else
            '  Stop, error connecting to download server

            modMain.MainForm = New frmMain("Error downloading patcher version info from server, please try again")
            modMain.MainForm.ShowDialog()
            Exit Sub
        End If

    End Sub

End Module
