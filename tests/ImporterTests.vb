Imports System.Data.SqlClient
Imports System.Text
Imports System.Threading
Imports Import = Banner_Face_Import.DataImporterClass.DataImport
Imports Status = Banner_Face_Import.DataImporterClass.ImportStatus

''' <summary>
''' A fresh SQL Server stand-in, and an importer whose worker runs against it.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Server As New SqlServer.TdsServer(0, ":memory:")
    Public ReadOnly Importer As New DataImporterClass

    Public Sub New()
        Importer.Server = "127.0.0.1," & Server.Port & ";Integrated Security=False;User ID=test"
        Importer.StartWorker()
    End Sub

    ''' <summary>
    ''' Every import built here has FirstName Ada. Only LastName and CardNumber vary, and the tests
    ''' pass an empty LastName to make a new cardholder fail.
    ''' </summary>
    Public Function NewImport(LastName As String, CardNumber As String) As Import
        Dim Result = Importer.CreateImport
        Result.Fields("FirstName") = "Ada"
        Result.Fields("LastName") = LastName
        Result.Fields("CardNumber") = CardNumber
        Return Result
    End Function

    ''' <summary>
    ''' Queues the import and waits until it ends.
    ''' </summary>
    Public Function Run(Queued As Import) As Import
        Importer.AddImport(Queued)
        ' Complete, Fatal_Error and Timeout are the three end states. Statuses such as
        ' Getting_Import_Status mean the worker is still busy. If the import reaches none of the
        ' three within 30 seconds, WaitFor fails the test and nothing is returned.
        WaitFor(Function() Queued.Status = Status.Complete OrElse Queued.Status = Status.Fatal_Error OrElse Queued.Status = Status.Timeout)
        Return Queued
    End Function

    Public Shared Sub WaitFor(Condition As Func(Of Boolean))
        ' Polls every 50 ms for up to 30 seconds. The final Assert evaluates Condition once more,
        ' so a condition that turns true right at the deadline still passes.
        Dim Until = Now.AddSeconds(30)
        Do Until Condition() OrElse Now > Until
            Thread.Sleep(50)
        Loop
        Assert.True(Condition())
    End Sub

    Public Function Command(Database As String) As SqlCommand
        ' The catalog comes from Database: multimax holds card data and multimaxImport holds the
        ' import queue. Each call opens a new connection, and the caller owns it.
        Dim Connection As New SqlConnection("Initial Catalog=" & Database & ";Data Source=" & Importer.Server)
        Connection.Open()
        Return New SqlCommand("", Connection)
    End Function

    ''' <summary>
    ''' The rows of a statement, its values given as @p0, @p1...
    ''' </summary>
    Public Function Rows(Sql As String, ParamArray Values() As Object) As List(Of Object())
        Dim Result As New List(Of Object())
        Using Cmd = Command("multimax")
            Cmd.CommandText = Sql
            ' Values are named by position, so Rows(sql, 4242, "x") binds @p0 to 4242 and @p1 to
            ' "x".
            For I = 0 To Values.Length - 1
                Cmd.Parameters.AddWithValue("@p" & I, Values(I))
            Next
            Using Reader = Cmd.ExecuteReader
                Do While Reader.Read
                    ' VB array bounds are inclusive, so a row with four columns gives Row(3),
                    ' which has four slots for GetValues.
                    Dim Row(Reader.FieldCount - 1) As Object
                    Reader.GetValues(Row)
                    Result.Add(Row)
                Loop
            End Using
            ' The command's Using disposes only the command. The connection was opened separately
            ' in Command, so it is closed here.
            Cmd.Connection.Close()
        End Using
        Return Result
    End Function

    Public Function Scalar(Sql As String, ParamArray Values() As Object) As Object
        ' Returns the first column of the first row. An empty result gives Nothing, because
        ' FirstOrDefault runs on an empty sequence.
        Return Rows(Sql, Values).Select(Function(Row) Row(0)).FirstOrDefault
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The worker is stopped before the server is disposed, and the 600 ms sleep between the
        ' two gives it time to wind down.
        Importer.StopWorker()
        Thread.Sleep(600)
        Server.Dispose()
    End Sub

