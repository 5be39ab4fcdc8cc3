Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents tmrLoading As System.Windows.Forms.Timer
    Friend WithEvents wbNews As AxSHDocVw.AxWebBrowser
    Friend WithEvents btnClose As System.Windows.Forms.PictureBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Public WithEvents lblServerStatus As System.Windows.Forms.Label
    Friend WithEvents tmrMessage As System.Windows.Forms.Timer
    Friend WithEvents tmrProcessCheck As System.Windows.Forms.Timer
    Friend WithEvents wbBottom As AxSHDocVw.AxWebBrowser
    Friend WithEvents btnLaunch As System.Windows.Forms.Button
    Friend WithEvents tmrExtractWait As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.tmrLoading = New System.Windows.Forms.Timer(Me.components)
        Me.wbNews = New AxSHDocVw.AxWebBrowser
        Me.btnClose = New System.Windows.Forms.PictureBox
        Me.lblVersion = New System.Windows.Forms.Label
        Me.lblServerStatus = New System.Windows.Forms.Label
        Me.tmrMessage = New System.Windows.Forms.Timer(Me.components)
        Me.tmrProcessCheck = New System.Windows.Forms.Timer(Me.components)
        Me.wbBottom = New AxSHDocVw.AxWebBrowser
        Me.btnLaunch = New System.Windows.Forms.Button
        Me.tmrExtractWait = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'tmrLoading
        '
        Me.tmrLoading.Enabled = True
        Me.tmrLoading.Interval = 50
        '
        'wbNews
        '
        Me.wbNews.Location = New System.Drawing.Point(10, 30)
        Me.wbNews.Name = "wbNews"
        Me.wbNews.Size = New System.Drawing.Size(620, 290)
        Me.wbNews.TabIndex = 0
        Me.wbNews.Visible = False
        '
        'btnClose
        '
        Me.btnClose.BackColor = System.Drawing.Color.DarkRed
        Me.btnClose.Location = New System.Drawing.Point(612, 6)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(18, 18)
        Me.btnClose.TabIndex = 1
        Me.btnClose.TabStop = False
        '
        'lblVersion
        '
        Me.lblVersion.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblVersion.Location = New System.Drawing.Point(10, 6)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(300, 18)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "Obsidian patcher v" & Application.ProductVersion
        '
        'lblServerStatus
        '
        Me.lblServerStatus.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblServerStatus.Location = New System.Drawing.Point(10, 400)
        Me.lblServerStatus.Name = "lblServerStatus"
        Me.lblServerStatus.Size = New System.Drawing.Size(620, 20)
        Me.lblServerStatus.TabIndex = 3
        Me.lblServerStatus.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lblServerStatus.Visible = False
        '
        'tmrMessage
        '
        Me.tmrMessage.Enabled = True
        Me.tmrMessage.Interval = 1000
        '
        'tmrProcessCheck
        '
        Me.tmrProcessCheck.Interval = 1000
        '
        'wbBottom
        '
        Me.wbBottom.Location = New System.Drawing.Point(10, 325)
        Me.wbBottom.Name = "wbBottom"
        Me.wbBottom.Size = New System.Drawing.Size(620, 70)
        Me.wbBottom.TabIndex = 4
        Me.wbBottom.Visible = False
        '
        'btnLaunch
        '
        Me.btnLaunch.Location = New System.Drawing.Point(10, 425)
        Me.btnLaunch.Name = "btnLaunch"
        Me.btnLaunch.Size = New System.Drawing.Size(620, 40)
        Me.btnLaunch.TabIndex = 5
        Me.btnLaunch.Visible = False
        '
        'tmrExtractWait
        '
        Me.tmrExtractWait.Interval = 1000
        '
        'frmMain
        '
        Me.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.ClientSize = New System.Drawing.Size(640, 475)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.btnLaunch, Me.wbBottom, Me.lblServerStatus, Me.lblVersion, Me.btnClose, Me.wbNews})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "frmMain"
        Me.Opacity = 0
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Obsidian Patcher"
        Me.ResumeLayout(False)

    End Sub
End Class
