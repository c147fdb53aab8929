''' <summary>
''' Combines several ANSI/INCITS 378 fingerprint templates into one record that keeps the first
''' template's 26-byte header and appends each template's finger data after it. The header's finger
''' count (byte 24) and its total length (bytes 8-9) are rewritten for the merged result, and each
''' later template is tagged with its position in the family before its data is copied.
''' </summary>
Module FingerprintHelper
    Public Function MergeAnsi378Templates(Templates As Byte()()) As Byte()
        Dim TotalLength As Integer
        Dim HeaderLength = 26
        For Each Template As Byte() In Templates
            TotalLength = TotalLength + (Template.Length - HeaderLength)
        Next
        ' Example: templates of 100 and 80 bytes give 74 + 54 + 26 = 154 bytes. An empty list
        ' gives a bare 26-byte array with nothing copied into it.
        TotalLength = TotalLength + HeaderLength
        Dim Result() As Byte
        ReDim Result(0 To TotalLength - 1)
        Dim MergeLength As Integer
        Dim TemplateIndex As Integer
        For Each Template As Byte() In Templates
            If TemplateIndex = 0 Then
                Array.Copy(Template, Result, Template.Length)
                '  LSN:1-8  Total number of different fingers present in the family
                Result(24) = CType(Templates.Length, Byte)
                '*Total length of the family
                Array.Copy(EncodeNumber(TotalLength, 2, True), 0, Result, 8, 2)
                MergeLength = MergeLength + Template.Length
            Else
                '  MSN 1-4  Finger index of next finger in the family
                Template(HeaderLength + 1) = CType(TemplateIndex << 4, Byte)
                ' The finger index was written into the caller's array before this copy, so the
                ' input templates change too.
                Array.Copy(Template, HeaderLength, Result, MergeLength, Template.Length - HeaderLength)
                MergeLength = MergeLength + Template.Length - HeaderLength
            End If

            TemplateIndex = TemplateIndex + 1
        Next

        Return Result
    End Function
End Module
