Imports System.Collections
Imports System.IO

''' <summary>
''' Gathers the paths of matching files in a folder and all of its sub-folders, depth first, into
''' ReturnFiles.
''' </summary>
Public Class RecursiveFileList

    Public ReturnFiles As ArrayList

    Sub ProcessDirectory(parentDir As String, pattern As String)

        ' Process the list of files found in the directory.
        Dim fileName As String

        ' The folder's own files are added before its sub-folders are walked, so each folder's
        ' matches come ahead of those deeper down.
        Dim fileEntries As String() = Directory.GetFiles(parentDir, pattern)

        For Each fileName In fileEntries
            Me.ReturnFiles.Add(fileName)
        Next

        ' Recurse into subdirectories of this directory.
        Dim subdirectoryEntries As String() = Directory.GetDirectories(parentDir)

        Dim subdirectory As String
        For Each subdirectory In subdirectoryEntries
            Me.ProcessDirectory(subdirectory, pattern)
        Next

    End Sub

    ''' <summary>
    ''' An empty dir leaves ReturnFiles as an empty list.
    ''' </summary>
    Public Sub New(Optional dir As String = "", Optional pattern As String = "*")
        Me.ReturnFiles = New ArrayList()

        If dir <> "" Then
            Me.ProcessDirectory(dir, pattern)
        End If

    End Sub
End Class
