Option Strict On
Option Explicit On
Option Infer On

Imports System.IO
Imports System.Text
Imports System.Xml

Module XmlHelper
    ''' <summary>
    ''' Re-indents XML with four spaces per level. Input that fails to parse comes back unchanged
    ''' instead of throwing.
    ''' </summary>
    Public Function FormatXml(ByVal inputXml As String) As String
        Try
            Dim document As XmlDocument = New XmlDocument
            document.Load(New StringReader(inputXml))
            Dim stringBuilder As StringBuilder = New StringBuilder
            Using writer As XmlTextWriter = New XmlTextWriter(New StringWriter(stringBuilder))
                writer.Formatting = Formatting.Indented
                writer.Indentation = 4
                document.Save(writer)
            End Using
            Return stringBuilder.ToString

        Catch ex As Exception
            Return inputXml
        End Try
    End Function

    ''' <summary>
    ''' Convert Hashtable to an XML file using string KeyName
    ''' </summary>
    ''' <param name="ht">Table to save</param>
    ''' <param name="file">XML File spec</param>
    Public Sub HashTableToXml(ByVal ht As Hashtable, ByVal file As String)
        Dim xdoc As New XmlDocument
        Dim xel As System.Xml.XmlElement
        Dim k As String

        xdoc.LoadXml("<HashTable></HashTable>")
        ' Under Option Strict the String loop variable requires string keys, and each key must be
        ' a valid XML element name. Values are converted with CType, so numbers become text and
        ' their type is lost.
        For Each k In ht.Keys
            xel = xdoc.CreateElement(k)
            xel.InnerText = CType(ht(k), String)
            xdoc.DocumentElement.AppendChild(xel)
        Next
        xdoc.Save(file)


    End Sub

    ''' <summary>
    ''' Uses the same element-per-key layout as Pickler.DictionaryToXml but returns the document
    ''' instead of saving it; DictionaryToXmlString uses it.
    ''' </summary>
    Public Function DictionaryToXmlDocument(ByVal dic As Dictionary(Of String, String)) As XmlDocument
        'Convert Dictionary to an XMLDocument

        Dim xdoc As New XmlDocument
        Dim xel As System.Xml.XmlElement

        xdoc.LoadXml("<Dictionary></Dictionary>")
        For Each k As String In dic.Keys
            xel = xdoc.CreateElement(k)
            xel.InnerText = dic(k)
            xdoc.DocumentElement.AppendChild(xel)
        Next

        Return xdoc
    End Function

    ''' <summary>
    ''' Every value comes back as a String whatever type was saved, and a repeated element name
    ''' keeps its last text.
    ''' </summary>
    Public Function XmlToHashTable(ByVal file As String) As Hashtable
        Dim xdoc As New XmlDocument
        Dim de As XmlElement
        Dim d As Hashtable = New Hashtable

        xdoc.Load(file)

        For Each de In xdoc.DocumentElement.ChildNodes
            d(de.Name) = de.InnerText
        Next

        Return d
    End Function
    ''' <summary>
    ''' Same as XmlToHashTable but reads from a stream, which must be positioned at the start of the
    ''' XML.
    ''' </summary>
    Public Function XmlToHashTableStream(ByVal xmlstream As Stream) As Hashtable
        Dim xdoc As New XmlDocument
        Dim de As XmlElement
        Dim d As Hashtable = New Hashtable

        xdoc.Load(xmlstream)

        For Each de In xdoc.DocumentElement.ChildNodes
            d(de.Name) = de.InnerText
        Next

        Return d
    End Function

    ''' <summary>
    ''' Returns True when e's text can be read. A Nothing element throws NullReferenceException
    ''' inside the Try, which leaves res False.
    ''' </summary>
    Public Function ElementExists(e As XmlElement) As Boolean
        Dim res As Boolean
        Try
            Dim s As String = e.InnerText
            res = True
        Catch ex As Exception
        End Try

        Return res
    End Function

End Module
