''' <summary>
''' Stand-in for the game's loader, laid into the Windows folder as obsidian.exe: it only opens a
''' window titled as the game's client window is.
''' </summary>
Module Client
    Sub Main()
        Application.Run(New Form With {.Text = "Obsidian: T3A"})
    End Sub
End Module