End Class

Public Class ImporterTests

    ''' <summary>
    ''' The expected note text is built with the platform newline.
    ''' </summary>
    Private Shared ReadOnly NL As String = Environment.NewLine

    <Fact>
    Public Sub ACardholderWithEverythingEndsCompleteWithItsRows()
        Using S As New StandIn
            Dim Full = S.NewImport("Lovelace", "4242")
            ' Giving a face and a signature marks the queued row with FaceFile = 1 and
            ' SignatureFile = 1, as checked below.
            Full.Face = {1, 2, 3}
            Full.Signature = {4, 5}
            Full.NotesTitle = "Banner"
            Full.Notes = "Student"
            Full.NotesFile = {6, 7}
            Full.NotesFilename = "id"
            Full.NotesFilenameExtension = "pdf"
            Full.SetBatchPrintingFlag = True
            Full.SetStopFlag = True
            Full.SetCardWatchFlag = True
            Full.SetLostFlag = True
            Full.CardFingerprint = New DataImporterClass.CardFingerprint With {.cardType = 2, .cardIdentifier = "F1", .fingerPrints = {8, 9}, .enterDate = #2026-01-02 03:04:05#}

            Assert.Equal(Status.Complete, S.Run(Full).Status)
            ' CardNumber was given as the string "4242" but is looked up and stored as the integer
            ' 4242.
            Assert.Equal(Full.CardID, S.Scalar("select CardID from CardInfoTable where CardNumber = @p0", 4242))
            ' The import's GUID, written as text, is its BatchReference, and RecordCount is the
            ' key of its queue row.
            Assert.Equal(Full.RecordCount, S.Scalar("select RecordCount from DataImportTable where BatchReference = @p0 and FaceFile = 1 and SignatureFile = 1", Full.GUID.ToString))
            Assert.Equal(New Byte() {1, 2, 3}, S.Scalar("select Face from CardFaceImportTable where RecordCount = @p0", Full.RecordCount))
            Assert.Equal(New Byte() {4, 5}, S.Scalar("select Signature from CardSignatureImportTable where RecordCount = @p0", Full.RecordCount))
            ' Each Set*Flag set to True comes back as 1, in the order PrintBadge, StopBadge,
            ' CardWatch, Lost.
            Assert.Equal({1, 1, 1, 1}, S.Rows("select PrintBadge, StopBadge, CardWatch, Lost from CardInfoTable where CardID = @p0", Full.CardID).Single)
            ' Notes are ASCII bytes. The text sits between "---Start" and "---End" lines named by
            ' NotesTitle and ends in a NUL. Cardholder notes use ScreenID 210, and
            ' ScreenAttributeID holds the CardID.
            Assert.Equal("---Start Banner" & NL & "Student" & NL & "---End Banner" & NL & vbNullChar,
                         Encoding.ASCII.GetString(S.Scalar("select Notes from NotesTable where ScreenID = 210 and ScreenAttributeID = @p0", Full.CardID)))
            ' Filename joins NotesFilename and NotesFilenameExtension with a dot: "id" and "pdf"
            ' give "id.pdf".
            Assert.Equal({"id.pdf", New Byte() {6, 7}}, S.Rows("select Filename, NotesFile from NotesFilesTable where NotesID = @p0", Full.NotesID).Single)
            ' The fingerprint row gets status 1 and the given cardType. enterDate is read back as
            ' ISO text, and CardHolderId holds the import's CardInfoID.
            Assert.Equal({1, 2, New Byte() {8, 9}, "2026-01-02T03:04:05", Full.CardInfoID},
                         S.Rows("select status, cardType, fingerPrints, enterDate, CardHolderId from Card where cardIdentifier = 'F1'").Single)
        End Using
    End Sub

    <Fact>
    Public Sub ANewCardholderWithoutLastNameIsAFatalError()
        Using S As New StandIn
            ' No card 77 exists, so this is a new cardholder. An empty LastName refuses it: the
            ' status becomes Fatal_Error, the reason goes to RecordStatusMessage, and CardID stays
            ' 0.
            Dim Nameless = S.Run(S.NewImport("", "77"))
            Assert.Equal(Status.Fatal_Error, Nameless.Status)
            Assert.Equal("A new cardholder needs a last name", Nameless.RecordStatusMessage)
            Assert.Equal(0, Nameless.CardID)
        End Using
    End Sub

    <Fact>
    Public Sub DeleteEndsWithoutTheCardLookupAndVisitorsUseTheirOwnTables()
        Using S As New StandIn
            ' The first run creates card 10, so the delete has a card to remove.
            S.Run(S.NewImport("Lovelace", "10"))
            Dim Delete = S.NewImport("Lovelace", "10")
            Delete.RecordRequest = DataImporterClass.RecordRequests.Delete
            Assert.Equal(Status.Complete, S.Run(Delete).Status)
            ' After a delete, CardID is 0 and no CardInfoTable row is left for the number.
            Assert.Equal(0, Delete.CardID)
            Assert.Empty(S.Rows("select * from CardInfoTable where CardNumber = 10"))

            Dim Visitor = S.NewImport("Guest", "20")
            ' A visitor's row goes to VisitorDataImportTable and never to DataImportTable. Its
            ' notes use ScreenID 461 instead of 210.
            Visitor.Visitor = True
            Visitor.NotesTitle = "Visit"
            Assert.Equal(Status.Complete, S.Run(Visitor).Status)
            Assert.Equal(Visitor.RecordCount, S.Scalar("select RecordCount from VisitorDataImportTable where BatchReference = @p0", Visitor.GUID.ToString))
            Assert.Empty(S.Rows("select * from DataImportTable where BatchReference = @p0", Visitor.GUID.ToString))
            Assert.Equal(Visitor.NotesID, S.Scalar("select NotesID from NotesTable where ScreenID = 461 and ScreenAttributeID = @p0", Visitor.CardID))
        End Using
    End Sub

    <Fact>
    Public Sub ClearImportsTakesManualAllOrPastImports()
        Using S As New StandIn
            Dim Done = S.Run(S.NewImport("Lovelace", "1"))
            Dim Failed = S.Run(S.NewImport("", "2"))
            ' The table name is concatenated because SQL cannot take a table name as a parameter.
            Dim Count = Function(Table As String) CInt(S.Scalar("select count(*) from " & Table))

            ' Clearing runs asynchronously, so the test polls. With only the second flag set, the
            ' completed import is cleared: its row leaves DataImportTable and its status becomes
            ' Cleared. The failed import stays both in the table and in DataImports.
            S.Importer.ClearImports(False, True, False)
            StandIn.WaitFor(Function() Count("DataImportTable") = 1)
            Assert.Equal(Status.Cleared, Done.Status)
            Assert.Equal({Failed}, S.Importer.DataImports)
            Assert.Equal(Failed.RecordCount, S.Scalar("select RecordCount from DataImportTable"))

            ' With only the first flag set, the failed import goes too, emptying both the table
            ' and DataImports.
            S.Importer.ClearImports(True, False, False)
            StandIn.WaitFor(Function() Count("DataImportTable") = 0)
            Assert.Empty(S.Importer.DataImports)

            Dim Visitor = S.NewImport("Guest", "3")
            Visitor.Visitor = True
            Visitor.Face = {1}
            S.Run(Visitor)
            Dim Cardholder = S.NewImport("Lovelace", "4")
            Cardholder.Signature = {2}
            S.Run(Cardholder)
            ' With only the third flag set, the queue, face and signature tables are emptied for
            ' both cardholders and visitors, yet both imports stay in DataImports.
            S.Importer.ClearImports(False, False, True)
            Dim Tables = {"DataImportTable", "CardFaceImportTable", "CardSignatureImportTable"}
            ' Adding each table's Visitor-prefixed twin makes six tables in all, so
            ' VisitorCardFaceImportTable is checked along with CardFaceImportTable.
            StandIn.WaitFor(Function() Tables.Sum(Function(Table) Count(Table) + Count("Visitor" & Table)) = 0)
            Assert.Equal(2, S.Importer.DataImports.Count)
        End Using
    End Sub

    <Fact>
    Public Sub NotesReplaceTheirOwnSectionAndFilesOfTheSameExtension()
        Using S As New StandIn
            ' All three runs target card 5. A file is attached only when File is non-empty, and
            ' its bytes are its own name.
            Dim Noted = Function(Title As String, Text As String, File As String)
                            Dim Queued = S.NewImport("Lovelace", "5")
                            Queued.NotesTitle = Title
                            Queued.Notes = Text
                            If File <> "" Then
                                Queued.NotesFilename = File
                                Queued.NotesFilenameExtension = "txt"
                                Queued.NotesFile = Encoding.ASCII.GetBytes(File)
                            End If
                            Return S.Run(Queued)
                        End Function
            Noted("A", "one", "first")
            Noted("B", "two", "second")
            ' Section A is imported again with new text, and no file this time.
            Dim Last = Noted("A", "three", "")

            ' The second A replaces the first A's section and ends up after B, while B is
            ' untouched.
            Assert.Equal("---Start B" & NL & "two" & NL & "---End B" & NL & "---Start A" & NL & "three" & NL & "---End A" & NL & vbNullChar,
                         Encoding.ASCII.GetString(S.Scalar("select Notes from NotesTable where ScreenAttributeID = @p0", Last.CardID)))
            ' second.txt replaced first.txt because both have the txt extension. The last run
            ' attached no file, so exactly one row remains.
            Assert.Equal({"second.txt", Encoding.ASCII.GetBytes("second")}, S.Rows("select Filename, NotesFile from NotesFilesTable").Single)
        End Using
    End Sub

    <Fact>
    Public Sub DetectionFindsTheInstallationMandatoryDataAndVersion()
        Using S As New StandIn
            Dim Multimax = S.Command("multimax")
            Dim Import_ = S.Command("multimaxImport")
            ' With both connections given, detection reports a Standard installation and reads the
            ' version as 8.1.0.123.
            S.Importer.DetectSystemParameters(Multimax, Import_)
            Assert.Equal(DataImporterClass.SMSInstallationTypeEnum.Standard, S.Importer.SMSInstallationType)
            Assert.Equal(New Version(8, 1, 0, 123), S.Importer.SMSVersion)
            ' Once DataImportTable has an AgencyCode column, detection reports HSE, even with only
            ' the import command given.
            S.Rows("alter table DataImportTable add column AgencyCode TEXT")
            S.Importer.DetectSystemParameters(Nothing, Import_)
            Assert.Equal(DataImporterClass.SMSInstallationTypeEnum.HSE, S.Importer.SMSInstallationType)
        End Using

        Using S As New StandIn
            ' Company 5 makes PersonalDataID 0, 1 and 2 mandatory. Company 7 makes 3 mandatory and
            ' 0 optional. Visitors of company 9 have ID 3 mandatory.
            S.Rows("insert into CardPersonalDataTitleTable (CompanyID, PersonalDataID, Mandatory) values (5, 0, 1), (5, 1, 1), (5, 2, 1), (7, 3, 1), (7, 0, 0)")
            S.Rows("insert into VisitorPersonalDataTitleTable (CompanyID, PersonalDataID, Mandatory) values (9, 3, 1)")
            Dim Stored = S.NewImport("Lovelace", "50")
            Stored.Fields("CompanyID") = "5"
            Stored.Fields("PersonalData1") = "stored"
            S.Run(Stored)
            ' Set only after Stored has run, so Stored itself was imported without mandatory
            ' filling.
            S.Importer.AutoMandatoryPDF = True

            Dim Again = S.NewImport("Lovelace", "50")
            Again.Fields("PersonalData2") = "incoming"
            S.Run(Again)
            ' Again matches card 50 of company 5. PersonalData1, which maps to ID 0, already holds
            ' "stored", so it is dropped from the fields and not overwritten.
            Assert.False(Again.Fields.ContainsKey("PersonalData1"))
            Assert.Equal("incoming", Again.Fields("PersonalData2"))
            ' PersonalData3 is missing and mandatory, so it is filled with one space. It is stored
            ' as PersonalDataID 2, one below its field number.
            Assert.Equal(" ", Again.Fields("PersonalData3"))
            Assert.Equal(" ", S.Scalar("select PersonalDataItem from CardHolderPersonalDataXrTable where CardID = @p0 and PersonalDataID = 2", Again.CardID))

            ' A new card has no company yet: the first company's list is used.
            Dim Unknown = S.Run(S.NewImport("Hopper", "51"))
            ' Company 5 comes before company 7, so IDs 0, 1 and 2 give exactly PersonalData1 to
            ' PersonalData3.
            Assert.Equal({"PersonalData1", "PersonalData2", "PersonalData3"}, Unknown.Fields.Keys.Where(Function(k) k.StartsWith("PersonalData")))
            ' A new visitor gets the first company's visitor list.
            Dim Guest = S.NewImport("Guest", "52")
            Guest.Visitor = True
            Assert.Equal(Status.Complete, S.Run(Guest).Status)
            ' Company 9's visitor list makes ID 3 mandatory, so PersonalData4 is filled with a
            ' space.
            Assert.Equal(" ", Guest.Fields("PersonalData4"))
        End Using
    End Sub

    <Fact>
    Public Sub BadgeFormatStaysForExistingCardsAndCredentialNumbersComeFromTheProcedure()
        Using S As New StandIn
            ' Card 60 already exists at the second import, so that import's BadgeFormatID is
            ' removed from its fields and the stored 3 stays.
            S.Importer.AutoDontReplaceBadgeFormat = True
            Dim First = S.NewImport("Lovelace", "60")
            First.Fields("BadgeFormatID") = "3"
            S.Run(First)
            Dim Second = S.NewImport("Lovelace", "60")
            Second.Fields("BadgeFormatID") = "9"
            S.Run(Second)
            Assert.False(Second.Fields.ContainsKey("BadgeFormatID"))
            Assert.Equal(3, S.Scalar("select BadgeFormatID from CardInfoTable where CardNumber = 60"))

            Dim Populated As New List(Of Integer)
            ' The handler records each number drawn from the procedure and copies it into
            ' CardNumber, which NewImport left empty.
            AddHandler S.Importer.CredentialNumberPopulated, Sub(Drawn)
                                                                 Populated.Add(Drawn.CredentialNumberFromStoredProcedure)
                                                                 Drawn.Fields("CardNumber") = Drawn.CredentialNumberFromStoredProcedure
                                                             End Sub
            For Each Name In {"Hopper", "Turing"}
                Dim Drawn = S.NewImport(Name, "")
                Drawn.AutoCredentialNumber = True
                Assert.Equal(Status.Complete, S.Run(Drawn).Status)
            Next
            ' The procedure hands out numbers in order: 1000 for Hopper, then 1001, which is
            ' stored with Turing's card.
            Assert.Equal({1000, 1001}, Populated)
            Assert.Equal("Turing", S.Scalar("select LastName from CardHolderTable join CardInfoTable using (CardID) where CardNumber = 1001"))
        End Using
    End Sub

    <Fact>
    Public Sub GetCardIDMatchesStandardFieldsOrPivCredentialNumbers()
        Using S As New StandIn
            S.Rows("insert into CardHolderTable (CardID, FirstName, LastName) values (9, 'Grace', 'Hopper')")
            ' Card 9 has CardInfoID 90, CardNumber 5, CustomerCodeNumber 0, CompanyID 2,
            ' AgencyCode A1 and CredentialNumber 777.
            S.Rows("insert into CardInfoTable (CardInfoID, CardID, CardNumber, CustomerCodeNumber, CompanyID, AgencyCode, CredentialNumber) values (90, 9, 5, 0, 2, 'A1', '777')")
            ' Sets the installation type and major version, then calls GetCardID directly on a PIV
            ' import, bypassing the worker.
            Dim Lookup = Function(Installation As DataImporterClass.SMSInstallationTypeEnum, Major As Integer, Fields As Dictionary(Of String, String))
                             S.Importer.SMSInstallationType = Installation
                             S.Importer.SMSVersion = New Version(Major, 0)
                             Dim Looked = S.Importer.CreateImport
                             Looked.CardType = DataImporterClass.CardTypeEnum.PIV
                             Looked.Fields = Fields
                             S.Importer.GetCardID(Looked, S.Command("multimax"))
                             Return Looked
                         End Function

            Dim Standard = Lookup(DataImporterClass.SMSInstallationTypeEnum.Standard, 8, New Dictionary(Of String, String) From {{"LastName", "Hopper"}, {"CardNumber", "5"}, {"CustomerCode", "0"}})
            ' A Standard installation matches on LastName, CardNumber and CustomerCode, and fills
            ' CardID, CardInfoID, CompanyID, CardNumber and CustomerCodeNumber.
            Assert.Equal({9, 90, 2, 5, 0}, {Standard.CardID, Standard.CardInfoID, Standard.CompanyID, Standard.CardNumber, Standard.CustomerCodeNumber})
            Dim Piv = New Dictionary(Of String, String) From {{"LastName", "Hopper"}, {"AgencyCode", "A1"}, {"CardNumber", "777"}}
            ' On HSE version 8, a PIV card's AgencyCode plus CardNumber matches CredentialNumber
            ' 777.
            Assert.Equal(9, Lookup(DataImporterClass.SMSInstallationTypeEnum.HSE, 8, Piv).CardID)
            ' The same fields on version 7 find nothing, so CardID stays 0.
            Assert.Equal(0, Lookup(DataImporterClass.SMSInstallationTypeEnum.HSE, 7, Piv).CardID)
        End Using
    End Sub

    <Fact>
    Public Sub StatusIsPolledCountedAndTimedOut()
        Using S As New StandIn
            ' Writes the import's SQL straight into multimaxImport, bypassing AddImport and the
            ' worker.
            Dim Queue = Function(LastName As String, CardNumber As String)
                            Dim Queued = S.NewImport(LastName, CardNumber)
                            Using Cmd = S.Command("multimaxImport")
                                Cmd.CommandText = S.Importer.ConvertImportToSQL(Queued)
                                Cmd.ExecuteNonQuery()
                            End Using
                            Return Queued
                        End Function
            ' With one pooled connection, the refused import's check must give it back.
            Dim OneConnection As New DataImporterClass With {.Server = S.Importer.Server & ";Max Pool Size=1"}
            Dim Refused = Queue("", "70")
            ' For a refused import, GetImportStatus throws an exception whose message is the
            ' RecordStatusMessage.
            Assert.Equal("A new cardholder needs a last name", Assert.Throws(Of Exception)(Sub() OneConnection.GetImportStatus(Refused)).Message)
            Dim Processed = Queue("Lovelace", "69")
            OneConnection.GetImportStatus(Processed)
            ' A processed import reads RecordStatus 1.
            Assert.Equal(1, Processed.RecordStatus)

            S.Importer.Timeout = 1
            S.Run(S.NewImport("Lovelace", "71"))
            ' A refused import stays Fatal_Error while a card that is never found times out.
            Dim Fatal = S.Run(S.NewImport("", "73"))
            Dim Unknown = S.NewImport("Card", "999")
            Unknown.Fields("FirstName") = "No"
            ' Card 999 does not exist, so the MakeInactive request never finds a card and the
            ' import ends in Timeout.
            Unknown.RecordRequest = DataImporterClass.RecordRequests.MakeInactive
            Assert.Equal(Status.Timeout, S.Run(Unknown).Status)
            Assert.Equal(Status.Fatal_Error, Fatal.Status)
            ' With the import service stopped, a queued import waits until it times out.
            S.Rows("drop trigger DataImportQueued")
            Dim Waiting = S.NewImport("Lovelace", "72")
            S.Importer.AddImport(Waiting)
            StandIn.WaitFor(Function() Waiting.Status = Status.Getting_Import_Status)
            Assert.Equal(1, S.Importer.GetUnfinishedImports)
            StandIn.WaitFor(Function() Waiting.Status = Status.Timeout)
            Assert.Equal(0, S.Importer.GetUnfinishedImports)
        End Using
    End Sub

End Class
