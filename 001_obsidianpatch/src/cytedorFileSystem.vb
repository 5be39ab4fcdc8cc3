' Lists every file under a folder tree as File values, and sorts the machine's drive letters by
' kind. FileSet clears its collection, then ListAllFilesInAllSubDirs walks the tree depth-first:
' it adds a File for each file in a folder before it descends into each sub-folder. File splits a
' full path at its last backslash into a folder and a name, and can test the name against 8.3
' length limits. The Drives object fills its per-kind collections of roots such as "D:\" once,
' when it is created, and its CD-ROM methods send text commands to a listed drive.
Partial Public Class cytedorFileSystem
    Public Drives As New cytedorFileSystemDrives
#Region "File Set"
    Private m_FileSet As New Collection
    Public Function FileSet(ByVal StartingDir As String) As Collection
        ' A new Collection is made on each call, so a collection returned earlier keeps its own
        ' items.
        m_FileSet = New Collection
        ListAllFilesInAllSubDirs(StartingDir)
        Return m_FileSet
    End Function
    ' Adds every file in Dir and all its sub-folders, joined with "\" so that File splits them
    Private Sub ListAllFilesInAllSubDirs(ByVal Dir As String)
        ' Trailing separators are dropped so the joins below add exactly one backslash: "C:\Data\"
        ' becomes "C:\Data".
        Dir = Dir.TrimEnd("\"c, "/"c)
        For Each FileName As String In IO.Directory.GetFiles(Dir)
            m_FileSet.Add(New File(Dir & "\" & IO.Path.GetFileName(FileName)))
        Next
        For Each SubDir As String In IO.Directory.GetDirectories(Dir)
            ListAllFilesInAllSubDirs(Dir & "\" & IO.Path.GetFileName(SubDir))
        Next
    End Sub
#End Region
#Region "Structures"
    Public Structure File
#Region "Constructors"
        Sub New(ByVal Name As String, ByVal Path As String)
            Me.m_Name = Name
            Me.m_Path = Path
        End Sub
        ''' <summary>
        ''' Scans backwards for the last backslash. For "C:\a\b.txt" (length 10) it stops at I = 5,
        ''' giving Path "C:\a\" with its backslash and Name "b.txt". With no backslash, both fields
        ''' stay Nothing.
        ''' </summary>
        Sub New(ByVal FullPath As String)
            For I As Integer = 0 To FullPath.Length - 1
                If FullPath.Chars(FullPath.Length - 1 - I) = "\" Then
                    Me.m_Path = FullPath.Substring(0, FullPath.Length - I)
                    Me.m_Name = FullPath.Substring(FullPath.Length - I, I)
                    Exit For
                End If
            Next
        End Sub
#End Region
#Region "Properties"
        Private m_Path As String
        Public ReadOnly Property Path() As String
            Get
                Return Me.m_Path
            End Get
        End Property
        Private m_Name As String
        Public ReadOnly Property Name() As String
            Get
                Return Me.m_Name
            End Get
        End Property
        Public ReadOnly Property FullPath() As String
            Get
                Return Me.m_Path & Me.m_Name
            End Get
        End Property
        ''' <summary>
        ''' Splits the name at its first dot and needs 1 to 8 characters before the dot and at most
        ''' 3 after it. "README.TXT" gives 6 and 3, so True. "archive.tar.gz" leaves "tar.gz" (6
        ''' characters), so False. ".profile" has an empty base, so False. With no dot, FE stays
        ''' Nothing, whose Len is 0.
        ''' </summary>
        Public ReadOnly Property EightDotThree() As Boolean
            Get
                Dim FN As String, FE As String
                Dim Dot As Byte = InStr(1, Me.m_Name, ".")

                If Dot > 0 Then
                    FN = Mid$(Me.m_Name, 1, Dot - 1)
                    FE = Mid$(Me.m_Name, Dot + 1)
                Else
                    FN = Me.m_Name
                End If

                If Len(FN) > 8 Or Len(FN) < 1 Or Len(FE) > 3 Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
#End Region
    End Structure
#End Region
End Class
#Region "Drive Management Class"
Public Class cytedorFileSystemDrives
#Region "DLLs"
    Private Enum DriveType As Byte
        Unknown = 0
        Available = 1
        Removable = 2
        FixedDisk = 3
        Network = 4
        CDROM = 5
        RAMDisk = 6
    End Enum
    Private Declare Function mciSendString Lib "winmm.dll" Alias "mciSendStringA" (ByVal lpstrCommand As String, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpstrReturnString As String, ByVal uReturnLength As Integer, ByVal hwndCallback As Integer) As Integer
    Private Declare Function GetDriveType Lib "kernel32" Alias "GetDriveTypeA" (ByVal nDrive As String) As Integer
#End Region
#Region "Properties"
    Private m_RemovableDisks As New Collection
    Public ReadOnly Property RemovableDisks() As Collection
        Get
            Return Me.m_RemovableDisks
        End Get
    End Property


    Private m_FixedDisks As New Collection
    Public ReadOnly Property FixedDisks() As Collection
        Get
            Return Me.m_FixedDisks
        End Get
    End Property

    Private m_NetworkShares As New Collection
    Public ReadOnly Property NetworkShares() As Collection
        Get
            Return Me.m_NetworkShares
        End Get
    End Property

    Private m_CDROMs As New Collection
    Public ReadOnly Property CDROMs() As Collection
        Get
            Return Me.m_CDROMs
        End Get
    End Property

    Private m_RAMDisks As New Collection
    Public ReadOnly Property RAMDisks() As Collection
        Get
            Return Me.m_RAMDisks
        End Get
    End Property
#End Region
#Region "Subs"
    ''' <summary>
    ''' Probes each letter root with GetDriveType and appends the root string to the matching
    ''' collection, so letters stay in alphabetical order within each kind. Codes 0 and 1 skip the
    ''' letter through Finish.
    ''' </summary>
    Sub New()
        Dim Kind As Int16
        Dim Path As String
        For Letter As Int16 = 65 To 91
            Path = Chr(Letter) & ":\"
            Kind = GetDriveType(Path)
            Select Case Kind
                Case DriveType.Unknown : GoTo Finish
                Case DriveType.Available : GoTo Finish
                Case DriveType.Removable : Me.m_RemovableDisks.Add(Path)
                Case DriveType.FixedDisk : Me.m_FixedDisks.Add(Path)
                Case DriveType.Network : Me.m_NetworkShares.Add(Path)
                Case DriveType.CDROM : Me.m_CDROMs.Add(Path)
                Case DriveType.RAMDisk : Me.m_RAMDisks.Add(Path)
            End Select
Finish:
        Next
    End Sub
#End Region
#Region "Functions"
    ''' <summary>
    ''' Index is zero-based and Collection is one-based, hence Index + 1. "E:\" gives device "E:"
    ''' opened as alias "DriveE", which the door command then uses. MCI results are not read, so
    ''' True only means at least one CD-ROM was listed.
    ''' </summary>
    Public Function CDROM_Open(Optional ByVal Index As Byte = 0) As Boolean
        If Me.m_CDROMs.Count = 0 Then Return False
        Dim Alias_ As String = "Drive" & Left(Me.m_CDROMs.Item(Index + 1), 1)
        Dim Result As String = Nothing
        Call mciSendString("open " & Left(Me.m_CDROMs.Item(Index + 1), 2) & " type cdaudio alias " & Alias_ & " wait", Result, 0, 0)
        Call mciSendString("set " & Alias_ & " door open", Nothing, 0, 0)
        Return True
    End Function
    ''' <summary>
    ''' Addresses the alias built the same way as in CDROM_Open, so it acts on a device opened
    ''' there. The door command must come before close, because close releases the alias.
    ''' </summary>
    Public Function CDROM_Close(Optional ByVal Index As Byte = 0) As Boolean
        If Me.m_CDROMs.Count = 0 Then Return False
        Dim Alias_ As String = "Drive" & Left(Me.m_CDROMs.Item(Index + 1), 1)
        Call mciSendString("set " & Alias_ & " door closed", Nothing, 0, 0)
        Call mciSendString("close " & Alias_, Nothing, 0, 0)
        Return True
    End Function
#End Region
End Class
#End Region
