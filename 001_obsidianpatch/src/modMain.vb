''' <summary>
''' Starts the patcher: loads proxy and Obsidian settings into shared module state, then runs
''' frmMain with btnLaunch as StatusControl.
''' </summary>
Public Module modMain

    Public strMessageBase As String
    Public strErrorMessage As String

    <STAThread()> _
    Sub Main()
        Dim MainForm As frmMain

        'Obsidian specific layer
        Call LoadProxySettings()
        InitializeObsidian()

        MainForm = New frmMain
        StatusControl = MainForm.btnLaunch
        Application.Run(MainForm)
    End Sub

End Module
