''' <summary>
''' Wraps the ANSI registry API and reports failures as text. Every method returns a String whose
''' content is either the result or a message starting "Error: " or "Incorrect Format:", so callers
''' must tell them apart by that prefix. The handle, return code and buffers are instance fields,
''' and each call overwrites what the previous one left.
''' </summary>
Public Class cytedorWindowsRegistry
    ' ***************************************************************
    '  Win32 Constants
    ' ***************************************************************
    '  Registry Value Types
    Private Const REG_NONE As Short = 0
    Private Const REG_SZ As Short = 1
    Private Const REG_EXPAND_SZ As Short = 2
    Private Const REG_BINARY As Short = 3
    Private Const REG_DWORD As Short = 4
    Private Const REG_DWORD_LITTLE_ENDIAN As Short = 4
    Private Const REG_DWORD_BIG_ENDIAN As Short = 5
    Private Const REG_LINK As Short = 6
    Private Const REG_MULTI_SZ As Short = 7
    Private Const REG_RESOURCE_LIST As Short = 8
    Private Const REG_FULL_RESOURCE_DESCRIPTOR As Short = 9
    Private Const REG_RESOURCE_REQUIREMENTS_LIST As Short = 10

    ' Registry Specific Access Rights - from WinNT.h
    Private Const KEY_QUERY_VALUE As Integer = 1
    Private Const KEY_SET_VALUE As Integer = 2
    Private Const KEY_CREATE_SUB_KEY As Integer = 4
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = 8
    Private Const KEY_NOTIFY As Integer = 16
    Private Const KEY_CREATE_LINK As Integer = 32

    ' Standard Access Rights
    Private Const READ_CONTROL As Integer = 131072
    Private Const WRITE_DAC As Integer = 262144
    Private Const WRITE_OWNER As Integer = 524288
    Private Const SYNCHRONIZE As Integer = 1048576
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = 983040
    Private Const STANDARD_RIGHTS_READ As Integer = READ_CONTROL
    Private Const STANDARD_RIGHTS_WRITE As Integer = READ_CONTROL
    Private Const STANDARD_RIGHTS_EXECUTE As Integer = READ_CONTROL
    ''' <summary>
    ''' Combines to 131072 + 1 + 8 + 16 = 131097 (&amp;H20019).
    ''' </summary>
    Private Const KEY_READ As Integer = STANDARD_RIGHTS_READ Or KEY_QUERY_VALUE Or KEY_ENUMERATE_SUB_KEYS Or KEY_NOTIFY

    ''' <summary>
    ''' Combines to 2 + 4 + 131072 = 131078 (&amp;H20006).
    ''' </summary>
    Private Const KEY_WRITE As Integer = KEY_SET_VALUE Or KEY_CREATE_SUB_KEY Or STANDARD_RIGHTS_WRITE

    Private Const KEY_EXECUTE As Integer = KEY_READ
    ' ***************************************************************
    '  Win32 API Stuff
    ' ***************************************************************
    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByVal ulOptions As Integer, ByVal samDesired As Integer, ByRef phkResult As Integer) As Integer
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Integer) As Integer
    Private Declare Function RegCreateKey Lib "advapi32.dll" Alias "RegCreateKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String, ByRef phkResult As Integer) As Integer
    Private Declare Function RegDeleteKey Lib "advapi32.dll" Alias "RegDeleteKeyA" (ByVal hKey As Integer, ByVal lpSubKey As String) As Integer
    ''' <summary>
    ''' A ByVal String is marshalled as a buffer the API writes into. It must be sized before the
    ''' call, and lpcbData carries its length in and the byte count out.
    ''' </summary>
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" _
            Alias "RegQueryValueExA" (ByVal hKey As Integer, _
             ByVal lpValueName As String, _
             ByVal lpReserved As Integer, _
             ByRef lpType As Integer, _
             ByVal lpData As String, _
             ByRef lpcbData As Integer) As Integer

    ''' <summary>
    ''' Same export as RegQueryValueEx, declared again so lpData can be an Integer passed by
    ''' reference and receive a DWORD directly.
    ''' </summary>
    Private Declare Function RegQueryValueExA Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal lpReserved As Integer, ByRef lpType As Integer, ByRef lpData As Integer, ByRef lpcbData As Integer) As Integer
    Private Declare Function RegSetValueEx Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByVal lpData As String, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' Same export as RegSetValueEx, declared with an Integer passed by reference so a DWORD's 4
    ''' bytes are sent.
    ''' </summary>
    Private Declare Function RegSetValueExA Lib "advapi32.dll" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Integer, ByVal cbData As Integer) As Integer
    ''' <summary>
    ''' Aliases RegSetValueExA with a Byte passed by reference so a byte array's first element can
    ''' be handed over.
    ''' </summary>
    Private Declare Function RegSetValueExB Lib "advapi32.dll" Alias "RegSetValueExA" (ByVal hKey As Integer, ByVal lpValueName As String, ByVal Reserved As Integer, ByVal dwType As Integer, ByRef lpData As Byte, ByVal cbData As Integer) As Integer

    ' ***************************************************************
    '  Win32 Structures
    ' ***************************************************************
    Private Structure FILETIME
        Dim lLowDateTime As Integer
        Dim lHighDateTime As Integer
    End Structure

    ' ***************************************************************
    '  Local Enums and Constants
    ' ***************************************************************
    Private Const DisplayErrorMsg As Boolean = False
    Private Enum RegErrors As Short
        ERROR_SUCCESS = 0
        ERROR_BADDB = 1009
        ERROR_BADKEY = 1010
        ERROR_CANTOPEN = 1011
        ERROR_CANTREAD = 1012
        ERROR_CANTWRITE = 1013
        ERROR_PRIVILEGE_NOT_HELD = 1314
        ERROR_OUTOFMEMORY = 14
        ERROR_INVALID_PARAMETER = 87
        ERROR_ACCESS_DENIED = 5
        ERROR_NO_MORE_ITEMS = 259
        ERROR_MORE_DATA = 234 '(0XEA)
    End Enum

    ' ***************************************************************
    '  Local Variables
    ' ***************************************************************
    ' Working variables
    Private hKey As Integer
    Private MainKeyHandle As Integer
    Private rtn As Integer
    ' Variables used with RegSetValueEx and RegQueryValueEx
    Private lBuffer As Integer
    Private sBuffer As String
    Private lBufferSize As Integer
    ' Variable used with RegSetValueExB
    Private lDataSize As Integer
    Private ByteArray() As Byte
    ' ***************************************************************
    '  Begin Code
    ' ***************************************************************
    ' ***************************************************************
    '  ParseKey        Parses the KeyName into the Key and SubKey
    '                  components.
    '  Arguments       KeyName - (ByRef, String) Full name of Key
    '                  KeyHandle - (ByRef, Integer) Numeric Key
    '  Returns         Error Message or vbNullString
    ' ***************************************************************
    Private Function ParseKey(ByRef Keyname As String, ByRef Keyhandle As Integer) As String
        ' rtn is reused here as the position of the first backslash. For
        ' "HKEY_CURRENT_USER\Software\App" it is 18, the root is the first 17 characters and
        ' Keyname becomes "Software\App".
        rtn = InStr(Keyname, "\")
        If Not (Left(Keyname, 5) = "HKEY_") Or Right(Keyname, 1) = "\" Then
            ParseKey = "Incorrect Format:" & vbLf & vbLf & Keyname
        ElseIf rtn = 0 Then
            Keyhandle = GetMainKeyHandle(Keyname)
            Keyname = ""
        Else
            Keyhandle = GetMainKeyHandle(Left(Keyname, rtn - 1))
            Keyname = Right(Keyname, Keyname.Length - rtn)
        End If
        ' A root that is no known HKEY_ name has no handle
        If ParseKey = vbNullString And Keyhandle = 0 Then ParseKey = "Error: " & ErrorMsg(RegErrors.ERROR_BADKEY)
    End Function
    ' ***************************************************************
    '  GetMainKeyHandle    Returns the numeric Key Handle for the
    '                      supplied key name.
    '  Arguments           MainKeyName - (ByRef, String) Text name of Key
    '  Returns             Numeric Key Handle
    ' ***************************************************************
    Private Function GetMainKeyHandle(ByRef MainKeyName As String) As Integer
        Select Case MainKeyName
            Case "HKEY_CLASSES_ROOT"
                ' These are the predefined Win32 root handles. As 32-bit Integer literals they are
                ' negative, for example &H80000001 is -2147483647.
                GetMainKeyHandle = &H80000000
            Case "HKEY_CURRENT_USER"
                GetMainKeyHandle = &H80000001
            Case "HKEY_LOCAL_MACHINE"
                GetMainKeyHandle = &H80000002
            Case "HKEY_USERS"
                GetMainKeyHandle = &H80000003
            Case "HKEY_PERFORMANCE_DATA"
                GetMainKeyHandle = &H80000004
            Case "HKEY_CURRENT_CONFIG"
                GetMainKeyHandle = &H80000005
            Case "HKEY_DYN_DATA"
                GetMainKeyHandle = &H80000006
        End Select
    End Function
    ' ***************************************************************
    '  ErrorMsg   Returns an error message for the Error Code passed
    '             Returns the passed code in text if isn't defined.
    '  Arguments  lErrorCode (ByRef, RegErrors)
    '  Returns    Error Message (String)
    ' ***************************************************************
    Private Function ErrorMsg(ByRef lErrorCode As RegErrors) As String
        Select Case lErrorCode
            Case RegErrors.ERROR_BADDB, 1015
                ErrorMsg = "The Registry Database is corrupt!"
            Case RegErrors.ERROR_BADKEY, 2
                ErrorMsg = "Bad Key Name"
            Case RegErrors.ERROR_CANTOPEN
                ErrorMsg = "Can't Open Key"
            Case RegErrors.ERROR_CANTREAD, 4
                ErrorMsg = "Can't Read Key"
            Case RegErrors.ERROR_ACCESS_DENIED
                ErrorMsg = "Access to this key is denied"
            Case RegErrors.ERROR_CANTWRITE
                ErrorMsg = "Can't Write Key"
            Case RegErrors.ERROR_OUTOFMEMORY, 8
                ErrorMsg = "Out of memory"
            Case RegErrors.ERROR_INVALID_PARAMETER
                ErrorMsg = "Invalid Parameter"
            Case RegErrors.ERROR_MORE_DATA
                ErrorMsg = "There is more data than the buffer has been allocated to hold."
            Case RegErrors.ERROR_PRIVILEGE_NOT_HELD
                ErrorMsg = "Privileges not held."
            Case Else
                ' Str puts a leading space before a positive number, so code 1234 appears after
                ' the colon with three spaces.
                ErrorMsg = "Undefined Error Code:  " & Str(lErrorCode)
        End Select
    End Function
    ' ***************************************************************
    '  CreateKey  Creates the specified Key.
    '  Arguments  Keyname (ByVal, String) Name of Key to create
    '  Returns    Error Message or vbNullString
    ' ***************************************************************
    Public Function CreateKey(ByVal Keyname As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(Keyname, MainKeyHandle)
        If sError <> vbNullString Then
            CreateKey = sError
            Exit Function
        End If
        ' Any nonzero handle counts as true here, including the negative root values.
        If MainKeyHandle Then
            ' RegCreateKey opens the key if it already exists, so creating an existing key returns
            ' no error.
            rtn = RegCreateKey(MainKeyHandle, Keyname, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' The handle is only needed to prove the key exists, so it is closed at once.
                rtn = RegCloseKey(hKey)
            Else
                CreateKey = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  DeleteKey  Deletes the specified Key
    '  Arguments  Keyname (ByVal, String) Name of Key to delete
    '  Returns    Error Message or vbNullString
    ' ***************************************************************
    Public Function DeleteKey(ByVal Keyname As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(Keyname, MainKeyHandle)
        If sError <> vbNullString Then
            DeleteKey = sError
            Exit Function
        End If
        If MainKeyHandle Then
            ' Opening with write access first turns a missing or protected key into an error
            ' message before deletion is tried.
            rtn = RegOpenKeyEx(MainKeyHandle, Keyname, 0, KEY_WRITE, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' Deletion uses the root handle and the relative path, not the handle just opened.
                rtn = RegDeleteKey(MainKeyHandle, Keyname)
                Call RegCloseKey(hKey)
                If rtn Then DeleteKey = "Error: " & ErrorMsg(rtn)
            Else
                DeleteKey = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  GetStringValue Returns the String value associated with the 
    '                 subkey or an error message, if an error occurred.
    '  Arguments  SubKey - (ByVal, String) Name of Subkey to read
    '                 (prefixed with key name)
    '             Entry - (ByVal, String) Name of Value to read
    '  Returns    String Value for specified subkey and entry
    '             or an error message if the function fails
    ' ***************************************************************
    Public Function GetStringValue(ByVal SubKey As String, ByVal Entry As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            GetStringValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_READ, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' The buffer is 255 bytes. A longer value makes the query fail and returns the
                ' "more data" message instead of a truncated string.
                sBuffer = Space(255)
                lBufferSize = sBuffer.Length
                rtn = RegQueryValueEx(hKey, Entry, 0, REG_SZ, sBuffer, lBufferSize)
                If rtn = RegErrors.ERROR_SUCCESS Then
                    rtn = RegCloseKey(hKey)
                    ' Drops the padding spaces and then the last character, which is the
                    ' terminating null the API copied in. For "abc" the buffer holds "abc", a null
                    ' and 251 spaces. Trim leaves 4 characters and Left keeps "abc".
                    sBuffer = Trim(sBuffer)
                    ' Keeps Left from being given a length of -1 when only spaces came back.
                    If sBuffer.Length = 0 Then
                        GetStringValue = sBuffer
                    Else
                        GetStringValue = Left(sBuffer, sBuffer.Length - 1)
                    End If
                Else
                    GetStringValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
            Else
                GetStringValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  SetStringValue Sets the specified Key to the specified String Value
    '                 (REG_SZ).
    '  Arguments  SubKey  - (ByVal, String) Name of Subkey to write
    '                (prefixed with key name)
    '             Entry  - (ByVal, String) Name of Value to write
    '             value - (ByVal, String) Value to set
    '  Returns    Error Message or vbNullString
    ' ***************************************************************
    Public Function SetStringValue(ByVal SubKey As String, ByVal Entry As String, ByVal value As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            SetStringValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_WRITE, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                rtn = RegSetValueEx(hKey, Entry, 0, REG_SZ, value, value.Length + 1)
                ' Any nonzero return from the API means failure.
                If rtn Then
                    SetStringValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
                rtn = RegCloseKey(hKey)
            Else
                SetStringValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  GetBinaryValue Returns the Binary value associated with the 
    '                 subkey or an error message, if an error occurred.
    '  Arguments  SubKey - (ByVal, String) Name of Subkey to read
    '                 (prefixed with key name)
    '             Entry - (ByVal, String) Name of Value to read
    '  Returns    Binary Value for specified subkey and entry as
    '  			  a string or an error message if the function fails
    ' ***************************************************************
    Public Function GetBinaryValue(ByVal SubKey As String, ByVal Entry As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            GetBinaryValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_READ, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                lBufferSize = 1
                ' This call only learns the size. With a 1-byte buffer the API reports the needed
                ' byte count in lBufferSize, and its return code is overwritten by the next call.
                rtn = RegQueryValueEx(hKey, Entry, 0, REG_BINARY, 0, lBufferSize)
                ' increase length of return string buffer to hold value
                sBuffer = Space(lBufferSize)
                ' retrieve the value
                rtn = RegQueryValueEx(hKey, Entry, 0, REG_BINARY, sBuffer, lBufferSize)
                If rtn = RegErrors.ERROR_SUCCESS Then
                    rtn = RegCloseKey(hKey)
                    ' The raw bytes come back inside a String, not a Byte array.
                    GetBinaryValue = sBuffer
                Else
                    GetBinaryValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
            Else
                GetBinaryValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  SetBinaryValue Sets the specified Key to the specified Binary Value
    '                 (REG_BINARY).
    '  Arguments  SubKey  - (ByVal, String) Name of Subkey to write
    '                (prefixed with key name)
    '             Entry  - (ByVal, String) Name of Value to write
    '             Value - (ByVal, String) Value to set
    '  Returns    Error  Message or vbNullString
    ' ***************************************************************
    Public Function SetBinaryValue(ByVal SubKey As String, ByVal Entry As String, ByVal Value As String) As String
        Dim i As Integer, sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            SetBinaryValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_WRITE, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' Set up data buffer (byte array) for RegSetValueExB
                lDataSize = Value.Length
                If lDataSize = 0 Then
                    lDataSize = 1
                    ' An empty value is stored as one zero byte.
                    Value = vbNullChar
                End If
                ' ReDim gives indices 0 to lDataSize and the loop fills from 1 to match Mid's
                ' 1-based positions, so index 0 is not written.
                ReDim ByteArray(lDataSize)
                For i = 1 To lDataSize
                    ByteArray(i) = Asc(Mid(Value, i, 1))
                Next
                ' The element is passed by reference, so the API reads lDataSize bytes starting at
                ' ByteArray(1). For "AB" that is 65, 66.
                rtn = RegSetValueExB(hKey, Entry, 0, REG_BINARY, ByteArray(1), lDataSize)
                If rtn Then
                    SetBinaryValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
                rtn = RegCloseKey(hKey)
            Else
                SetBinaryValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  GetDWORDValue Returns the DWORD value or an error message
    '                if an error occurred.
    '  Arguments  SubKey - (ByVal String) Name of Subkey to read
    '                 (prefixed with key name)
    '             Entry - (ByVal String) Name of Value to read
    '  Returns    DWORD Value or an error message if an error occurred
    ' ***************************************************************
    Public Function GetDWORDValue(ByVal SubKey As String, ByVal Entry As String) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            GetDWORDValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_READ, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' The 4 is the buffer size in bytes for one DWORD. The result is shown as a signed
                ' Integer, so a stored 0xFFFFFFFF reads back as "-1".
                rtn = RegQueryValueExA(hKey, Entry, 0, REG_DWORD, lBuffer, 4)
                If rtn = RegErrors.ERROR_SUCCESS Then
                    rtn = RegCloseKey(hKey)
                    ' Returned as text so a number and an error message can share the String
                    ' result.
                    GetDWORDValue = lBuffer.ToString
                Else
                    GetDWORDValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
            Else
                GetDWORDValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
    ' ***************************************************************
    '  SetDWORDValue  Sets the specified Key to the specified DWORD Value
    '                 (REG_DWORD).
    '  Arguments  SubKey - (ByVal, String) Name of Subkey to write
    '                (prefixed with key name)
    '             Entry - (ByVal, String) Name of Value to write
    '             value - (ByVal, Integer) Value to set
    '  Returns    Error Message or vbNullString
    ' ***************************************************************
    Public Function SetDWORDValue(ByVal SubKey As String, ByVal Entry As String, ByVal value As Integer) As String
        Dim sError As String
        ' Parse KeyName and return if an error occurs
        sError = ParseKey(SubKey, MainKeyHandle)
        If sError <> vbNullString Then
            SetDWORDValue = sError
            Exit Function
        End If
        If MainKeyHandle Then
            rtn = RegOpenKeyEx(MainKeyHandle, SubKey, 0, KEY_WRITE, hKey)
            If rtn = RegErrors.ERROR_SUCCESS Then
                ' The 4 bytes of value are written as is, so a negative Integer is stored as its
                ' two's complement, for example -1 as 0xFFFFFFFF.
                rtn = RegSetValueExA(hKey, Entry, 0, REG_DWORD, value, 4)
                If rtn Then
                    SetDWORDValue = "Error: " & ErrorMsg(rtn)
                    rtn = RegCloseKey(hKey)
                    Exit Function
                End If
                rtn = RegCloseKey(hKey)
            Else
                SetDWORDValue = "Error: " & ErrorMsg(rtn)
                Exit Function
            End If
        End If
    End Function
End Class
