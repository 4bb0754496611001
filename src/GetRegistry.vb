Option Strict Off
Option Explicit On
Module GetRegistry

    Private Const KEY_READ As Integer = &H20019
    Private Const REG_SZ As Integer = 1
    Private Const REG_EXPAND_SZ As Integer = 2
    Private Const REG_BINARY As Integer = 3
    Private Const REG_DWORD As Integer = 4
    Private Const REG_MULTI_SZ As Integer = 7
    Private Const ERROR_MORE_DATA As Integer = 234
    Private Const HKEY_LOCAL_MACHINE As Integer = &H80000002
    Private Const KEY_QUERY_VALUE As Integer = &H1S
    Private Const KEY_SET_VALUE As Integer = &H2S
    Private Const KEY_CREATE_SUB_KEY As Integer = &H4S
    Private Const KEY_ENUMERATE_SUB_KEYS As Integer = &H8S
    Private Const KEY_NOTIFY As Integer = &H10S
    Private Const KEY_CREATE_LINK As Integer = &H20S
    Private Const KEY_WOW64_32KEY As Integer = &H200S
    Private Const KEY_WOW64_64KEY As Integer = &H100S
    Private Const KEY_WOW64_RES As Integer = &H300S

    Private Declare Function RegOpenKeyEx Lib "advapi32.dll" Alias "RegOpenKeyExA" (ByVal hKey As Long, ByVal lpSubKey As String, ByVal ulOptions As Long, ByVal samDesired As Long, ByRef phkResult As Long) As Long
    Private Declare Function RegQueryValueEx Lib "advapi32.dll" Alias "RegQueryValueExA" (ByVal hKey As Long, ByVal lpValueName As String, ByVal lpReserved As Long, ByRef lpType As Long, ByRef lpData As Byte, ByRef lpcbData As Long) As Long
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByRef dest As Long, ByRef source As Byte, ByVal numBytes As Long)
    Private Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal dest As String, ByRef source As Byte, ByVal numBytes As Long)
    Private Declare Function RegCloseKey Lib "advapi32.dll" (ByVal hKey As Long) As Long

    Public Function GetRegistryPath(ByVal Aplicacao As String) As String

        On Error GoTo ErrorHandler
        GetRegistryPath = GetRegistryValue(HKEY_LOCAL_MACHINE, Aplicacao, "path", vbNull)
        Exit Function

ErrorHandler:
        Resume Next

    End Function

    Public Function GetRegistryValue(ByVal hKey As Long, ByVal KeyName As String, ByVal ValueName As String, ByVal DefaultValue As VariantType) As Object
        Dim lResult As Object
        lResult = ""

        Dim lResultNew As String
        Dim lngValue As Long
        Dim ValueType As Long
        Dim retVal As Long
        Dim BufferSize As Long
        Dim Value() As Byte
        Dim myKey As Long

        If RegOpenKeyEx(hKey, KeyName, 0, KEY_READ, myKey) Then
            Return lResult
        End If

        BufferSize = 1024
        ReDim Value(BufferSize - 1)
        retVal = RegQueryValueEx(myKey, ValueName, 0, ValueType, Value(0), BufferSize)
        If retVal = ERROR_MORE_DATA Then
            ReDim Value(BufferSize - 1)                    ' Increase buffer size.
            retVal = RegQueryValueEx(myKey, ValueName, 0, ValueType, Value(0), BufferSize)
        End If

        Select Case ValueType
            Case REG_DWORD

                ' Long values:
                ' ------------

                ' Copy the value from inside the array of bytes.
                CopyMemory(lngValue, Value(0), 4)
                lResult = lngValue

            Case REG_SZ, REG_EXPAND_SZ

                ' String values:
                ' --------------

                ' Copy the string value from inside the array of bytes.
                lResultNew = Space(BufferSize - 1)
                CopyMemory(lResultNew, Value(0), BufferSize - 1)
                lResult = lResultNew
                ' Note: If the string saved in registry contains environment variables,
                '       use the ExpandEnvironmentStrings API to expand the variables.

            Case REG_BINARY

                ' Binary values:
                ' --------------

                ' Resize array (if required).
                If BufferSize <> UBound(Value) + 1 Then ReDim Preserve Value(BufferSize - 1)
                lResult = Value

            Case REG_MULTI_SZ

                ' Multi-string values:
                ' --------------------

                lResultNew = Space(BufferSize - 2)
                CopyMemory(lResultNew, Value(0), BufferSize - 2)
                lResult = lResultNew

            Case Else

                ' Error: Unsupported value type
                RegCloseKey(myKey)
                Err.Raise(1001, , "Unsupported value type")

        End Select

        ' Release handle to registry key.
        Call RegCloseKey(myKey)

        Return lResult

    End Function

End Module
