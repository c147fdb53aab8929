' Queues person and visitor card records, writes each one as a row into the import database, and
' then follows each row through a fixed sequence of steps on a single background thread. Callers
' build a DataImport with CreateImport, fill in its fields and pass it to AddImport. Worker polls
' the list under DataImportsLock and moves each import through the ImportStatus steps in order.
' Those steps are creating the import row, polling RecordStatus, finding the CardID, then setting
' flags, notes, notes file and fingerprint. Schema, version and mandatory personal-data lists are
' detected lazily into shared fields. ClearImports runs on the pool and removes finished imports
' from the list and from the import tables.
Imports Banner_Face_Import.CommonDatabase
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Threading

''' <summary>
''' Shared state is read and written both by callers and by the pooled worker thread; the
''' DataImports list is only touched inside SyncLock DataImportsLock.
''' </summary>
Public Class DataImporterClass
    ''' <summary>
    ''' Checked once at the top of each worker cycle, so the worker finishes its current pass before
    ''' it exits.
    ''' </summary>
    Public StopIt As Boolean
    ''' <summary>
    ''' Server name passed to GetCnString for both databases; while it is empty the worker loop only
    ''' sleeps.
    ''' </summary>
    Public Server As String

    ''' <summary>
    ''' Ordered work list; Priority imports go to the front, so the worker handles them first in
    ''' each pass.
    ''' </summary>
    Public DataImports As New List(Of DataImport)
    ''' <summary>
    ''' Held by the worker for its whole pass, database work included, and by the add and clear
    ''' threads while they change the list.
    ''' </summary>
    Public DataImportsLock = New Object

    ''' <summary>
    ''' Set by the add and clear threads before they wait for the lock; the worker checks it before
    ''' each import and leaves the pass early so the lock is released sooner.
    ''' </summary>
    Public Pause As Boolean

    ''' <summary>
    ''' When set, ConvertImportToSQL loads the card's existing personal data and fills empty
    ''' mandatory personal-data fields with a single space.
    ''' </summary>
    Public AutoMandatoryPDF As Boolean
    ''' <summary>
    ''' When set and a matching card already exists, BadgeFormatID is dropped from the import so the
    ''' existing badge format is kept.
    ''' </summary>
    Public AutoDontReplaceBadgeFormat As Boolean

    ''' <summary>
    ''' Seconds without activity after which a pending import is marked Timeout; also the default
    ''' wait of GetImportStatus.
    ''' </summary>
    Public Timeout As Integer = 3600
    ''' <summary>
    ''' Seconds an import may sit in Getting_Import_Status before the worker treats the pass as
    ''' stalled.
    ''' </summary>
    Public TimeoutStalled As Integer = 10

    ''' <summary>
    ''' RecordStatus to message text, loaded once from MessageTable the first time the worker
    ''' connects.
    ''' </summary>
    Public Messages As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Company ID to the list of mandatory field keys such as "PersonalData3"; stays Nothing until
    ''' DetectSystemParameters runs, and the worker and ConvertImportToSQL both use Nothing to mean
    ''' detection has not run yet.
    ''' </summary>
    Public MandatoryCardHolderPDF As Dictionary(Of Integer, List(Of String))
    Public MandatoryVisitorPDF As Dictionary(Of Integer, List(Of String))
    ''' <summary>
    ''' Companies seen in the mandatory-field queries, in first-seen order, cardholder rows before
    ''' visitor rows.
    ''' </summary>
    Public CompanyIDs As New List(Of Integer)

    ''' <summary>
    ''' The worker handles these in sequence: Creating_Import, Getting_Import_Status,
    ''' Getting_CardID, SettingFlags, Adding_Notes, Adding_NotesFile, Adding_CardFingerprint,
    ''' Complete. Fatal_Error, Timeout, Complete and Cleared count as finished.
    ''' </summary>
    Public Enum ImportStatus
        Creating_Import
        Getting_Import_Status
        Deactivating
        Getting_CardID
        Adding_Notes
        Adding_NotesFile
        Fatal_Error
        Complete
        Timeout
        SettingFlags
        Adding_CardFingerprint
        Cleared
    End Enum

    ''' <summary>
    ''' The numeric value is written as is into the RecordRequest column of the import row.
    ''' </summary>
    Public Enum RecordRequests
        AddModify = 0
        Modify = 1
        MakeInactive = 2
        Reactivate = 5
        Delete = 42
        AddModifyMultipleCards = 72
    End Enum

    Public Event Changed(Import As DataImport)
    Public Event CredentialNumberPopulated(Import As DataImport)
    Public Event InitialImportComplete(Import As DataImport)
    Public Event Err(Ex As Exception)
    Public Event Log(Message As String)
    Public Event AllImportsCleared()

    ''' <summary>
    ''' One queued record: the column values for the import table plus the images, notes and flags
    ''' the worker applies after the card exists, and the progress the worker records along the way.
    ''' </summary>
    Public Class DataImport

        Public Visitor As Boolean
        Public CardType As CardTypeEnum

        ''' <summary>
        ''' Column name to value; each entry becomes a bracketed column and a quoted string value in
        ''' the insert built by ConvertImportToSQL.
        ''' </summary>
        Public Fields As New Dictionary(Of String, String)


        ''' <summary>
        ''' True puts the import at index 0 of DataImports instead of the end.
        ''' </summary>
        Public Priority As Boolean

        Public RecordRequest As RecordRequests

        Public Face As Byte()
        Public Signature As Byte()
        Public Notes As String
        Public NotesTitle As String
        Public NotesFile As Byte()
        Public NotesFilename As String
        Public NotesFilenameExtension As String

        Public SetBatchPrintingFlag As Boolean
        Public SetStopFlag As Boolean
        Public SetCardWatchFlag As Boolean
        Public SetLostFlag As Boolean

        Public CardFingerprint As CardFingerprint

        Public LastName, FirstName, Tag As String

        ''' <summary>
        ''' Written to BatchReference; every later status query and update finds the import row by
        ''' this value.
        ''' </summary>
        Public GUID As Guid
        Public CreationDate, LastActivityDate As Date

        ''' <summary>
        ''' When set, the next credential number is taken from the stored procedure before the
        ''' insert and CredentialNumberPopulated is raised.
        ''' </summary>
        Public AutoCredentialNumber As Boolean
        Public CredentialNumberFromStoredProcedure As Integer

        ''' <summary>
        ''' Last RecordStatus read back from the import row: 0 is still pending, 1 is done, anything
        ''' else is treated as an error.
        ''' </summary>
        Public RecordStatus As Integer
        Public RecordStatusMessage As String
        ''' <summary>
        ''' Identity returned by the insert; the face and signature rows reference it, and
        ''' ClearImports deletes rows by it.
        ''' </summary>
        Public RecordCount As Integer
        Public FaceRecordCount As Integer
        Public SignatureRecordCount As Integer

        Public Status As ImportStatus

        ''' <summary>
        ''' Zero until GetCardID finds a matching card; the worker keeps retrying the lookup while
        ''' it is zero.
        ''' </summary>
        Public CardID As Integer
        ''' <summary>
        ''' Written as CardHolderId on the fingerprint row.
        ''' </summary>
        Public CardInfoID
        Public NotesID As Integer
        Public NotesFilesID
        Public CompanyID As Integer
        Public CardNumber As Integer
        Public CustomerCodeNumber As Integer

        ''' <summary>
        ''' Makes CheckExisting run its lookup only once per import.
        ''' </summary>
        Public ExistingChecked As Boolean
        ''' <summary>
        ''' Existing personal data of the matched card, keyed like Fields ("PersonalData" plus the
        ''' ID plus one).
        ''' </summary>
        Public ExistingPDF As New Dictionary(Of String, String)

        Public ExistingBadgeFormatID As Integer
    End Class


    ''' <summary>
    ''' Unknown until DetectSystemParameters checks the import table for an AgencyCode column; HSE
    ''' changes which fields GetCardID matches on.
    ''' </summary>
    Public Enum SMSInstallationTypeEnum
        Unknown = -1
        Standard = 0
        HSE = 1
    End Enum
    ''' <summary>
    ''' Major.Minor.Build from ReleaseVersion with BuildLevel as the revision; stays Nothing if no
    ''' version row is read.
    ''' </summary>
    Public SMSVersion As Version
    Public SMSInstallationType As SMSInstallationTypeEnum = SMSInstallationTypeEnum.Unknown

    Public Enum CardTypeEnum
        NonPIV = 0
        PIV = 1
    End Enum

    ''' <summary>
    ''' Values written to the Card table once the card is known; cardIdentifier is the key for the
    ''' row that is replaced.
    ''' </summary>
    Public Class CardFingerprint
        Public cardId As Integer
        Public cardType As Integer
        Public cardIdentifier As String
        Public fingerPrints As Byte()
        Public enterDate As DateTime
    End Class

    ''' <summary>
    ''' Runs the polling loop on a pool thread; call once, after Server is set.
    ''' </summary>
    Public Sub StartWorker()
        ThreadPool.QueueUserWorkItem(Sub() Worker())
    End Sub

    ''' <summary>
    ''' Only raises the flag; the loop exits at its next check, after its sleep.
    ''' </summary>
    Public Sub StopWorker()
        StopIt = True
    End Sub

    ''' <summary>
    ''' Use this rather than New: the fresh GUID is what links the import to its database row, and
    ''' both timestamps start the timeout clock.
    ''' </summary>
    Public Function CreateImport() As DataImport
        Dim Ret As New DataImport

        Ret.GUID = Guid.NewGuid
        Ret.CreationDate = Now
        Ret.LastActivityDate = Now

        Return Ret
    End Function

    ''' <summary>
    ''' Adds from a pool thread so the caller is not blocked while the worker holds DataImportsLock
    ''' for a long pass.
    ''' </summary>
    Public Sub AddImport(Import As DataImport)
        ThreadPool.QueueUserWorkItem(Sub(i As DataImport) AddImportThread(i), Import)
    End Sub

    Private Sub AddImportThread(Import As DataImport)
        ' Raised before waiting for the lock so the worker stops its pass early; cleared only
        ' after the list is changed.
        Pause = True
        SyncLock DataImportsLock
            If Import.Priority Then
                DataImports.Insert(0, Import)
            Else
                DataImports.Add(Import)
            End If
        End SyncLock
        Pause = False
    End Sub

    ''' <summary>
    ''' Packs the three flags into one object for QueueUserWorkItem.
    ''' </summary>
    Structure ClearImportsParameters
        Public All, Manual, Past As Boolean
    End Structure

    ''' <summary>
    ''' Set after each clear attempt, whether it worked or not; the worker starts another automatic
    ''' clear 5 or more minutes after it.
    ''' </summary>
    Private LastClearSuccessfulDate As Date
    ''' <summary>
    ''' Runs ClearImportsThread on the pool so the caller does not wait for the lock or the deletes.
    ''' </summary>
    Public Sub ClearImports(All As Boolean, Manual As Boolean, Past As Boolean)
        Dim CIP As New ClearImportsParameters()
        CIP.All = All
        CIP.Manual = Manual
        CIP.Past = Past

        ThreadPool.QueueUserWorkItem(Sub(o) ClearImportsThread(o), CIP)
    End Sub

    ''' <summary>
    ''' Removes matching imports from the list, collects their RecordCounts by table family, then
    ''' deletes their rows from the import database. Past deletes every row instead.
    ''' </summary>
    Public Sub ClearImportsThread(ClearImportsParameters As ClearImportsParameters)
        Pause = True
        Dim SearchListI As New StringBuilder
        Dim SearchListV As New StringBuilder

        SyncLock DataImportsLock
            ' Walks backwards so RemoveAt does not shift items that are still to be visited.
            For A = DataImports.Count - 1 To 0 Step -1
                ' An import is removed when All is set, or when it is Complete and its last
                ' activity is 4 or more hours old or Manual is set. For example, a Complete import
                ' last touched 1 hour ago stays on the worker's automatic clear but goes on a
                ' manual one.
                If ClearImportsParameters.All OrElse (DataImports(A).Status = ImportStatus.Complete AndAlso (DateDiff(DateInterval.Hour, DataImports(A).LastActivityDate, Now) >= 4 OrElse ClearImportsParameters.Manual)) Then
                    DataImports(A).Status = ImportStatus.Cleared
                    RaiseEvent Changed(DataImports(A))

                    ' Builds comma lists such as "12,15" for the IN clauses below, one for the
                    ' visitor tables and one for the others.
                    If DataImports(A).Visitor Then
                        If SearchListV.Length Then SearchListV.Append(",")
                        SearchListV.Append(DataImports(A).RecordCount)
                    Else
                        If SearchListI.Length Then SearchListI.Append(",")
                        SearchListI.Append(DataImports(A).RecordCount)
                    End If


                    ' Changed was raised with status Cleared before removal, so listeners see each
                    ' import leave.
                    DataImports.RemoveAt(A)
                End If
            Next
        End SyncLock
        ' Cleared before the database work, so the worker can resume while the deletes run.
        Pause = False

        Dim DCImport As New SqlConnection(GetCnString(Server, "multimaxImport"))
        Dim CommandImport As New SqlCommand("", DCImport)
        Dim strTables() As String = {"DataImportTable", "CardFaceImportTable", "CardSignatureImportTable"}

        Try
            ' Past clears all three tables and their Visitor counterparts, six tables in all,
            ' without regard to the collected lists.
            If ClearImportsParameters.Past Then
                DCImport.Open()

                For Each Table In strTables
                    ' The table names come from the fixed array above, not from input.
                    CommandImport.CommandText = "delete from " & Table
                    CommandImport.ExecuteNonQuery()

                    CommandImport.CommandText = "delete from Visitor" & Table
                    CommandImport.ExecuteNonQuery()
                Next

                Log_("Cleared past imports from database")
            ElseIf SearchListI.Length OrElse SearchListV.Length Then
                DCImport.Open()
                If SearchListI.Length Then
                    For Each Table In strTables
                        ' Deletes the data, face and signature rows that share each removed
                        ' import's RecordCount, for example "where RecordCount in (12,15)".
                        CommandImport.CommandText = "delete from " & Table & " where RecordCount in (" & SearchListI.ToString & ")"
                        CommandImport.ExecuteNonQuery()
                    Next
                End If

                If SearchListV.Length Then
                    For Each Table In strTables
                        CommandImport.CommandText = "delete from Visitor" & Table & " where RecordCount in (" & SearchListV.ToString & ")"
                        CommandImport.ExecuteNonQuery()
                    Next
                End If

                Log_("Cleared imports from database")
            End If

        Catch ex As Exception
            Log_("Error clearing imports from database: " & ex.Message)
        Finally
            DCImport.Close()
        End Try

        ' Failures are only logged, so this timestamp still advances and the next automatic
        ' attempt waits another 5 minutes.
        LastClearSuccessfulDate = Now
    End Sub

    ''' <summary>
    ''' Either command may be Nothing, and only the part for the given command runs. The import
    ''' command sets SMSInstallationType; the main command rebuilds the mandatory-field maps and
    ''' reads SMSVersion. Both commands need open connections.
    ''' </summary>
    Public Sub DetectSystemParameters(DCMultimax As SqlCommand, DCImport As SqlCommand)
        Dim DR As SqlDataReader

        If DCImport IsNot Nothing Then
            ' SchemaOnly returns column metadata without rows; an AgencyCode column marks an HSE
            ' installation, and otherwise it is Standard.
            DCImport.CommandText = "select * from DataImportTable"
            DR = DCImport.ExecuteReader(CommandBehavior.SchemaOnly)

            SMSInstallationType = SMSInstallationTypeEnum.Standard
            For Each Row In DR.GetSchemaTable.Rows
                If Row("ColumnName") = "AgencyCode" Then
                    SMSInstallationType = SMSInstallationTypeEnum.HSE
                    Exit For
                End If
            Next

            Log_("Installation Type: " & SMSInstallationType.ToString)
            DR.Close()
        End If

        If DCMultimax IsNot Nothing Then
            MandatoryCardHolderPDF = New Dictionary(Of Integer, List(Of String))
            MandatoryVisitorPDF = New Dictionary(Of Integer, List(Of String))

            ' Set back to Text because ConvertImportToSQL may have left the command set up for a
            ' stored procedure.
            DCMultimax.CommandType = CommandType.Text
            DCMultimax.CommandText = "select CompanyID, PersonalDataID from CardPersonalDataTitleTable where Mandatory = 1"
            DR = DCMultimax.ExecuteReader

            While DR.Read
                If Not MandatoryCardHolderPDF.ContainsKey(DR("CompanyID")) Then
                    MandatoryCardHolderPDF(DR("CompanyID")) = New List(Of String)
                End If
                ' & binds more loosely than +, so the ID is incremented first: PersonalDataID 2
                ' gives "PersonalData3", the key format used in Fields.
                MandatoryCardHolderPDF(DR("CompanyID")).Add("PersonalData" & DR("PersonalDataID") + 1)

                ' Kept in first-seen order; FillInMandatoryPDF falls back to the first with a list.
                If Not CompanyIDs.Contains(DR("CompanyID")) Then
                    CompanyIDs.Add(DR("CompanyID"))
                End If
            End While
            DR.Close()

            DCMultimax.CommandText = "select CompanyID, PersonalDataID from VisitorPersonalDataTitleTable where Mandatory = 1"
            DR = DCMultimax.ExecuteReader

            While DR.Read
                If Not MandatoryVisitorPDF.ContainsKey(DR("CompanyID")) Then
                    MandatoryVisitorPDF(DR("CompanyID")) = New List(Of String)
                End If
                MandatoryVisitorPDF(DR("CompanyID")).Add("PersonalData" & DR("PersonalDataID") + 1)

                If Not CompanyIDs.Contains(DR("CompanyID")) Then
                    CompanyIDs.Add(DR("CompanyID"))
                End If
            End While
            DR.Close()

            ' Only the first row is read.
            DCMultimax.CommandText = "Select top 1 ReleaseVersion, BuildLevel From VersionTable"
            DR = DCMultimax.ExecuteReader

            If DR.Read Then
                Try
                    SMSVersion = New Version(CStr(DR("ReleaseVersion")))
                    ' Missing parts of the release number come back as -1 and are set to 0, and
                    ' BuildLevel is stripped of parentheses to form the revision. For example,
                    ' ReleaseVersion "8.1" with BuildLevel "(45)" gives 8.1.0.45. If either step
                    ' throws, SMSVersion keeps the last value assigned to it.
                    SMSVersion = New Version(SMSVersion.Major, If(SMSVersion.Minor = -1, 0, SMSVersion.Minor), If(SMSVersion.Build = -1, 0, SMSVersion.Build), CInt(DirectCast(DR("BuildLevel"), String).Trim("("c, ")"c)))
                Catch ex As Exception
                End Try
            End If
            DR.Close()
        End If
    End Sub

    ''' <summary>
    ''' When the import's company has no mandatory list, the list of the first company seen during
    ''' detection that has one is used.
    ''' </summary>
    Private Sub FillInMandatoryPDF(Import As DataImport)
        ' Starts empty, so an import with no lists detected gets nothing filled in.
        Dim PDFList As New List(Of String)

        If Import.Visitor Then
            If MandatoryVisitorPDF.ContainsKey(Import.CompanyID) Then
                PDFList = MandatoryVisitorPDF(Import.CompanyID)
            ElseIf MandatoryVisitorPDF.Count Then
                ' Visitor fallback searches CompanyIDs in order for the first company with a
                ' visitor list.
                PDFList = MandatoryVisitorPDF(CompanyIDs.First(Function(ID) MandatoryVisitorPDF.ContainsKey(ID)))
            End If
        Else
            If MandatoryCardHolderPDF.ContainsKey(Import.CompanyID) Then
                PDFList = MandatoryCardHolderPDF(Import.CompanyID)
            ElseIf MandatoryCardHolderPDF.Count Then
                ' Cardholder fallback takes CompanyIDs(0); cardholder rows are added to CompanyIDs
                ' first, so with any cardholder list present that is its first company.
                PDFList = MandatoryCardHolderPDF(CompanyIDs(0))
            End If
        End If

        ' A mandatory field is filled only when both the card's existing value and the import's
        ' value are missing or empty. The single space gives the column a value while the existing
        ' data is left as it is.
        For Each PDF In PDFList
            If Not Import.ExistingPDF.ContainsKey(PDF) OrElse Import.ExistingPDF(PDF) = "" Then
                If Not Import.Fields.ContainsKey(PDF) OrElse Import.Fields(PDF) = "" Then
                    Import.Fields(PDF) = " "
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts imports not yet in a finished state; the result is accumulated in the function's own
    ''' return variable.
    ''' </summary>
    Public Function GetUnfinishedImports() As Integer
        SyncLock DataImportsLock
            For Each Import In DataImports
                Select Case Import.Status
                    Case ImportStatus.Cleared, ImportStatus.Complete, ImportStatus.Fatal_Error, ImportStatus.Timeout
                    Case Else
                        GetUnfinishedImports += 1
                End Select
            Next
        End SyncLock
    End Function

    ''' <summary>
    ''' Polling loop. Each pass sleeps, checks for unfinished imports, opens both connections, then
    ''' walks the list once. It applies as many consecutive steps to each import as are ready in
    ''' that pass, and closes the connections at the end.
    ''' </summary>
    Private Sub Worker()
        Dim DCImport As New SqlConnection()
        Dim CommandImport As New SqlCommand("", DCImport)

        Dim DCMultimax As New SqlConnection
        Dim CommandMultimax As New SqlCommand("", DCMultimax)

        Dim DR As SqlDataReader
        Dim sb As StringBuilder
        Dim strExistingNotes As String
        Dim blnNotesStart As Boolean
        Dim strNotesLines As String
        Dim ImportStatusOld As ImportStatus
        Dim blnStartedPollingWithNoConnection As Boolean

        ' Milliseconds between passes: 500 normally, 5000 after a stall or a pass-level error.
        Dim Sleep = 500
        Dim blnStalled As Boolean
        ' Reused for each stall nudge; built with New, so it has no fields, images or flags.
        Dim DummyImport As New DataImport

        Do Until StopIt
            Common.QuickSleep(Sleep)
            blnStalled = False

            ' With no server set, nothing is polled and the loop only sleeps.
            If Server <> "" Then
                SyncLock DataImportsLock
                    Dim blnUnfinishedImports As Boolean = False

                    ' Same finished-state test as GetUnfinishedImports.
                    For Each Import In DataImports
                        Select Case Import.Status
                            Case ImportStatus.Cleared, ImportStatus.Complete, ImportStatus.Fatal_Error, ImportStatus.Timeout
                            Case Else
                                blnUnfinishedImports = True
                        End Select
                    Next

                    ' Continue Do leaves the SyncLock block and skips connecting, so the 5-minute
                    ' automatic clear also waits until work is queued.
                    If blnUnfinishedImports = False Then Continue Do

                    Try
                        DCImport.ConnectionString = CommonDatabase.GetCnString(Server, "multimaxImport")
                        DCMultimax.ConnectionString = CommonDatabase.GetCnString(Server, "multimax")
                        ' Connections are opened for each pass and closed in Finally, so each pass
                        ' starts on a fresh connection.
                        DCImport.Open()
                        DCMultimax.Open()

                        ' Detection runs on the first pass that connects, and again if an earlier
                        ' attempt left either value unset.
                        If SMSInstallationType = SMSInstallationTypeEnum.Unknown OrElse MandatoryCardHolderPDF Is Nothing Then
                            DetectSystemParameters(CommandMultimax, CommandImport)
                        End If

                        If Messages.Count = 0 Then
                            CommandImport.CommandText = "select RecordStatus, Message from MessageTable"
                            DR = CommandImport.ExecuteReader

                            While DR.Read
                                Messages(CInt(DR("RecordStatus"))) = DR("Message")
                            End While
                            DR.Close()
                        End If

                        ' Position in the list, used to tell when the import just created is the
                        ' last one.
                        Dim i As Integer = 0
                        For Each Import In DataImports
                            ' An add or clear thread is waiting for the lock; the rest of the list
                            ' is handled on a later pass.
                            If Pause Then Exit For
                            ImportStatusOld = Import.Status

                            Try
                                If Import.Status = ImportStatus.Creating_Import Then
                                    ' Once the last import in the list has been inserted, newer
                                    ' imports wait until some import gets a final RecordStatus.
                                    ' For example, with three imports queued and the third
                                    ' inserted, a fourth added afterwards is held back until one
                                    ' of them reports 1 or an error.
                                    If blnStartedPollingWithNoConnection Then
                                        Log_("Existing imports have yet to be processed, waiting till next cycle...", Import)
                                    Else
                                        Log_("Status: " & Import.Status.ToString, Import)

                                        ' Passing the main command lets the conversion fetch a
                                        ' credential number and look up the existing card before
                                        ' the insert is built.
                                        CommandImport.CommandText = ConvertImportToSQL(Import, CommandMultimax)

                                        ' scope_identity() from the insert gives the new row's
                                        ' identity, which becomes the RecordCount.
                                        Import.RecordCount = CInt(CommandImport.ExecuteScalar)
                                        ' When a face or signature is present, ConvertImportToSQL leaves
                                        ' RecordStatus out of the insert. The image rows are added
                                        ' first, and the update below then writes RecordStatus =
                                        ' 0, so that column is only written after the images are
                                        ' in place.
                                        If Import.Face IsNot Nothing OrElse Import.Signature IsNot Nothing Then
                                            If Import.Face IsNot Nothing Then
                                                sb = New StringBuilder

                                                sb.AppendLine("insert into " & If(Import.Visitor, "Visitor", "") & "CardFaceImportTable (")
                                                sb.AppendLine("RecordCount")
                                                sb.AppendLine(",Face")
                                                sb.AppendLine(") values (")
                                                sb.AppendLine(Import.RecordCount)
                                                ' The image bytes are sent inline as a hex binary
                                                ' literal.
                                                sb.AppendLine(",0x" & Common.GetHexString(Import.Face))
                                                sb.AppendLine(") select scope_identity()")

                                                CommandImport.CommandText = sb.ToString

                                                Log_("Inserting face", Import)

                                                Import.FaceRecordCount = CommandImport.ExecuteScalar
                                            End If

                                            If Import.Signature IsNot Nothing Then
                                                sb = New StringBuilder

                                                sb.AppendLine("insert into " & If(Import.Visitor, "Visitor", "") & "CardSignatureImportTable (")
                                                sb.AppendLine("RecordCount")
                                                sb.AppendLine(",Signature")
                                                sb.AppendLine(") values (")
                                                sb.AppendLine(Import.RecordCount)
                                                sb.AppendLine(",0x" & Common.GetHexString(Import.Signature))
                                                sb.AppendLine(") select scope_identity()")

                                                CommandImport.CommandText = sb.ToString

                                                Log_("Inserting signature", Import)

                                                Import.SignatureRecordCount = CommandImport.ExecuteScalar
                                            End If

                                            'faceFile and signatureFile need to be set here since
                                            'they cause SMS to delete the existing face/signature image
                                            CommandImport.CommandText = "update " & If(Import.Visitor, "Visitor", "") & "DataImportTable set " &
                                                    If(Import.Face Is Nothing, "", "FaceFile=1,") &
                                                    If(Import.Signature Is Nothing, "", "SignatureFile=1,") &
                                                    "RecordStatus = 0 where BatchReference = '" & Import.GUID.ToString & "'"

                                            Log_("Updating for face/signature", Import)

                                            CommandImport.ExecuteNonQuery()
                                        End If

                                        Import.LastActivityDate = Now
                                        Import.Status = ImportStatus.Getting_Import_Status
                                        ' The flag is only set when this import is the last in the
                                        ' list, so earlier imports in the same pass do not hold
                                        ' back the later ones.
                                        If i = DataImports.Count - 1 Then
                                            blnStartedPollingWithNoConnection = True
                                        End If
                                    End If
                                End If

                                If Import.Status = ImportStatus.Getting_Import_Status Then
                                    Log_("Status: " & Import.Status.ToString, Import)

                                    ' Each pass reads the row's RecordStatus again, using the
                                    ' BatchReference set at creation.
                                    CommandImport.CommandText = "select RecordStatus from " & If(Import.Visitor, "Visitor", "") & "DataImportTable where BatchReference = '" & Import.GUID.ToString & "'"
                                    ' A missing row gives a status of 0 through SafeInt, so the
                                    ' import keeps polling.
                                    Import.RecordStatus = SafeInt(CommandImport.ExecuteScalar)
                                    ' A status not found in MessageTable throws here; the error
                                    ' goes to Err and the import keeps its status for the next
                                    ' pass.
                                    Import.RecordStatusMessage = Messages(Import.RecordStatus)

                                    ' 0 keeps polling; 1 moves on, or finishes a Delete request
                                    ' since no card is left to update; any other value is final.
                                    Select Case Import.RecordStatus
                                        Case 0
                                        Case 1
                                            If Import.RecordRequest = RecordRequests.Delete Then
                                                Import.Status = ImportStatus.Complete
                                            Else
                                                Import.Status = ImportStatus.Getting_CardID
                                            End If
                                        Case Else
                                            Import.Status = ImportStatus.Fatal_Error
                                    End Select

                                    Log_("RecordStatusMessage: " & Import.RecordStatusMessage, Import)

                                    ' Any result other than pending releases imports held back by
                                    ' the polling flag.
                                    If Import.Status <> ImportStatus.Getting_Import_Status Then
                                        Import.LastActivityDate = Now
                                        blnStartedPollingWithNoConnection = False
                                        RaiseEvent InitialImportComplete(Import)
                                    End If
                                End If

                                ' Lookup uses the import's fields, so a card that does not exist
                                ' yet is looked up again on each pass until it appears or the
                                ' import times out.
                                If Import.Status = ImportStatus.Getting_CardID Then
                                    Log_("Status: " & Import.Status.ToString, Import)

                                    If Import.CardID = 0 Then
                                        GetCardID(Import, CommandMultimax)
                                    End If

                                    ' Non-zero CardID counts as True here.
                                    If Import.CardID Then
                                        Import.Status = ImportStatus.SettingFlags
                                    End If
                                End If

                                ' Each set flag turns on one column of CardInfoTable for this
                                ' card; these updates only set flags and never clear one.
                                If Import.Status = ImportStatus.SettingFlags Then
                                    If Import.SetBatchPrintingFlag Then
                                        Log_("Status: Setting Batch Printing flag", Import)

                                        CommandMultimax.CommandText = "update CardInfoTable set PrintBadge=1 where CardID=" & Import.CardID
                                        CommandMultimax.ExecuteNonQuery()
                                    End If

                                    If Import.SetStopFlag Then
                                        Log_("Status: Setting Stop flag", Import)

                                        CommandMultimax.CommandText = "update CardInfoTable set StopBadge=1 where CardID=" & Import.CardID
                                        CommandMultimax.ExecuteNonQuery()
                                    End If

                                    If Import.SetCardWatchFlag Then
                                        Log_("Status: Setting Card Watch flag", Import)

                                        CommandMultimax.CommandText = "update CardInfoTable set CardWatch=1 where CardID=" & Import.CardID
                                        CommandMultimax.ExecuteNonQuery()
                                    End If
                                    If Import.SetLostFlag Then
                                        Log_("Status: Setting Card Lost flag", Import)

                                        CommandMultimax.CommandText = "update CardInfoTable set Lost=1 where CardID=" & Import.CardID
                                        CommandMultimax.ExecuteNonQuery()
                                    End If

                                    ' Steps fall through within one pass, so notes, file and
                                    ' fingerprint can all run right after the card is found.
                                    Import.Status = ImportStatus.Adding_Notes
                                End If

                                If Import.Status = ImportStatus.Adding_Notes Then
                                    ' A notes file alone still goes through the notes step,
                                    ' because the file row needs a NotesID to attach to.
                                    If Import.NotesTitle = "" AndAlso Import.NotesFilename = "" Then
                                        Import.Status = ImportStatus.Adding_NotesFile
                                    Else
                                        Log_("Status: " & Import.Status.ToString, Import)

                                        ' Visitors and cardholders use different ScreenID values;
                                        ' the card's notes are found by ScreenID together with
                                        ' CardID.
                                        CommandMultimax.CommandText = "select NotesID, Notes from NotesTable where ScreenID = " & If(Import.Visitor, 461, 210) & " And ScreenAttributeID = " & Import.CardID
                                        DR = CommandMultimax.ExecuteReader

                                        strExistingNotes = ""
                                        If DR.Read Then
                                            ' Notes are stored as bytes ending in a null; they are
                                            ' decoded as ASCII and the trailing nulls trimmed
                                            ' before editing.
                                            strExistingNotes = Encoding.ASCII.GetString(DR("Notes")).TrimEnd(ChrW(0))
                                            Import.NotesID = DR("NotesID")
                                            Log_("Had existing notes: " & strExistingNotes, Import)
                                        End If

                                        DR.Close()
                                        sb = New StringBuilder

                                        ' With no title the existing text is carried over
                                        ' unchanged, so only a missing notes row is created and an
                                        ' existing one is not updated.
                                        If Import.NotesTitle = "" Then
                                            If strExistingNotes <> "" Then
                                                sb.AppendLine(strExistingNotes)
                                            End If
                                        Else
                                            ' Drops any earlier section with this title and
                                            ' appends the new one at the end. For example, "A /
                                            ' ---Start X / old / ---End X / B" with title X and
                                            ' notes "new" becomes "A / B / ---Start X / new /
                                            ' ---End X".
                                            Using NotesReader As New StringReader(strExistingNotes)
                                                blnNotesStart = False
                                                strNotesLines = NotesReader.ReadLine

                                                Do While strNotesLines IsNot Nothing
                                                    If strNotesLines.StartsWith("---Start " & Import.NotesTitle) Then
                                                        blnNotesStart = True
                                                    ElseIf strNotesLines.StartsWith("---End " & Import.NotesTitle) Then
                                                        blnNotesStart = False
                                                    ElseIf Not blnNotesStart Then
                                                        sb.AppendLine(strNotesLines)
                                                    End If
                                                    strNotesLines = NotesReader.ReadLine
                                                Loop
                                            End Using
                                            sb.AppendLine("---Start " & Import.NotesTitle)
                                            sb.AppendLine(Import.Notes)
                                            sb.AppendLine("---End " & Import.NotesTitle)
                                        End If

                                        ' Adds the null that was trimmed when the notes were read
                                        ' back.
                                        sb.Append(vbNullChar)

                                        ' An existing row is only updated when a titled section
                                        ' changed; otherwise a new row is inserted and its
                                        ' identity kept for the notes-file step.
                                        If Import.NotesID Then
                                            If Import.NotesTitle <> "" Then
                                                CommandMultimax.CommandText = "update NotesTable set Notes = 0x" & Common.GetHexString(sb.ToString) & " where NotesID = " & Import.NotesID
                                                CommandMultimax.ExecuteNonQuery()
                                            End If
                                        Else
                                            CommandMultimax.CommandText = "insert into NotesTable (ScreenID, ScreenAttributeID, Notes, CompanyID) values (" & If(Import.Visitor, 461, 210) & ", " & Import.CardID & ", 0x" & Common.GetHexString(sb.ToString) & ", " & Import.CompanyID & ") select scope_identity()"
                                            Import.NotesID = CommandMultimax.ExecuteScalar
                                        End If

                                        Import.Status = ImportStatus.Adding_NotesFile
                                        Import.LastActivityDate = Now
                                    End If
                                End If

                                If Import.Status = ImportStatus.Adding_NotesFile Then
                                    ' The step always moves on to the fingerprint step, whether a
                                    ' file was given or not.
                                    If Import.NotesFilename <> "" Then
                                        Log_("Status: " & Import.Status.ToString, Import)

                                        ' At most one file per extension is kept: a file with the
                                        ' same extension under this NotesID is overwritten, and
                                        ' otherwise a new row is added.
                                        CommandMultimax.CommandText = "select NotesFilesID from NotesFilesTable where NotesID = " & Import.NotesID & " and Filename like '%." & EscapeSQL(Import.NotesFilenameExtension) & "'"
                                        Import.NotesFilesID = SafeInt(CommandMultimax.ExecuteScalar)
                                        If Import.NotesFilesID Then
                                            Log_("Had NotesFiles: " & Import.NotesFilesID, Import)

                                            CommandMultimax.CommandText = "update NotesFilesTable set Filename = '" &
                                                EscapeSQL(Import.NotesFilename) & "." & EscapeSQL(Import.NotesFilenameExtension) &
                                                "', NotesFile = 0x" & Common.GetHexString(Import.NotesFile) &
                                                " where NotesFilesID = " & Import.NotesFilesID
                                        Else
                                            CommandMultimax.CommandText = "insert into NotesFilesTable (NotesID, Filename, NotesFile) values (" & Import.NotesID & ", '" & EscapeSQL(Import.NotesFilename) & "." & EscapeSQL(Import.NotesFilenameExtension) & "', 0x" & Common.GetHexString(Import.NotesFile) & ")"
                                        End If
                                        CommandMultimax.ExecuteNonQuery()

                                        Import.LastActivityDate = Now
                                    End If

                                    ' Reached only when Adding_NotesFile ran in this pass, so a
                                    ' pass can take one import from card lookup through to
                                    ' Complete.
                                    Import.Status = ImportStatus.Adding_CardFingerprint
                                End If

                                If Import.Status = ImportStatus.Adding_CardFingerprint Then
                                    If Import.CardFingerprint IsNot Nothing Then
                                        Log_("Status: " & Import.Status.ToString, Import)

                                        ' Any row with the same cardIdentifier is removed first,
                                        ' so re-importing a card replaces its fingerprint row.
                                        CommandMultimax.CommandText = "delete from Card where cardIdentifier = '" & EscapeSQL(Import.CardFingerprint.cardIdentifier) & "'"
                                        CommandMultimax.ExecuteNonQuery()

                                        ' Status is always 1; enterDate is sent as a sortable
                                        ' yyyy-MM-ddTHH:mm:ss text, and CardHolderId is filled
                                        ' from CardInfoID.
                                        CommandMultimax.CommandText = "insert into Card (status, cardType, cardIdentifier, fingerPrints, enterDate, CardHolderId) values (" _
                                            & "1, " & Import.CardFingerprint.cardType & ", " _
                                            & "'" & EscapeSQL(Import.CardFingerprint.cardIdentifier) & "', " _
                                            & "0x" & Common.GetHexString(Import.CardFingerprint.fingerPrints) & ", " _
                                            & "'" & Import.CardFingerprint.enterDate.ToString("yyyy-MM-ddTHH:mm:ss") & "', " _
                                            & Import.CardInfoID & ")"
                                        CommandMultimax.ExecuteNonQuery()

                                        Import.LastActivityDate = Now
                                    End If

                                    Import.Status = ImportStatus.Complete
                                End If

                                ' Measured from LastActivityDate, which each step refreshes.
                                ' Complete, Fatal_Error and Timeout are end states and keep their status.
                                If Import.Status <> ImportStatus.Complete AndAlso Import.Status <> ImportStatus.Timeout AndAlso Import.Status <> ImportStatus.Fatal_Error AndAlso
                                        DateDiff(DateInterval.Second, Import.LastActivityDate, Now) > Timeout Then
                                    Import.Status = ImportStatus.Timeout

                                    Log_("Status: " & Import.Status.ToString, Import)
                                End If

                                ' Any import waiting on its RecordStatus for more than
                                ' TimeoutStalled seconds marks the whole pass as stalled.
                                If Import.Status = ImportStatus.Getting_Import_Status AndAlso
                                        DateDiff(DateInterval.Second, Import.LastActivityDate, Now) > TimeoutStalled Then
                                    blnStalled = True
                                End If

                            Catch ex As System.Exception
                                ' A failure in one import is reported and the loop goes on to the
                                ' next import; the import keeps whatever status it reached.
                                RaiseEvent Err(ex)
                            End Try
                            ' Compared against the status at the start of this import's turn, so
                            ' Changed is raised at most once per import per pass.
                            If ImportStatusOld <> Import.Status Then
                                RaiseEvent Changed(Import)
                            End If
                            i += 1
                        Next

                        ' The automatic clear only removes imports that are Complete and 4 or more
                        ' hours idle; it runs on the pool and waits for this lock.
                        If DateDiff(DateInterval.Minute, LastClearSuccessfulDate, Now) >= 5 Then
                            ClearImports(False, False, False)
                        End If

                        ' After a stall the pass rate drops to 5 seconds, and a throwaway row is
                        ' inserted and deleted in the import table to nudge processing.
                        If blnStalled Then
                            Sleep = 5000
                            Log_("Import stalled, slowing polling to 5 seconds and creating dummy record to try and jumpstart import")
                            Try
                                ' No command is passed, so no credential number or card lookup
                                ' happens for the dummy row; its insert includes RecordStatus 0.
                                CommandImport.CommandText = ConvertImportToSQL(DummyImport)
                                CommandImport.ExecuteNonQuery()
                                CommandImport.CommandText = "delete from DataImportTable where BatchReference = '" & DummyImport.GUID.ToString & "'"
                                CommandImport.ExecuteNonQuery()
                            Catch ex As Exception
                                Log_("Error creating dummy record: " & ex.Message)
                            End Try
                        Else
                            Sleep = 500
                        End If
                    Catch ex As System.Exception
                        ' A connection or setup failure slows polling until a pass succeeds.
                        Sleep = 5000
                        RaiseEvent Err(ex)
                    Finally
                        ' Closing happens on every path, including the early exit taken when Pause
                        ' is set.
                        DCImport.Close()
                        DCMultimax.Close()
                    End Try
                End SyncLock
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Runs once per import: finds the existing card and, if one is found, loads its personal data
    ''' into ExistingPDF.
    ''' </summary>
    Public Sub CheckExisting(Import As DataImport, DCMultimax As SqlCommand)

        If Import.ExistingChecked = False Then

            GetCardID(Import, DCMultimax)

            If Import.CardID Then

                DCMultimax.CommandText = "select PersonalDataItem, PersonalDataID from CardHolderPersonalDataXrTable where CardID = " & Import.CardID
                ' Replace switches the cross-reference table to the visitor one; only the table
                ' name contains "CardHolder".
                If Import.Visitor Then DCMultimax.CommandText = DCMultimax.CommandText.Replace("CardHolder", "Visitor")

                Using DR = DCMultimax.ExecuteReader()

                    While DR.Read()
                        ' Keys use the same "PersonalData" plus the ID plus one format as Fields,
                        ' so FillInMandatoryPDF can compare the two directly.
                        Import.ExistingPDF("PersonalData" & CInt(DR("PersonalDataID")) + 1) = SafeNull(DR("PersonalDataItem"))
                    End While

                End Using

            End If

            ' Set even when no card was found, so the lookup is not repeated for this import.
            Import.ExistingChecked = True

        End If

    End Sub
    ''' <summary>
    ''' Finds the card by matching the import's identity fields against CardInfoTable joined to
    ''' CardHolderTable. On a match it copies the IDs and numbers into the import; otherwise CardID
    ''' is left as it was.
    ''' </summary>
    Public Sub GetCardID(Import As DataImport, DCMultimax As SqlCommand)
        Dim sb As New StringBuilder
        Dim dic As New Dictionary(Of String, String)

        If Import.Fields.ContainsKey("FirstName") Then
            dic("FirstName") = Import.Fields("FirstName")
        End If

        If Import.Fields.ContainsKey("LastName") Then
            dic("LastName") = Import.Fields("LastName")
        End If


        ' Standard installations match on card number and customer code; HSE ones match on system,
        ' agency and issue level, plus PIV or non-PIV fields.
        If SMSInstallationType = SMSInstallationTypeEnum.Standard Then
            If Import.Fields.ContainsKey("CardNumber") Then
                dic("CardNumber") = Import.Fields("CardNumber")
            End If

            If Import.Fields.ContainsKey("CustomerCode") Then
                dic("CustomerCodeNumber") = Import.Fields("CustomerCode")
            End If
        Else
            If Import.Fields.ContainsKey("SystemCode") Then
                dic("SystemCode") = Import.Fields("SystemCode")
            End If

            If Import.Fields.ContainsKey("AgencyCode") Then
                dic("AgencyCode") = Import.Fields("AgencyCode")
            End If

            If Import.Fields.ContainsKey("CredentialIssueLevel") Then
                ' Import field names are mapped to the column names: CredentialIssueLevel goes to
                ' CardIssueLevel here, CustomerCode to CustomerCodeNumber above.
                dic("CardIssueLevel") = Import.Fields("CredentialIssueLevel")
            End If

            If Import.CardType = CardTypeEnum.PIV Then
                If Import.Fields.ContainsKey("CredentialSeriesCode") Then
                    dic("CredentialSeriesCode") = Import.Fields("CredentialSeriesCode")
                End If

                If Import.Fields.ContainsKey("OrganisationIdentifier") Then
                    dic("OrganisationIdentifier") = Import.Fields("OrganisationIdentifier")
                End If

                If Import.Fields.ContainsKey("OrganisationCategory") Then
                    dic("OrganisationCategory") = Import.Fields("OrganisationCategory")
                End If

                If Import.Fields.ContainsKey("OrganisationAssociation") Then
                    dic("OrganisationAssociation") = Import.Fields("OrganisationAssociation")
                End If

                If Import.Fields.ContainsKey("PersonIdentifier") Then
                    dic("PersonIdentifier") = Import.Fields("PersonIdentifier")
                End If

                ' On major version 8 and later the PIV card number is matched against
                ' CredentialNumber instead of CardNumber.
                If SMSVersion.Major >= 8 Then
                    If Import.Fields.ContainsKey("CardNumber") Then
                        dic("CredentialNumber") = Import.Fields("CardNumber")
                    End If
                Else
                    If Import.Fields.ContainsKey("CardNumber") Then
                        dic("CardNumber") = Import.Fields("CardNumber")
                    End If
                End If

            Else
                If Import.Fields.ContainsKey("CardNumber") Then
                    dic("CardNumber") = Import.Fields("CardNumber")
                End If

                ' For non-PIV cards the CredentialNumber field is matched against
                ' CustomerCodeNumber.
                If Import.Fields.ContainsKey("CredentialNumber") Then
                    dic("CustomerCodeNumber") = Import.Fields("CredentialNumber")
                End If

            End If

        End If


        ' Every condition is appended with a trailing "and", which is trimmed off after the loop.
        sb.Append("Select CardInfoTable.CardInfoID, CardInfoTable.CardID, CompanyID, CardNumber, CustomerCodeNumber from CardInfoTable inner join CardHolderTable on CardInfoTable.CardID = CardHolderTable.CardID where")
        For Each kvp In dic
            ' Empty values are left out of the match. For example, FirstName "Ann" with an empty
            ' LastName gives " FirstName = 'Ann' and", which the trim turns into "where FirstName
            ' = 'Ann' ".
            If kvp.Value.Length Then
                sb.Append(" " & kvp.Key & " = '" & EscapeSQL(kvp.Value) & "' and")
            End If
        Next
        ' With no non-empty value the three characters removed come from "where" itself, so the
        ' query text cannot run and ExecuteReader throws to the caller.
        sb.Remove(sb.Length - "and".Length, "and".Length)

        DCMultimax.CommandText = sb.ToString
        Using DR As SqlDataReader = DCMultimax.ExecuteReader
            If DR.Read Then
                ' Only the first matching row is used.
                Import.CardID = DR("CardID")
                Import.CardInfoID = DR("CardInfoID")
                Import.CompanyID = DR("CompanyID")
                Import.CardNumber = DR("CardNumber")
                Import.CustomerCodeNumber = DR("CustomerCodeNumber")
                Import.LastActivityDate = Now
            End If
        End Using

        Log_("CardID: " & Import.CardID, Import)
    End Sub

    ''' <summary>
    ''' Joins the items one per line with a "..." line between each pair; for example, ["a", "b"]
    ''' gives "a", "...", "b", each on its own line.
    ''' </summary>
    Public Function ConvertListOfStringToString(ListOfString As List(Of String)) As String
        Dim oSB As New StringBuilder
        For A As Integer = 0 To ListOfString.Count - 1
            oSB.AppendLine(ListOfString(A))
            If ListOfString.Count > 1 AndAlso Not ListOfString.Count - 1 = A Then
                oSB.AppendLine("...")
            End If
        Next
        Return oSB.ToString
    End Function

    ''' <summary>
    ''' Builds the insert for the import table and returns its text; the query returns the new
    ''' identity. With a main command, it first fetches a credential number, detects parameters if
    ''' needed and applies the existing-card options, which may change Fields.
    ''' </summary>
    Public Function ConvertImportToSQL(Import As DataImport, Optional DCMultimax As SqlCommand = Nothing) As String
        Dim sb As New StringBuilder

        If DCMultimax IsNot Nothing Then
            ' Uses the shared command as a stored-procedure call, so the command type is set back
            ' to Text straight after.
            If Import.AutoCredentialNumber Then
                DCMultimax.CommandType = CommandType.StoredProcedure
                DCMultimax.CommandText = "NextCredentialCodeQuery"
                Import.CredentialNumberFromStoredProcedure = CInt(DCMultimax.ExecuteScalar)
                RaiseEvent CredentialNumberPopulated(Import)
            End If

            DCMultimax.CommandType = CommandType.Text

            ' Only the main-database detection is run here; the installation type is left to the
            ' worker's own check.
            If MandatoryCardHolderPDF Is Nothing Then
                DetectSystemParameters(DCMultimax, Nothing)
            End If

            ' The existing-card lookup serves both options and, through ExistingChecked, runs only
            ' once per import.
            If AutoMandatoryPDF OrElse AutoDontReplaceBadgeFormat Then
                CheckExisting(Import, DCMultimax)
            End If

            If AutoMandatoryPDF Then
                FillInMandatoryPDF(Import)
            End If

            ' CardID is non-zero only when an existing card was found, so new cards keep their
            ' BadgeFormatID.
            If AutoDontReplaceBadgeFormat Then
                If Import.CardID AndAlso
                        Import.Fields.ContainsKey("BadgeFormatID") Then
                    Import.Fields.Remove("BadgeFormatID")

                End If
            End If
        End If

        ' ImportNow is always 1 and RecordRequest holds the enum's numeric value.
        sb.AppendLine("insert into " & If(Import.Visitor, "Visitor", "") & "DataImportTable (")
        sb.AppendLine("BatchReference")
        sb.AppendLine(",ImportNow")
        sb.AppendLine(",RecordRequest")

        ' RecordStatus is sent only without a face or signature. With either, the worker sets it
        ' after the image rows exist.
        If Import.Face Is Nothing AndAlso Import.Signature Is Nothing Then
            sb.AppendLine(",RecordStatus")
        End If

        ' Fields is not changed between this loop and the values loop, so each column lines up
        ' with its value.
        For Each kvp In Import.Fields
            sb.AppendLine("," & QuoteColumnName(kvp.Key))
        Next
        sb.AppendLine(") values (")

        ' The GUID is written as text in BatchReference; the worker and GetImportStatus later find
        ' the row by it.
        sb.AppendLine("'" & Import.GUID.ToString & "'")
        sb.AppendLine(",1") 'ImportNow
        sb.AppendLine("," & CInt(Import.RecordRequest))

        If Import.Face Is Nothing AndAlso Import.Signature Is Nothing Then
            sb.AppendLine(",0") 'RecordStatus
        End If

        ' Every field value is sent as a quoted string, whatever the column type.
        For Each kvp In Import.Fields
            sb.AppendLine(",'" & EscapeSQL(kvp.Value) & "'")

        Next
        sb.AppendLine(") select scope_identity()")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Polls the import row every half second until RecordStatus is 1, is an error code, or stays 0
    ''' for longer than the timeout. It then returns only on 1 and throws with the status message
    ''' otherwise.
    ''' </summary>
    Public Sub GetImportStatus(ByRef Import As DataImport, Optional DCImport As SqlCommand = Nothing, Optional Timeout_ As Integer = Nothing)

        ' An Integer parameter defaulting to Nothing is 0, so passing 0 also selects the class
        ' Timeout.
        If Timeout_ = Nothing Then Timeout_ = Timeout

        Dim CleanupImportCnx As Boolean
        ' Opened and closed here only when no command is passed; a passed command must already be
        ' on an open connection.
        Dim ImportCnx As New SqlConnection(GetCnString(Server, "multimaxImport"))
        If DCImport Is Nothing Then
            DCImport = New SqlCommand("", ImportCnx)
            CleanupImportCnx = True
            ImportCnx.Open()
        End If

        Dim DR As SqlDataReader

        Dim StartTime = Now
        Do
            Thread.Sleep(500) 'Give the server some time to import the record

            ' Joining MessageTable returns the status and its message together; if no row matches,
            ' the previous RecordStatus is kept for the check below.
            DCImport.CommandText = "SELECT   MessageTable.RecordStatus,  MessageTable.Message " &
                    "FROM         MessageTable INNER JOIN " &
                    If(Import.Visitor, "Visitor", "") & "DataImportTable ON MessageTable.RecordStatus = " & If(Import.Visitor, "Visitor", "") & "DataImportTable.RecordStatus" &
                    " where BatchReference = '" & Import.GUID.ToString & "'"
            DR = DCImport.ExecuteReader

            If DR.Read Then
                Import.RecordStatus = CInt(DR("RecordStatus"))
                Import.RecordStatusMessage = DR("Message")
            End If
            DR.Close()

            ' Status 0 loops again until the elapsed seconds pass the timeout. For example, with a
            ' timeout of 10 the loop stops on the first check after 10 seconds.
            Select Case Import.RecordStatus
                Case 1
                    Exit Do
                Case 0
                    If DateDiff(DateInterval.Second, StartTime, Now) > Timeout_ Then
                        Exit Do
                    End If
                Case Else
                    Exit Do
            End Select
        Loop

        If CleanupImportCnx Then
            ImportCnx.Close()
        End If

        ' Both a pending status after timeout and an error status throw, with the message read
        ' from MessageTable as the text.
        If Import.RecordStatus = 0 Then
            Throw New Exception(Import.RecordStatusMessage)
        ElseIf Import.RecordStatus <> 1 Then
            Throw New Exception(Import.RecordStatusMessage)
        End If
    End Sub


    ''' <summary>
    ''' Brackets the name and doubles any closing bracket inside it: "a]b" becomes "[a]]b]".
    ''' </summary>
    Private Shared Function QuoteColumnName(Name As String) As String
        Return "[" & Name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Prefixes the message with the component name and, when an import is given, its GUID, then
    ''' raises Log.
    ''' </summary>
    Private Sub Log_(s As String, Optional Import As DataImport = Nothing)
        s = "DataImporter: " & If(Import Is Nothing, "", Import.GUID.ToString & ": ") & s
        RaiseEvent Log(s)
    End Sub

End Class
