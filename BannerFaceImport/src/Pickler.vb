Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml
Imports System.Xml.Serialization

Module Pickler

    ''' <summary>
    ''' Writes each pair as a child of &lt;Dictionary&gt;, with the key as the element name and the
    ''' value as its text. Keys must be valid XML element names or CreateElement throws.
    ''' </summary>
    Public Sub DictionaryToXml(dic As Dictionary(Of String, String), file As String)

        Dim xdoc As New XmlDocument
        Dim xel As System.Xml.XmlElement

        xdoc.LoadXml("<Dictionary></Dictionary>")
        For Each k As String In dic.Keys
            xel = xdoc.CreateElement(k)
            xel.InnerText = dic(k)
            xdoc.DocumentElement.AppendChild(xel)
        Next
        xdoc.Save(file)
    End Sub

    ''' <summary>
    ''' Reverses DictionaryToXml: each child element's name becomes a key and its text the value,
    ''' and a repeated name keeps its last text. A non-element child under the root fails the cast
    ''' to XmlElement.
    ''' </summary>
    Public Function XmlToDictionary(file As String) As Dictionary(Of String, String)
        Dim xdoc As New XmlDocument
        Dim de As XmlElement
        Dim d As New Dictionary(Of String, String)

        xdoc.Load(file)

        For Each de In xdoc.DocumentElement.ChildNodes
            d(de.Name) = de.InnerText
        Next

        Return d
    End Function


    ''' <summary>
    ''' Produces the same layout as DictionaryToXml, returned as an unindented string that
    ''' XmlStringToDictionary reads back.
    ''' </summary>
    Public Function DictionaryToXmlString(Dic As Dictionary(Of String, String)) As String
        Dim xdoc As XmlDocument = XmlHelper.DictionaryToXmlDocument(Dic)
        Dim stringWriter As StringWriter = New StringWriter()
        Dim xmlTextWriter As XmlTextWriter = New XmlTextWriter(stringWriter)
        xdoc.WriteTo(xmlTextWriter)
        xmlTextWriter.Close()
        Dim output As String = stringWriter.ToString()
        stringWriter.Close()
        Return output
    End Function

    ''' <summary>
    ''' Parses the string and applies the same element-to-pair rule as XmlToDictionary.
    ''' </summary>
    Public Function XmlStringToDictionary(Xml As String) As Dictionary(Of String, String)
        Dim xdoc As XmlDocument = New XmlDocument()
        Dim de As XmlElement
        Dim d As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim stringReader As StringReader = New StringReader(Xml)
        xdoc.Load(stringReader)
        stringReader.Close()

        For Each de In xdoc.DocumentElement.ChildNodes
            d(de.Name) = de.InnerText
        Next

        Return d
    End Function

    ''' <summary>
    ''' Binary-serializes obj into the file, replacing any existing content, while FileShare.Read
    ''' lets readers open it meanwhile. Any failure, including a type not marked serializable, is
    ''' rethrown as a plain Exception that keeps only the prefixed message.
    ''' </summary>
    Public Sub PickleToFile(obj As Object, pickle As String)
        Dim formatter As BinaryFormatter = New BinaryFormatter()
        Dim fs As FileStream

        Try
            fs = New FileStream(pickle, FileMode.Create, FileAccess.Write, FileShare.Read)
            formatter.Serialize(fs, obj)
            fs.Close()
        Catch ex As Exception
            If Not fs Is Nothing Then
                fs.Close()
            End If
            Throw New Exception("Pickle error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns [default] without error when the file does not exist, and otherwise the deserialized
    ''' object. ReadWrite sharing keeps the open from failing while another handle holds the file
    ''' for writing.
    ''' </summary>
    Public Function PickleFromFile(pickle As String, Optional ByVal [default] As Object = Nothing) As Object
        Dim res As Object
        Dim fs As FileStream

        Try

            If System.IO.File.Exists(pickle) Then
                fs = New FileStream(pickle, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim formatter As BinaryFormatter = New BinaryFormatter()
                res = formatter.Deserialize(fs)
                fs.Close()
            Else
                res = [default]
            End If

            Return res

        Catch ex As Exception
            If Not fs Is Nothing Then
                fs.Close()
            End If

            Throw New Exception("Pickle error. " & ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' XML counterpart of PickleToFile. xmlType is the type the XmlSerializer is built for and must
    ''' match obj.
    ''' </summary>
    Public Sub PickleToXml(obj As Object, xmlType As System.Type, pickle As String)
        Dim formatter As XmlSerializer = New XmlSerializer(xmlType)
        Dim fs As FileStream

        Try
            fs = New FileStream(pickle, FileMode.Create, FileAccess.Write, FileShare.Read)
            formatter.Serialize(fs, obj)
            fs.Close()
        Catch ex As Exception
            If Not fs Is Nothing Then
                fs.Close()
            End If
            Throw New Exception("Pickle error. " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors PickleFromFile, reading with an XmlSerializer for xmlType; a missing file gives
    ''' [default].
    ''' </summary>
    Public Function PickleFromXml(pickle As String, xmlType As System.Type, Optional ByVal [default] As Object = Nothing) As Object
        Dim res As Object
        Dim fs As FileStream

        Try

            If System.IO.File.Exists(pickle) Then
                fs = New FileStream(pickle, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Dim formatter As XmlSerializer = New XmlSerializer(xmlType)
                res = formatter.Deserialize(fs)
                fs.Close()
            Else
                res = [default]
            End If

            Return res

        Catch ex As Exception
            If Not fs Is Nothing Then
                fs.Close()
            End If

            Throw New Exception("Pickle error. " & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Serializes Obj as type T into a memory stream and reads the bytes back as text.
    ''' </summary>
    Public Function SerializeClass(Of T)(Obj As Object) As String
        Dim xmlserializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim res As String

        Using memoryStream As MemoryStream = New MemoryStream()
            xmlserializer.Serialize(memoryStream, Obj)
            memoryStream.Flush()
            ' Rewinds the stream, because after Serialize the position sits at the end and
            ' ReadToEnd would return an empty string.
            memoryStream.Seek(0, SeekOrigin.Begin)
            Using streamReader As StreamReader = New StreamReader(memoryStream)
                res = streamReader.ReadToEnd()
            End Using
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Encodes the string as UTF-8 bytes for the serializer, so it pairs with SerializeClass
    ''' output.
    ''' </summary>
    Public Function DeSerializeClass(Of T)(Xml As String) As T

        Dim xmlserializer As XmlSerializer = New XmlSerializer(GetType(T))
        Dim res As T

        Using memoryStream As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(Xml))
            res = CType(xmlserializer.Deserialize(memoryStream), T)
        End Using

        Return res
    End Function

End Module


''' <summary>
''' A Dictionary that XmlSerializer can write and read through IXmlSerializable. The root is
''' &lt;Dictionary&gt; with one &lt;item&gt;&lt;key/&gt;&lt;value/&gt;&lt;/item&gt; per entry, and
''' the key and value contents come from serializers for TKey and TValue.
''' </summary>
<Serializable(), _
  XmlRoot("Dictionary")> _
Public Class SerializableDictionary(Of TKey, TValue)
    Inherits Dictionary(Of TKey, TValue)
    Implements Xml.Serialization.IXmlSerializable


    Public Sub New()
        MyBase.New()
    End Sub

    Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema
        ' a custom object must return null since this serves as 
        ' a filter Return null
        Return Nothing
    End Function

    Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
        Dim keySerializer As XmlSerializer = New XmlSerializer(GetType(TKey))
        Dim valueSerializer As XmlSerializer = New XmlSerializer(GetType(TValue))
        ' An empty <Dictionary/> has no end tag, so this must be noted before Read moves past it;
        ' the final ReadEndElement would fail on such an element.
        Dim wasEmpty As Boolean = reader.IsEmptyElement
        ' move past container
        reader.Read()
        If wasEmpty Then
            Return
        End If

        ' Loop through the whole dictionary
        While (reader.NodeType <> System.Xml.XmlNodeType.EndElement)
            ' start at item
            reader.ReadStartElement("item")

            'start at key
            reader.ReadStartElement("key")
            ' Each key is wrapped in its own serializer's root element, so a String key appears as
            ' <key><string>a</string></key>.
            Dim key As TKey = CType(keySerializer.Deserialize(reader), TKey)
            reader.ReadEndElement()

            'start at value
            reader.ReadStartElement("value")
            Dim value As TValue = CType(valueSerializer.Deserialize(reader), TValue)
            ' A repeated key makes the Add below throw ArgumentException.
            reader.ReadEndElement()

            ' Add to dictionary
            Add(key, value)

            ' Closes </item>. MoveToContent then skips whitespace so the loop test sees either the
            ' next <item> or the closing </Dictionary>.
            reader.ReadEndElement()
            reader.MoveToContent()
        End While
        ' Read the last end tag
        reader.ReadEndElement()

    End Sub

    Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml
        Dim keySerializer As XmlSerializer = New XmlSerializer(GetType(TKey))
        Dim valueSerializer As XmlSerializer = New XmlSerializer(GetType(TValue))

        ' Entries are written in the dictionary's enumeration order, in exactly the item/key/value
        ' nesting that ReadXml expects.
        For Each key As TKey In Keys
            ' write out the <item> tag
            writer.WriteStartElement("item")

            ' write the key
            writer.WriteStartElement("key")
            keySerializer.Serialize(writer, key)
            writer.WriteEndElement()


            ' write out the value
            writer.WriteStartElement("value")
            Dim value As TValue = Item(key)
            valueSerializer.Serialize(writer, value)
            writer.WriteEndElement()


            ' end </item>
            writer.WriteEndElement()
        Next

    End Sub

End Class
