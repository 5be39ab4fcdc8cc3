Option Strict Off
Option Explicit On

Partial Public Class frmMain

    Const DebugMode As Boolean = False
    Public AFilePatched As Boolean = False
    Public p_Message As String
    Private HasActivated As Boolean

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Sub New(ByVal Message As String)
        MyBase.New()


        p_Message = Message

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = "Obsidian Pre-Patcher by GM GarvaRio" & "   v" & Application.ProductVersion
    End Sub

    Private Sub frmMain_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Only the first activation works: a later one, as when a dialog over this form closes, repeats nothing
        If HasActivated Then Exit Sub
        HasActivated = True

        ' Prepatch self and launch obsidianpatch.exe
        If p_Message = "" Then
            Dim f_DownloadFile As ObsiPatch.DownloadFile
            Dim f_ObsiFile As ObsiPatch.ObsiFile

            ' Download versionpatcher.txt from server
            Dim strNewVersion As String
            f_DownloadFile = New ObsiPatch.DownloadFile(ObsiPatch.URLBase & "versionpatcher.txt", ObsiPatch.DirectoryType.Temp, "obsipatch.tmp", "Obsidian patcher")
            If ObsiPatch.Read(f_DownloadFile, strNewVersion, True) Then
                ' Verify or patch obsidianpatch.exe
                f_ObsiFile = New ObsiPatch.ObsiFile("obsidianpatch.exe", ObsiPatch.DirectoryType.UO, "", strNewVersion, "")
                f_DownloadFile = New ObsiPatch.DownloadFile(ObsiPatch.URLBase & "obsidianpatch.exe", ObsiPatch.DirectoryType.UO, "obsidianpatch.exe", "Obsidian patcher")
                If ObsiPatch.VerifyFileVersionVerbose(f_ObsiFile) = True OrElse ObsiPatch.PatchFileVerbose(f_DownloadFile) = True Then
                    Try
                        ' Write temporary file so patchlauncher knows preprocessing has been done
                        Try
                            FileOpen(1, ObsiPatch.GetDirectory(ObsiPatch.DirectoryType.Temp) & "hasprepatched.tmp", OpenMode.Output)
                            Print(1, "HasPatched")
                            FileClose(1)
                        Catch
                            modMain.MainForm = New frmMain("Error launching Obsidian patcher, please close and try again")
                            modMain.MainForm.ShowDialog()
                            Exit Sub
                        End Try


                        Diagnostics.Process.Start("obsidianpatch.exe")

                        ' End application
                        End
                    Catch
                        lblPatchMessage.Text = "Error launching Obsidian patcher, please close and try again"
                    End Try

                Else
                    '  Stop, error patching self, output error
                    lblPatchMessage.Text = "Error patching the Obsidian patcher, please try again"

                End If
            Else
                '  Stop, error connecting to download server
                lblPatchMessage.Text = "Error downloading patcher version info from server, please try again"

            End If
        Else
            lblPatchMessage.Text = p_Message
        End If

    End Sub

    Private Sub tmrLoad_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrLoad.Tick
        tmrLoad.Enabled = False
    End Sub


    Private Sub tmrMessage_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMessage.Tick
        Select Case lblPatchMessage.Text
            Case strMessageBase
                lblPatchMessage.Text = strMessageBase & "."
            Case strMessageBase & "."
                lblPatchMessage.Text = strMessageBase & ".."
            Case strMessageBase & ".."
                lblPatchMessage.Text = strMessageBase & "..."
            Case strMessageBase & "..."
                lblPatchMessage.Text = strMessageBase & "...."
            Case strMessageBase & "...."
                lblPatchMessage.Text = strMessageBase & "....."
            Case strMessageBase & "....."
                lblPatchMessage.Text = strMessageBase
        End Select
        System.Windows.Forms.Application.DoEvents()
    End Sub

End Class
