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
End Class
