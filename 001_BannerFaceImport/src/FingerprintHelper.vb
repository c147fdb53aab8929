Module FingerprintHelper
    Public Function MergeAnsi378Templates(Templates As Byte()()) As Byte()
        Dim TotalLength As Integer
        Dim HeaderLendgth = 26
        For Each Template As Byte() In Templates
            TotalLength = TotalLength + (Template.Length - HeaderLendgth)
        Next
        TotalLength = TotalLength + HeaderLendgth
        Dim Result() As Byte
        ReDim Result(0 To TotalLength - 1)
        Dim MergeLenght As Integer
        Dim TemplateIndex As Integer
        For Each Template As Byte() In Templates
            If TemplateIndex = 0 Then
                Array.Copy(Template, Result, Template.Length)
                '  LSN:1-8  Total number of different fingers present in the family
                Result(24) = CType(Templates.Length, Byte)
                '*Total length of the family
                Array.Copy(EncodeNumber(TotalLength, 2, True), 0, Result, 8, 2)
                MergeLenght = MergeLenght + Template.Length
            Else
                '  MSN 1-4  Finger index of next finger in the family
                Template(HeaderLendgth + 1) = CType(TemplateIndex << 4, Byte)
                Array.Copy(Template, HeaderLendgth, Result, MergeLenght, Template.Length - HeaderLendgth)
                MergeLenght = MergeLenght + Template.Length - HeaderLendgth
            End If

            TemplateIndex = TemplateIndex + 1
        Next

        Return Result
    End Function
End Module
