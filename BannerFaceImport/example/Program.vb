''' <summary>
''' Queues one cardholder import and follows it to its end:
''' Example.exe Server FirstName LastName CardNumber [FaceImageFile] [Note]
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        ' With fewer than four arguments, the usage line is printed and the exit code is 2; the
        ' face image file and the note may both be left off.
        If args.Length < 4 Then
            Console.WriteLine("Example.exe Server FirstName LastName CardNumber [FaceImageFile] [Note]")
            Return 2
        End If

        Dim Importer As New DataImporterClass With {.Server = args(0)}
        ' The Changed handler sets this once the import reaches Complete, Fatal_Error or Timeout,
        ' and Main blocks on it after starting the worker.
        Dim Ended As New ManualResetEventSlim
        AddHandler Importer.Log, Sub(Message) Console.WriteLine(Message)
        AddHandler Importer.Err, Sub(Ex) Console.WriteLine("Error: " & Ex.Message)
        AddHandler Importer.Changed, Sub(Changed)
                                         Console.WriteLine("Changed: " & Changed.Status.ToString)
                                         Select Case Changed.Status
                                             Case DataImporterClass.ImportStatus.Complete, DataImporterClass.ImportStatus.Fatal_Error, DataImporterClass.ImportStatus.Timeout
                                                 Ended.Set()
                                         End Select
                                     End Sub

        Dim Import = Importer.CreateImport
        Import.Fields("FirstName") = args(1)
        Import.Fields("LastName") = args(2)
        Import.Fields("CardNumber") = args(3)
        ' An empty fifth argument skips the face image, so a note can still be given as the sixth
        ' without a face.
        If args.Length > 4 AndAlso args(4) <> "" Then Import.Face = File.ReadAllBytes(args(4))
        If args.Length > 5 Then
            Import.NotesTitle = "Example"
            Import.Notes = args(5)
        End If

        Importer.AddImport(Import)
        Importer.StartWorker()
        ' Waits with no timeout, so Main returns only after Changed reports one of the three
        ' ending statuses.
        Ended.Wait()
        Importer.StopWorker()

        Console.WriteLine("Status: " & Import.Status.ToString)
        Console.WriteLine("CardID: " & Import.CardID)
        Console.WriteLine("Message: " & Import.RecordStatusMessage)
        ' Only Complete gives exit code 0; Fatal_Error and Timeout both give 1.
        Return If(Import.Status = DataImporterClass.ImportStatus.Complete, 0, 1)
    End Function

End Module
