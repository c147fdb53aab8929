' Stand-in for Microsoft SQL Server, which can't be had here: serves the TDS protocol on
' 127.0.0.1, as much of it as SqlClient uses with a SQL login (any login is accepted), over one
' SQLite database made from Schema.sql. The T-SQL that SQLite lacks is rewritten plainly.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Mono.Data.Sqlite

Public Class TdsServer
    Implements IDisposable

    Private Const PacketSize As Integer = 4096
    Private Const SpExecuteSql As Integer = 10
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private ReadOnly Listener As TcpListener
    Private ReadOnly Db As SqliteConnection

    Public ReadOnly Property Port As Integer

    ''' <summary>
    ''' Port 0 takes a free port. A database file that does not exist yet, or ":memory:", is made
    ''' from the schema.
    ''' </summary>
    Public Sub New(Port As Integer, DatabaseFile As String)
        Dim Fresh = DatabaseFile = ":memory:" OrElse Not File.Exists(DatabaseFile)
        Db = New SqliteConnection("Data Source=" & DatabaseFile)
        Db.Open()
        If Fresh Then
            Using Schema As New StreamReader(GetType(TdsServer).Assembly.GetManifestResourceStream("Schema.sql")),
                  Command As New SqliteCommand(Schema.ReadToEnd, Db)
                Command.ExecuteNonQuery()
            End Using
        End If
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Me.Port = DirectCast(Listener.LocalEndpoint, IPEndPoint).Port
        ' Each client gets its own thread, but every session runs its statements on this one
        ' SQLite connection, one at a time under SyncLock Db, where SQL Server gives each session
        ' its own.
        Call New Thread(AddressOf Accept) With {.IsBackground = True}.Start()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim Client = Listener.AcceptTcpClient()
                Call New Thread(Sub() Serve(Client)) With {.IsBackground = True}.Start()
            Loop
        Catch ex As SocketException
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(Client As TcpClient)
        Using Client
            Dim Stream = Client.GetStream()
            Try
                Do
                    Dim Type As Byte
                    Dim Message = ReadMessage(Stream, Type)
                    If Message Is Nothing Then Exit Do
                    Dim Tokens As New Tokens
                    Select Case Type
                        Case &H12 ' PRELOGIN: version, no encryption, no instance, no MARS
                            ' Encryption is always answered as not supported, so a client that
                            ' requires encryption cannot connect, unlike SQL Server, which can
                            ' offer TLS.
                            Tokens.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                                     11, 0, 0, 0, 0, 0, 2, 0, 0})
                        Case &H10 ' LOGIN7
                            Tokens.LoginAck()
                        Case &H1 ' SQL batch, after its ALL_HEADERS
                            Dim Skip = BitConverter.ToInt32(Message, 0)
                            Execute(Encoding.Unicode.GetString(Message, Skip, Message.Length - Skip), New List(Of SqliteParameter), Tokens)
                        Case &H3
                            Rpc(Message, Tokens)
                        Case Else ' an attention, or what is not served
                            Tokens.Done(&H20, 0)
                    End Select
                    Send(Stream, Tokens.ToArray)
                Loop
            Catch ex As IOException
                ' The client went away.
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' The payload of one message, joined from its packets; Nothing when the client has closed.
    ''' </summary>
    Private Shared Function ReadMessage(Stream As Stream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header = ReadExactly(Stream, 8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Dim Length = Header(2) * 256 + Header(3) - 8
            Message.Write(ReadExactly(Stream, Length), 0, Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray
        Loop
    End Function

    Private Shared Function ReadExactly(Stream As Stream, Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done = 0
        Do While Done < Count
            Dim Read = Stream.Read(Buffer, Done, Count - Done)
            If Read = 0 Then Return Nothing
            Done += Read
        Loop
        Return Buffer
    End Function

    Private Shared Sub Send(Stream As Stream, Payload As Byte())
        Dim Offset = 0
        Dim PacketID As Byte = 1
        Do
            Dim Length = Math.Min(PacketSize - 8, Payload.Length - Offset)
            Dim Last = Offset + Length = Payload.Length
            Stream.Write({4, If(Last, 1, 0), CByte((Length + 8) >> 8), CByte((Length + 8) And &HFF), 0, 0, PacketID, 0}, 0, 8)
            Stream.Write(Payload, Offset, Length)
            Offset += Length
            PacketID = CByte((PacketID + 1) And &HFF)
            If Last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' sp_executesql runs its statement with the values that follow; a stored procedure by name
    ''' runs its body from the Procedures table.
    ''' </summary>
    Private Sub Rpc(Message As Byte(), Tokens As Tokens)
        Try
            Dim Reader As New BinaryReader(New MemoryStream(Message), Encoding.Unicode)
            Reader.ReadBytes(Reader.ReadInt32() - 4)
            Dim NameLength = Reader.ReadUInt16()
            Dim ProcID As Integer, ProcName As String = Nothing
            If NameLength = &HFFFF Then ProcID = Reader.ReadUInt16() Else ProcName = New String(Reader.ReadChars(NameLength))
            Reader.ReadUInt16() ' option flags
            Dim Values As New List(Of SqliteParameter)
            Do While Reader.BaseStream.Position < Reader.BaseStream.Length
                Dim Name = New String(Reader.ReadChars(Reader.ReadByte()))
                Reader.ReadByte() ' status flags
                Values.Add(New SqliteParameter(Name, ReadValue(Reader)))
            Loop
            Dim Sql As String
            ' Of the procedure ids that TDS allows in place of a name, only 10, sp_executesql, is
            ' run; any other id is looked up with no name and gets the not-found error.
            If ProcID = SpExecuteSql Then
                Sql = Values(0).Value
                Values.RemoveRange(0, Math.Min(2, Values.Count))
            Else
                SyncLock Db
                    Using Command As New SqliteCommand("select Body from Procedures where Name = @Name", Db)
                        Command.Parameters.AddWithValue("@Name", Regex.Replace(If(ProcName, ""), "^(\[?dbo\]?\.)|[\[\]]", ""))
                        Sql = Command.ExecuteScalar()
                    End Using
                End SyncLock
                If Sql Is Nothing Then Throw New InvalidOperationException("Could not find stored procedure '" & If(ProcName, CStr(ProcID)) & "'.")
            End If
            ' The RPC reply ends with the plain DONE that Execute writes, with no RETURNSTATUS or
            ' DONEPROC token as SQL Server sends after a procedure call.
            Execute(Sql, Values, Tokens)
        Catch ex As Exception
            Tokens.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One RPC parameter value, by its TYPE_INFO: integers, bits, floats, nvarchar and varbinary.
    ''' </summary>
    Private Shared Function ReadValue(Reader As BinaryReader) As Object
        Dim Type = Reader.ReadByte()
        Select Case Type
            Case &H26, &H68, &H6D ' INTN, BITN, FLTN
                Reader.ReadByte()
                Dim Bytes = Reader.ReadBytes(Reader.ReadByte())
                If Bytes.Length = 0 Then Return DBNull.Value
                If Type = &H68 Then Return Bytes(0) <> 0
                If Type = &H6D Then Return If(Bytes.Length = 4, CDbl(BitConverter.ToSingle(Bytes, 0)), BitConverter.ToDouble(Bytes, 0))
                Select Case Bytes.Length
                    Case 1 : Return CLng(Bytes(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(Bytes, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(Bytes, 0))
                    Case Else : Return BitConverter.ToInt64(Bytes, 0)
                End Select
            Case &HE7, &HA5 ' NVARCHAR, VARBINARY
                Dim MaxLength = Reader.ReadUInt16()
                If Type = &HE7 Then Reader.ReadBytes(5)
                Dim Bytes As Byte()
                If MaxLength = &HFFFF Then
                    Bytes = ReadPlp(Reader)
                Else
                    Dim Length = Reader.ReadUInt16()
                    Bytes = If(Length = &HFFFF, Nothing, Reader.ReadBytes(Length))
                End If
                If Bytes Is Nothing Then Return DBNull.Value
                Return If(Type = &HE7, Encoding.Unicode.GetString(Bytes), Bytes)
            Case Else
                Throw New NotSupportedException("Parameters of type 0x" & Hex(Type) & " are not served.")
        End Select
    End Function

    ''' <summary>
    ''' A partially length-prefixed value: its length, then chunks up to an empty one.
    ''' </summary>
    Private Shared Function ReadPlp(Reader As BinaryReader) As Byte()
        If Reader.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim Value As New MemoryStream
        Do
            Dim Chunk = Reader.ReadInt32()
            If Chunk = 0 Then Return Value.ToArray
            Value.Write(Reader.ReadBytes(Chunk), 0, Chunk)
        Loop
    End Function

    ''' <summary>
    ''' Runs a batch. With FMTONLY on, only the columns of its results are sent.
    ''' </summary>
    Private Sub Execute(Sql As String, Values As List(Of SqliteParameter), Tokens As Tokens)
        Dim SchemaOnly = Regex.IsMatch(Sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        Try
            SyncLock Db
                Using Command As New SqliteCommand(Translate(Sql), Db)
                    Command.Parameters.AddRange(Values.ToArray)
                    Using Reader = Command.ExecuteReader(If(SchemaOnly, CommandBehavior.SchemaOnly, CommandBehavior.Default))
                        Do
                            If Reader.FieldCount > 0 Then Tokens.ResultSet(Reader, SchemaOnly)
                        Loop While Reader.NextResult
                        ' One DONE closes the whole batch, where SQL Server ends each statement of
                        ' a batch with its own DONE token.
                        Tokens.Done(&H10, Math.Max(Reader.RecordsAffected, 0))
                    End Using
                End Using
            End SyncLock
        Catch ex As Exception
            Tokens.Error(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Outside string literals: FMTONLY dropped, 0x literals as X'', "select scope_identity()"
    ''' after an insert as a statement of its own, and "top N" as "limit N".
    ''' </summary>
    Private Shared Function Translate(Sql As String) As String
        Dim Limit = ""
        Dim Parts = Regex.Split(Sql, "('(?:[^']|'')*')")
        For I = 0 To Parts.Length - 1 Step 2
            Dim Part = Regex.Replace(Parts(I), "SET\s+FMTONLY\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase)
            Part = Regex.Replace(Part, "\b0x([0-9a-f]*)", "X'$1'", RegexOptions.IgnoreCase)
            Part = Regex.Replace(Part, "\)\s*select\s+scope_identity\(\)", "); select last_insert_rowid()", RegexOptions.IgnoreCase)
            Parts(I) = Regex.Replace(Part, "\btop\s+(\d+)\s", Function(Top)
                                                                 Limit = " limit " & Top.Groups(1).Value
                                                                 Return ""
                                                             End Function, RegexOptions.IgnoreCase)
        Next
        Return String.Join("", Parts).Trim().TrimEnd(";"c) & Limit
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        SyncLock Db
            Db.Close()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The tokens of one reply, written little-endian.
    ''' </summary>
    Private Class Tokens
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream)
        End Sub

        Public Function ToArray() As Byte()
            Return DirectCast(BaseStream, MemoryStream).ToArray
        End Function

        Private Sub BVarChar(Text As String)
            Write(CByte(Text.Length))
            Write(Encoding.Unicode.GetBytes(Text))
        End Sub

        ''' <summary>
        ''' LOGINACK for TDS 7.4, the packet size and collation, and DONE.
        ''' </summary>
        Public Sub LoginAck()
            ' SQL Server's login reply also reports the database and language and carries info
            ' messages; this one sends only LOGINACK, the packet size and collation changes, and
            ' DONE.
            Dim Name = "SQL Server stand-in"
            Write(CByte(&HAD))
            Write(CUShort(1 + 4 + 1 + Name.Length * 2 + 4))
            Write(New Byte() {1, &H74, 0, 0, 4})
            BVarChar(Name)
            Write(New Byte() {11, 0, 0, 0})
            Write(CByte(&HE3))
            Write(CUShort(1 + 1 + 8 + 1 + 8))
            Write(CByte(4))
            BVarChar(CStr(PacketSize))
            BVarChar(CStr(PacketSize))
            Write(New Byte() {&HE3, 8, 0, 7, 5}) ' the collation that parameters are sent in
            Write(Collation)
            Write(CByte(0))
            Done(0, 0)
        End Sub

        Public Sub Done(Status As UShort, Count As Long)
            Write(CByte(&HFD))
            Write(Status)
            Write(CUShort(0))
            Write(Count)
        End Sub

        Public Sub [Error](Message As String)
            Write(CByte(&HAA))
            Write(CUShort(4 + 1 + 1 + 2 + Message.Length * 2 + 1 + 1 + 4))
            Write(50000)
            Write(New Byte() {1, 16})
            Write(CUShort(Message.Length))
            Write(Encoding.Unicode.GetBytes(Message))
            Write(New Byte() {0, 0})
            Write(1)
            Done(2, 0)
        End Sub

        ''' <summary>
        ''' Each column is sent as int, bigint, float, nvarchar(max) or varbinary(max), by its
        ''' values, or by its declared type where it has none.
        ''' </summary>
        Public Sub ResultSet(Reader As SqliteDataReader, SchemaOnly As Boolean)
            Dim Rows As New List(Of Object())
            Do While Not SchemaOnly AndAlso Reader.Read
                Dim Row(Reader.FieldCount - 1) As Object
                Reader.GetValues(Row)
                Rows.Add(Row)
            Loop
            Dim Kinds(Reader.FieldCount - 1) As Char
            Write(CByte(&H81))
            Write(CUShort(Reader.FieldCount))
            For I = 0 To Reader.FieldCount - 1
                Dim Values = Rows.Select(Function(Row) Row(I)).Where(Function(Value) Not IsDBNull(Value)).ToList
                If Values.Count = 0 Then
                    Dim Declared = Reader.GetDataTypeName(I).ToUpperInvariant
                    Kinds(I) = If(Declared.Contains("INT"), "I"c, If(Declared.Contains("BLOB"), "B"c, If(Declared.Contains("REAL"), "F"c, "S"c)))
                ElseIf TypeOf Values(0) Is Byte() Then
                    Kinds(I) = "B"c
                ElseIf TypeOf Values(0) Is Double Then
                    Kinds(I) = "F"c
                ElseIf TypeOf Values(0) Is Long OrElse TypeOf Values(0) Is Integer Then
                    ' Columns are typed by the values found rather than by their declared SQL
                    ' types, so a column declared bigint whose rows all fit in 32 bits arrives as
                    ' int, unlike SQL Server.
                    Kinds(I) = If(Values.All(Function(Value) CLng(Value) >= Integer.MinValue AndAlso CLng(Value) <= Integer.MaxValue), "I"c, "L"c)
                Else
                    Kinds(I) = "S"c
                End If
                Write(0) ' user type
                Write(CUShort(1)) ' nullable
                Select Case Kinds(I)
                    Case "I"c : Write(New Byte() {&H26, 4})
                    Case "L"c : Write(New Byte() {&H26, 8})
                    Case "F"c : Write(New Byte() {&H6D, 8})
                    Case "S"c : Write(New Byte() {&HE7, &HFF, &HFF}) : Write(Collation)
                    Case "B"c : Write(New Byte() {&HA5, &HFF, &HFF})
                End Select
                BVarChar(Reader.GetName(I))
            Next
            For Each Row In Rows
                Write(CByte(&HD1))
                For I = 0 To Row.Length - 1
                    Dim Value = Row(I)
                    Select Case Kinds(I)
                        Case "I"c, "L"c, "F"c
                            If IsDBNull(Value) Then
                                Write(CByte(0))
                            ElseIf Kinds(I) = "I"c Then
                                Write(CByte(4)) : Write(CInt(Value))
                            ElseIf Kinds(I) = "L"c Then
                                Write(CByte(8)) : Write(CLng(Value))
                            Else
                                Write(CByte(8)) : Write(CDbl(Value))
                            End If
                        Case Else
                            If IsDBNull(Value) Then
                                Write(ULong.MaxValue)
                            Else
                                Dim Bytes = If(TypeOf Value Is Byte(), Value, Encoding.Unicode.GetBytes(Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)))
                                Write(CULng(Bytes.Length))
                                If Bytes.Length > 0 Then
                                    Write(Bytes.Length)
                                    Write(Bytes)
                                End If
                                Write(0)
                            End If
                    End Select
                Next
            Next
            Done(&H11, Rows.Count)
        End Sub

    End Class

End Class
