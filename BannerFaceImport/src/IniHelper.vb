Imports System.Text

Module INIHelper
    ''' <summary>
    ''' These are the ANSI entry points, so section names, keys and values pass through the system
    ''' code page.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Int32
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32

    Public Function INIRead(ByVal strINIFile As String, ByVal strSection As String, ByVal strItem As String, ByVal strDefault As String) As String
        ' Values longer than 255 characters come back truncated to this buffer.
        Dim sb As StringBuilder = New StringBuilder(256)
        Dim iRC As Integer = GetPrivateProfileString(strSection, strItem, strDefault, sb, sb.Capacity, strINIFile)
        ' A zero count means nothing was copied, which also covers a key present with an empty
        ' value; both cases return strDefault.
        INIRead = If(iRC = 0, strDefault, sb.ToString)
    End Function

    Public Function INIWrite(ByVal strINIFile As String, ByVal strSection As String, ByVal strItem As String, ByVal strItemValue As String) As Boolean
        ' A non-zero result from the API means the write succeeded.
        INIWrite = If(WritePrivateProfileString(strSection, strItem, strItemValue, strINIFile) = 0, False, True)
    End Function

End Module
