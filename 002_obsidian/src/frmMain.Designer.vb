Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Friend WithEvents tmrMessage As System.Windows.Forms.Timer
    Friend WithEvents tmrLoad As System.Windows.Forms.Timer
    Friend WithEvents lblPatchMessage As System.Windows.Forms.Label

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmMain))
        Me.tmrMessage = New System.Windows.Forms.Timer(Me.components)
        Me.lblPatchMessage = New System.Windows.Forms.Label
        Me.tmrLoad = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'tmrMessage
        '
        Me.tmrMessage.Enabled = True
        Me.tmrMessage.Interval = 1000
        '
        'lblPatchMessage
        '
        Me.lblPatchMessage.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblPatchMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPatchMessage.Font = New System.Drawing.Font("Garamond", 14.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPatchMessage.ForeColor = System.Drawing.SystemColors.ControlLightLight
        Me.lblPatchMessage.Name = "lblPatchMessage"
        Me.lblPatchMessage.Size = New System.Drawing.Size(580, 35)
        Me.lblPatchMessage.TabIndex = 0
        Me.lblPatchMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tmrLoad
        '
        Me.tmrLoad.Interval = 1500
        '
        'frmMain
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(580, 35)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblPatchMessage})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "frmMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Obsidian Pre-Patcher by GM GarvaRio"
        Me.ResumeLayout(False)

    End Sub

End Class
