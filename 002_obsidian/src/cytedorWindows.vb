' Works out which Windows release is running and formats it as text, alongside a helper class that
' reads the Windows, system and temp folder paths. The constructor calls GetVersionExA once, first
' with the short structure and then, for major version 4.0 and 5, with the extended one. It turns
' the major, minor, product type and a SysWoW64 check into a Versions code stored in m_ID. Every
' public property reads only these cached structures, so the values are fixed for the object's
' lifetime. The version check relies on the Directories field, which is built before the
' constructor body runs.
Imports System.Runtime.InteropServices

Public Class cytedorWindows
#Region "Win32 Imports"

    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    ''' <summary>
    ''' Both declarations bind the same GetVersionExA entry point with different layouts; the API
    ''' fills as much as the Size field announces, so the short layout gets only the basic fields
    ''' and the long one adds service pack, suite and product type.
    ''' </summary>
    Private Declare Function GetVersion Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVersionInfo) As Integer
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVersionInfoEX) As Integer

#End Region

#Region "Structures and Enumerations"

    ''' <summary>
    ''' Field order and sizes must match the native layout exactly, since the API writes into it by
    ''' offset; Info holds a 128-character ANSI text.
    ''' </summary>
    Private Structure OSVersionInfo
        Public Size As Integer
        Public Major As Integer
        Public Minor As Integer
        Public Build As Integer
        Public Platform As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=128), VBFixedString(128)> Public Info As String
    End Structure
    Private Structure OSVersionInfoEX
        Public Size As Integer
        Public Major As Integer
        Public Minor As Integer
        Public Build As Integer
        Public Platform As Integer
        <MarshalAs(UnmanagedType.ByValTStr, sizeconst:=128), VBFixedString(128)> Public Info As String
        Public ServicePackMajor As Short
        Public ServicePackMinor As Short
        Public SuiteMask As Short
        Public ProductType As Byte
        Public Reserved As Byte
    End Structure
    ''' <summary>
    ''' The enum mixes product type codes, which are compared with ProductType, and suite bit flags,
    ''' which are masked against SuiteMask; values overlap (NT_WORKSTATION and SUITE_SMALLBUSINESS
    ''' are both 1), so each must only be tested in its own field.
    ''' </summary>
    Private Enum ProductTypes
        [NT_WORKSTATION] = &H1
        [NT_DOMAIN_CONTROLLER] = &H2
        [NT_SERVER] = &H3
        [WORKSTATION_NT] = &H40000000

        [SUITE_SMALLBUSINESS] = &H1
        [SUITE_ENTERPRISE] = &H2
        [SUITE_TERMINAL] = &H10
        [SUITE_DATACENTER] = &H80
        [SUITE_SINGLEUSERTS] = &H100

        [SUITE_PERSONAL] = &H200
        [SUITE_BLADE] = &H400
    End Enum
    ''' <summary>
    ''' m_ID keeps 0, which is not in this list, when no case matches, for example 4.0 on platform 1
    ''' or any major version above 5.
    ''' </summary>
    Public Enum Versions As Byte
        W98 = 1
        WME = 2
        WNT = 3
        W2k = 4
        WXP32 = 5
        WXP64 = 6
        WS0332 = 7
        WS0364 = 8
    End Enum
#End Region

#Region "Subclasses"

    ''' <summary>
    ''' Field initializers run before the body of Sub New, so WindowsDir is already filled when the
    ''' constructor builds the SysWoW64 path.
    ''' </summary>
    Public Directories As New cytedorWindowsDirectories
    Public Registry As New cytedorWindowsRegistry

#End Region

#Region "Private Members"

    Private m_VersionInfo As OSVersionInfo
    Private m_VersionInfoEX As OSVersionInfoEX
    Private m_ID As Byte

#End Region

    Public Sub New()
        ' GetVersionExA reads Size to pick the layout it fills; Len counts five Integers (20
        ' bytes) plus the 128-character fixed string.
        m_VersionInfo.Size = Len(m_VersionInfo)
        ' Decoding runs only when the call returns exactly 1; otherwise all fields stay zero, ID
        ' is 0 and Version reads "0.0".
        If GetVersion(m_VersionInfo) = 1 Then
            Dim isWOW As Boolean

            Select Case m_VersionInfo.Major
                Case 4 ' 95, 98, ME, NT 4.0 (ME is 4.90)
                    Select Case m_VersionInfo.Minor
                        Case 0
                            ' Windows 95 is 4.0 too, on the Windows platform (1), not NT (2)
                            If m_VersionInfo.Platform = 2 Then m_ID = Versions.WNT
                            ' Only the extended call supplies ProductType, which the ProductType
                            ' property later uses to tell NT 4.0 Workstation from Server.
                            m_VersionInfoEX.Size = Len(m_VersionInfoEX)
                            GetVersionEx(m_VersionInfoEX)
                        Case 10
                            m_ID = Versions.W98
                        Case 90
                            m_ID = Versions.WME
                    End Select
                Case 5
                    ' The extended call runs only for major version 5 and for 4.0. On other
                    ' versions m_VersionInfoEX stays all zero, so ServicePack returns "" and the
                    ' suite tests find no bits set. Size is 148 + 3 Shorts + 2 Bytes = 156.
                    m_VersionInfoEX.Size = Len(m_VersionInfoEX)
                    If GetVersionEx(m_VersionInfoEX) = 1 Then
                        ' Dir returns an empty string when the file is absent, so isWOW is True
                        ' only if, for example, C:\WINDOWS\SysWoW64\explorer.exe exists.
                        isWOW = (Dir(Directories.WindowsDir & "\SysWoW64\explorer.exe") <> vbNullString)
                        ' Minor is taken from the extended structure, which repeats the same
                        ' version fields as the short one.
                        Select Case m_VersionInfoEX.Minor
                            Case 0
                                m_ID = Versions.W2k
                            Case 1
                                If isWOW Then
                                    m_ID = Versions.WXP64
                                Else
                                    m_ID = Versions.WXP32
                                End If
                            Case 2
                                If isWOW Then
                                    ' A 5.2 system with SysWoW64 counts as XP 64-bit when it
                                    ' reports a workstation product type, and as Server 2003
                                    ' 64-bit otherwise.
                                    If m_VersionInfoEX.ProductType = ProductTypes.NT_WORKSTATION Then
                                        m_ID = Versions.WXP64
                                    Else
                                        m_ID = Versions.WS0364
                                    End If
                                Else
                                    m_ID = Versions.WS0332
                                End If
                        End Select
                    End If
            End Select
        End If
    End Sub

#Region "Public Properties"

    Public ReadOnly Property ID() As Byte
        Get
            ID = m_ID
        End Get
    End Property
    Public ReadOnly Property Version() As String
        Get
            ' Str puts a leading space before positive numbers, so Trim is needed: major 5 and
            ' minor 1 give "5.1".
            Version = Str(m_VersionInfo.Major).Trim & "." & Str(m_VersionInfo.Minor).Trim
        End Get
    End Property
    Public ReadOnly Property Build() As String
        Get
            Build = Str(m_VersionInfo.Build).Trim
        End Get
    End Property
    Public ReadOnly Property ProductType() As String
        Get
            Select Case m_VersionInfo.Major
                Case 4
                    Select Case m_VersionInfo.Minor
                        Case 0
                            ' For 4.0 on platform 1 the extended call still ran but its result is
                            ' not checked here, so ProductType depends on what the API wrote.
                            If m_VersionInfoEX.ProductType = ProductTypes.NT_WORKSTATION Then Return "Workstation"
                            If m_VersionInfoEX.ProductType = ProductTypes.NT_SERVER Then Return "Server"
                            Return ""
                        Case 10
                            ' A 4.10 system is labelled "SE" when Info, after trimming, starts
                            ' with "A".
                            If Mid(Trim(m_VersionInfo.Info), 1, 1) = "A" Then Return "SE"
                    End Select
                Case 5
                    If m_VersionInfoEX.ProductType = ProductTypes.NT_WORKSTATION Then
                        ' Suite bits are masked: a SuiteMask of &H300 And &H200 gives &H200, so
                        ' the result is "Personal".
                        If (m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_PERSONAL) = ProductTypes.SUITE_PERSONAL Then Return "Personal"
                        Return "Professional"
                    End If
                    ' Servers and domain controllers share one naming path; minor 0 selects the
                    ' older labels, any other minor the newer ones, with Datacenter checked before
                    ' Enterprise.
                    If m_VersionInfoEX.ProductType = ProductTypes.NT_SERVER Or m_VersionInfoEX.ProductType = ProductTypes.NT_DOMAIN_CONTROLLER Then
                        If m_VersionInfo.Minor = 0 Then
                            If (m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_DATACENTER) = ProductTypes.SUITE_DATACENTER Then Return "Datacenter Server"
                            If (m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_ENTERPRISE) = ProductTypes.SUITE_ENTERPRISE Then Return "Advanced Server"
                            Return "Server"
                        Else
                            If (m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_DATACENTER) = ProductTypes.SUITE_DATACENTER Then Return "Windows.Net Datacenter Server"
                            If (m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_ENTERPRISE) = ProductTypes.SUITE_ENTERPRISE Then Return "Windows.NET Enterprise Server"
                            Return "Server"
                        End If
                    End If
            End Select
            Return ""
        End Get
    End Property
    Private ReadOnly Property HasServicePack() As Boolean
        Get
            ' Only major 5 reports a service pack.
            If m_VersionInfo.Major = 5 AndAlso m_VersionInfoEX.ServicePackMajor <> 0 Then Return True
            Return False
        End Get
    End Property
    Public ReadOnly Property ServicePack() As String
        Get
            If HasServicePack Then
                ' ServicePackMajor 2 with minor 0 gives "2"; major 1 with minor 1 gives "1.1".
                ServicePack = Str(m_VersionInfoEX.ServicePackMajor).Trim & IIf(m_VersionInfoEX.ServicePackMinor > 0, "." & Str(m_VersionInfoEX.ServicePackMinor).Trim, "")
            Else
                ServicePack = ""
            End If
        End Get
    End Property
    Public ReadOnly Property ShortName() As String
        Get
            ' Maps the code from the constructor to display text; an ID of 0 matches no case.
            Select Case m_ID
                Case Versions.W98
                    Return "Windows 98"
                Case Versions.WME
                    Return "Windows ME"
                Case Versions.WNT
                    Return "Windows NT4"
                Case Versions.W2k
                    Return "Windows 2000"
                Case Versions.WXP32
                    Return "Windows XP 32-bit"
                Case Versions.WS0332
                    Return "Windows Sever 2003 32-bit"
                Case Versions.WXP64
                    Return "Windows XP 64-bit"
                Case Versions.WS0364
                    Return "Windows Sever 2003 64-bit"
            End Select
        End Get
    End Property
    Public ReadOnly Property LongName() As String
        Get
            ' Each part adds its own trailing space, so a result reads like "Windows XP 32-bit
            ' Professional v5.1 Build 2600 Service Pack 2", and empty ProductType or ServicePack
            ' parts are left out.
            LongName = ""
            LongName &= ShortName & " "
            If ProductType <> "" Then LongName &= ProductType & " "
            LongName &= "v" & Version & " "
            LongName &= "Build " & Build
            If ServicePack <> "" Then LongName &= " Service Pack " & ServicePack
        End Get
    End Property

#End Region

End Class

''' <summary>
''' Reads the three folder paths once when constructed and returns the cached strings afterwards.
''' </summary>
Public Class cytedorWindowsDirectories
#Region "Win32 Imports"

    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

#End Region

#Region "Private Members"

    Private m_WindowsDir As String
    Private m_WindowsSys As String
    Private m_WindowsTemp As String

#End Region

    Public Sub New()
        Dim WholeBuffer As String

        ' A 255-character buffer of NULs is passed, and the API writes the path into it followed
        ' by a terminating NUL.
        WholeBuffer = New String(Chr(0), 255)

        GetWindowsDirectory(WholeBuffer, 255)
        ' InStr is 1-based, so Left keeps the path plus its NUL and the next line drops that last
        ' character: "C:\WINDOWS" has its NUL at 11, Left gives 11 characters, then 10 remain. If
        ' nothing was written, the first NUL is at 1 and the result is "".
        WholeBuffer = Left(WholeBuffer, InStr(WholeBuffer, Chr(0)))
        m_WindowsDir = Left(WholeBuffer, WholeBuffer.Length - 1)

        WholeBuffer = New String(Chr(0), 255)

        GetSystemDirectory(WholeBuffer, 255)
        WholeBuffer = Left(WholeBuffer, InStr(WholeBuffer, Chr(0)))
        m_WindowsSys = Left(WholeBuffer, WholeBuffer.Length - 1)

        WholeBuffer = New String(Chr(0), 255)

        ' GetTempPath takes the length before the buffer, the reverse of the two calls above; its
        ' path usually ends with a backslash, unlike the other two.
        GetTempPath(255, WholeBuffer)
        WholeBuffer = Left(WholeBuffer, InStr(WholeBuffer, Chr(0)))
        m_WindowsTemp = Left(WholeBuffer, WholeBuffer.Length - 1)
    End Sub

#Region "Public Properties"

    Public ReadOnly Property WindowsDir() As String
        Get
            WindowsDir = m_WindowsDir
        End Get
    End Property
    Public ReadOnly Property SystemDir() As String
        Get
            SystemDir = m_WindowsSys
        End Get
    End Property
    Public ReadOnly Property TempDir() As String
        Get
            TempDir = m_WindowsTemp
        End Get
    End Property

#End Region

End Class
