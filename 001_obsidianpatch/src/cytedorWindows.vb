''' <summary>
''' Reads the running Windows version once, in the constructor, and turns it into a numeric ID and
''' display strings. New sets each structure's Size, calls GetVersionExA through one of two
''' declarations (basic or extended layout), and maps major, minor, platform and a 64-bit check into
''' m_ID. The properties only read the stored structures: Version, Build and ServicePack format
''' numbers, ProductType reads the product-type and suite bits, and LongName joins all of these with
''' ShortName. The Directories field is built by its initializer before the body of New runs, and
''' the 64-bit check depends on that.
''' </summary>
Public Class cytedorWindows
#Region "DLLs"
    ''' <summary>
    ''' Holds both product-type codes and suite-mask bits, so some values repeat (1 and 2 each
    ''' appear twice). The code only compares numbers, and it tests the SUITE_ bits with And.
    ''' </summary>
    Private Enum ProductTypes As Integer
        NT_WORKSTATION = 1
        NT_DOMAIN_CONTROLLER = 2
        NT_SERVER = 3
        WORKSTATION_NT = &H40000000
        SUITE_SMALLBUSINESS = 1
        SUITE_ENTERPRISE = 2
        SUITE_TERMINAL = 16
        SUITE_DATACENTER = 128
        SUITE_SINGLEUSERTS = 256
        SUITE_PERSONAL = 512
        SUITE_BLADE = 1024
    End Enum
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    ''' <summary>
    ''' Both declarations bind the same GetVersionExA entry point. The structure passed, and its
    ''' Size field, decide whether the extended fields are filled.
    ''' </summary>
    Private Declare Function GetVersion Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVersionInfo) As Integer
    Private Declare Function GetVersionEx Lib "kernel32" Alias "GetVersionExA" (ByRef lpVersionInformation As OSVersionInfoEX) As Integer
#End Region
#Region "Properties"
    Private m_VersionInfo As OSVersionInfo
    ''' <summary>
    ''' Five Integers followed by a fixed 128-character string. VBFixedString keeps that length, so
    ''' Len reports the full structure size.
    ''' </summary>
    Private Structure OSVersionInfo
        Dim Size As Integer
        Dim Major As Integer
        Dim Minor As Integer
        Dim Build As Integer
        Dim Platform As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> _
        Dim Info As String
    End Structure

    Private m_VersionInfoEX As OSVersionInfoEX
    Private Structure OSVersionInfoEX
        Dim Size As Integer
        Dim Major As Integer
        Dim Minor As Integer
        Dim Build As Integer
        Dim Platform As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=128), VBFixedString(128)> _
        Dim Info As String
        Dim ServicePackMajor As Short
        Dim ServicePackMinor As Short
        Dim SuiteMask As Short
        Dim ProductType As Byte
        Dim Reserved As Byte
    End Structure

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
    ''' <summary>
    ''' Stays 0 when no branch in New matches, for example 4.0 on the non-NT platform, or a major
    ''' version above 5.
    ''' </summary>
    Private m_ID As Byte = 0
    Public ReadOnly Property ID() As Byte
        Get
            Return Me.m_ID
        End Get
    End Property

    ''' <summary>
    ''' Str puts a leading space before non-negative numbers, hence Trim: Major 5 and Minor 1 give
    ''' "5.1".
    ''' </summary>
    Public ReadOnly Property Version() As String
        Get
            Return Str(Me.m_VersionInfo.Major).Trim & "." & Str(Me.m_VersionInfo.Minor).Trim
        End Get
    End Property

    Public ReadOnly Property Build() As String
        Get
            Return Str(Me.m_VersionInfo.Build).Trim
        End Get
    End Property

    ''' <summary>
    ''' For major 4.0 and 5 it reads the extended product type and suite mask. Other combinations,
    ''' such as 4.90, reach the final Return "".
    ''' </summary>
    Public ReadOnly Property ProductType() As String
        Get
            Select Case Me.m_VersionInfo.Major
                Case 4
                    Select Case Me.m_VersionInfo.Minor
                        Case 0
                            Select Case Me.m_VersionInfoEX.ProductType
                                Case ProductTypes.NT_WORKSTATION : Return "Workstation"
                                Case ProductTypes.NT_SERVER : Return "Server"
                                Case Else : Return ""
                            End Select
                        Case 10
                            ' On 4.10, an "A" at the start of the trimmed Info text (" A ") returns
                            ' "SE"; any other text falls through to "".
                            If Mid$(Trim(Me.m_VersionInfo.Info), 1, 1) = "A" Then Return "SE"
                    End Select
                Case 5
                    Select Case Me.m_VersionInfoEX.ProductType
                        Case ProductTypes.NT_WORKSTATION
                            If (Me.m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_PERSONAL) = ProductTypes.SUITE_PERSONAL Then Return "Personal" Else Return "Professional"
                        Case ProductTypes.NT_DOMAIN_CONTROLLER, ProductTypes.NT_SERVER
                            If Me.m_VersionInfo.Minor = 0 Then
                                ' Datacenter is tested before Enterprise, so a mask of 130 (128 +
                                ' 2) returns "Datacenter Server".
                                If (Me.m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_DATACENTER) = ProductTypes.SUITE_DATACENTER Then Return "Datacenter Server"
                                If (Me.m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_ENTERPRISE) = ProductTypes.SUITE_ENTERPRISE Then Return "Advanced Server"
                                Return "Server"
                            Else
                                ' Any minor other than 0 takes the Windows.NET names, checked in
                                ' the same Datacenter-then-Enterprise order.
                                If (Me.m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_DATACENTER) = ProductTypes.SUITE_DATACENTER Then Return "Windows.Net Datacenter Server"
                                If (Me.m_VersionInfoEX.SuiteMask And ProductTypes.SUITE_ENTERPRISE) = ProductTypes.SUITE_ENTERPRISE Then Return "Windows.NET Enterprise Server"
                                Return "Server"
                            End If
                    End Select
            End Select
            Return ""
        End Get
    End Property

    Private ReadOnly Property HasServicePack() As Boolean
        Get
            ' Service pack data is read only for major version 5.
            Return Me.m_VersionInfo.Major = 5 AndAlso Me.m_VersionInfoEX.ServicePackMajor <> 0
        End Get
    End Property

    ''' <summary>
    ''' Gives "2" for major 2, minor 0, and "1.1" for major 1, minor 1. IIf evaluates both branches,
    ''' and both are harmless here.
    ''' </summary>
    Public ReadOnly Property ServicePack() As String
        Get
            If Me.HasServicePack = True Then
                Return Str(Me.m_VersionInfoEX.ServicePackMajor).Trim & IIf(Me.m_VersionInfoEX.ServicePackMinor > 0, "." & Str(Me.m_VersionInfoEX.ServicePackMinor).Trim, "")
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' An ID of 0 matches no Case, so the getter returns Nothing.
    ''' </summary>
    Public ReadOnly Property ShortName() As String
        Get
            Select Case Me.m_ID
                Case Versions.W98 : Return "Windows 98"
                Case Versions.WME : Return "Windows ME"
                Case Versions.WNT : Return "Windows NT4"
                Case Versions.W2k : Return "Windows 2000"
                Case Versions.WXP32 : Return "Windows XP 32-bit"
                Case Versions.WS0332 : Return "Windows Sever 2003 32-bit"
                Case Versions.WXP64 : Return "Windows XP 64-bit"
                Case Versions.WS0364 : Return "Windows Sever 2003 64-bit"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Builds the result in the property's implicit return variable, for example "Windows XP 32-bit
    ''' Professional v5.1 Build 1234 Service Pack 2". ProductType and ServicePack are each computed
    ''' twice: once to test and once to append.
    ''' </summary>
    Public ReadOnly Property LongName() As String
        Get
            LongName = ""
            LongName &= Me.ShortName & " "

            If Me.ProductType <> "" Then LongName &= Me.ProductType & " "

            LongName &= "v" & Me.Version & " "

            LongName &= "Build " & Me.Build

            If Me.ServicePack <> "" Then LongName &= " Service Pack " & Me.ServicePack
        End Get
    End Property
#End Region
#Region "Variables"
    Public Directories As New cytedorWindowsDirectories
    Public Registry As New cytedorWindowsRegistry
#End Region
#Region "Subs"
    Sub New()

        'Operating System Version Information
        Me.m_VersionInfo.Size = Len(Me.m_VersionInfo)
        ' Size must be set before the call, because the API reads it to tell which layout it
        ' received. The branches below run only when the call returns 1.
        If GetVersion(Me.m_VersionInfo) = 1 Then
            Select Case Me.m_VersionInfo.Major
                Case 4
                    Select Case Me.m_VersionInfo.Minor
                        Case 0
                            ' Windows 95 is 4.0 too, on the Windows platform (1), not NT (2)
                            If Me.m_VersionInfo.Platform = 2 Then Me.m_ID = Versions.WNT
                            ' Fills the extended structure so that ProductType can read the
                            ' workstation or server code for 4.0.
                            Me.m_VersionInfoEX.Size = Len(Me.m_VersionInfoEX)
                            GetVersionEx(Me.m_VersionInfoEX)
                        Case 10 : Me.m_ID = Versions.W98
                        Case 90 : Me.m_ID = Versions.WME
                    End Select

                Case 5
                    ' The extended structure has its own size and is filled only for major version
                    ' 5 and for 4.0, so on other versions its fields stay zero.
                    Me.m_VersionInfoEX.Size = Len(Me.m_VersionInfoEX)
                    If GetVersionEx(Me.m_VersionInfoEX) = 1 Then

                        Dim Is64Bit As Boolean
                        ' The system counts as 64-bit when explorer.exe exists under SysWoW64 in
                        ' the Windows directory. Dir returns "" when the file is absent.
                        Is64Bit = Dir(Me.Directories.WindowsDir & "\SysWoW64\explorer.exe") <> ""

                        ' Branches on the Minor field of the extended structure, which the call
                        ' just above filled.
                        Select Case Me.m_VersionInfoEX.Minor
                            Case 0
                                Me.m_ID = Versions.W2k

                            Case 1
                                If Is64Bit = False Then
                                    Me.m_ID = Versions.WXP32
                                Else
                                    Me.m_ID = Versions.WXP64
                                End If

                            Case 2
                                If Is64Bit = False Then
                                    Me.m_ID = Versions.WS0332
                                Else
                                    ' On 64-bit Windows, 5.2 also covers XP; a workstation
                                    ' product type separates it from Server 2003.
                                    If Me.m_VersionInfoEX.ProductType = ProductTypes.NT_WORKSTATION Then
                                        Me.m_ID = Versions.WXP64
                                    Else
                                        Me.m_ID = Versions.WS0364
                                    End If
                                End If

                        End Select
                    End If

            End Select
        End If
    End Sub
#End Region
End Class
#Region "Directories Class"
Public Class cytedorWindowsDirectories
    Private Declare Function GetTempPath Lib "kernel32" Alias "GetTempPathA" (ByVal nBufferLength As Integer, ByVal lpBuffer As String) As Integer
    Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer
    Private Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Integer) As Integer

    Private m_WindowsDir As String
    Public ReadOnly Property WindowsDir() As String
        Get
            Return Me.m_WindowsDir
        End Get
    End Property
    Private m_WindowsSys As String
    Public ReadOnly Property SystemDir() As String
        Get
            Return Me.m_WindowsSys
        End Get
    End Property
    Private m_WindowsTemp As String
    Public ReadOnly Property TempDir() As String
        Get
            Return Me.m_WindowsTemp
        End Get
    End Property

    ''' <summary>
    ''' Each path is read into a 255-character buffer of nulls. The API writes the path and a
    ''' terminator, and the text is then cut at the first null.
    ''' </summary>
    Sub New()
        Dim Buffer As String
        'Get windows directory
        Buffer = New String(Chr(0), 255)
        GetWindowsDirectory(Buffer, 255)

        'Trim extra characters
        Buffer = Left(Buffer, InStr(Buffer, vbNullChar))
        ' Left kept the null too, so one more character is dropped. "C:\WINDOWS" followed by nulls
        ' gives InStr 11, Left 11, then 10 characters. A buffer the API left untouched gives InStr
        ' 1 and an empty string.
        Me.m_WindowsDir = Left$(Buffer, Len(Buffer) - 1)

        'Get Windows system directory
        Buffer = New String(Chr(0), 255)
        GetSystemDirectory(Buffer, 255)

        'Trim extra characters
        Buffer = Left(Buffer, InStr(Buffer, vbNullChar))
        Me.m_WindowsSys = Left$(Buffer, Len(Buffer) - 1)


        'Windows temp directory
        Buffer = New String(Chr(0), 255)
        GetTempPath(255, Buffer)

        'Trim extra characters
        Buffer = Left(Buffer, InStr(Buffer, vbNullChar))
        ' The path from GetTempPath ends with a backslash, and it is kept, unlike the other two
        ' directories.
        Me.m_WindowsTemp = Left$(Buffer, Len(Buffer) - 1)

    End Sub
End Class
#End Region
