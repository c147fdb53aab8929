Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Helpers shared by the settings, importer and fingerprint code.
''' </summary>
Module Common

    Public Enum RegKeyToHashTableMode
        RegRead
        RegSave
    End Enum

    ''' <summary>
    ''' RegRead copies every value of the key into ht; a missing key leaves ht as it is. RegSave
    ''' writes every entry of ht to the key, creating it; an entry of Nothing removes its value.
    ''' </summary>
    Public Sub RegKeyToHashTable(ht As Hashtable, Hive As RegistryHive, Key As String, Mode As RegKeyToHashTableMode)
        Using BaseKey As RegistryKey = RegistryKey.OpenBaseKey(Hive, RegistryView.Default)
            If Mode = RegKeyToHashTableMode.RegRead Then
                Using RegKey As RegistryKey = BaseKey.OpenSubKey(Key)
                    If RegKey Is Nothing Then Return
                    For Each Name As String In RegKey.GetValueNames
                        ht(Name) = RegKey.GetValue(Name)
                    Next
                End Using
            Else
                Using RegKey As RegistryKey = BaseKey.CreateSubKey(Key)
                    For Each k In ht.Keys
                        If ht(k) Is Nothing Then
                            RegKey.DeleteValue(CStr(k), False)
                        Else
                            RegKey.SetValue(CStr(k), ht(k))
                        End If
                    Next
                End Using
            End If
        End Using
    End Sub

    Public Sub QuickSleep(Milliseconds As Integer)
        Thread.Sleep(Milliseconds)
    End Sub

    ''' <summary>
    ''' Hex digits for a T-SQL 0x literal: {1, 171} gives "01AB".
    ''' </summary>
    Public Function GetHexString(Bytes As Byte()) As String
        Return BitConverter.ToString(Bytes).Replace("-", "")
    End Function

    ''' <summary>
    ''' The string's ASCII bytes, as notes are read back with Encoding.ASCII.
    ''' </summary>
    Public Function GetHexString(Text As String) As String
        Return GetHexString(Encoding.ASCII.GetBytes(Text))
    End Function

    ''' <summary>
    ''' The low ByteCount bytes of Number, most significant first when BigEndian.
    ''' </summary>
    Public Function EncodeNumber(Number As Long, ByteCount As Integer, BigEndian As Boolean) As Byte()
        Dim Bytes(ByteCount - 1) As Byte
        For i As Integer = 0 To ByteCount - 1
            Bytes(If(BigEndian, ByteCount - 1 - i, i)) = CByte((Number >> (8 * i)) And &HFF)
        Next
        Return Bytes
    End Function

End Module
