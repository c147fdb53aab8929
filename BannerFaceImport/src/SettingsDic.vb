Imports System.IO

''' <summary>
''' String settings kept in one XML file. PerUser puts the file in a sub-folder named for the
''' user.
''' </summary>
Public Class SettingsDic

    Private Dic As New Dictionary(Of String, String)
    Private ReadOnly FileSpec As String

    Public Sub New(FileName As String, Folder As String, PerUser As Boolean)
        If PerUser Then Folder = Path.Combine(Folder, Environment.UserName)
        FileSpec = Path.Combine(Folder, FileName)
    End Sub

    ''' <summary>
    ''' A missing file reads as no settings.
    ''' </summary>
    Public Sub Read()
        If File.Exists(FileSpec) Then
            Dic = XmlToDictionary(FileSpec)
        Else
            Dic = New Dictionary(Of String, String)
        End If
    End Sub

    Public Sub Save()
        Directory.CreateDirectory(Path.GetDirectoryName(FileSpec))
        DictionaryToXml(Dic, FileSpec)
    End Sub

    Public Property Settings(Key As String, Optional [Default] As String = "") As String
        Get
            If Dic.ContainsKey(Key) Then Return Dic(Key)
            Return [Default]
        End Get
        Set(value As String)
            Dic(Key) = value
        End Set
    End Property

End Class
