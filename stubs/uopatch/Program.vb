''' <summary>
''' Stand-in for a self-extracting game patch: writes the files embedded in it (map0.mul) into the
''' current folder, and exits with 0.
''' </summary>
Module Program
    Function Main() As Integer
        Dim Patch As Reflection.Assembly = GetType(Program).Assembly
        For Each Name As String In Patch.GetManifestResourceNames()
            Using Source As IO.Stream = Patch.GetManifestResourceStream(Name), Target As IO.Stream = IO.File.Create(Name)
                Source.CopyTo(Target)
            End Using
        Next
        Return 0
    End Function
End Module
