' Stand-in for SQL Server, for ActDatabase's MsSQL class where no SQL Server can be had. It listens on
' 127.0.0.1 only, speaks as much of TDS 7.4 (the MS-TDS protocol) as System.Data.SqlClient uses for
' MsSQL's calls, and runs what it receives on SQLite: one database file, DATABASE name plus ".db", per
' database, in the folder it was started in. It offers no encryption, so no TLS is used, and takes
' only the user and password given on its command line.
'
'     SqlServer USER PASSWORD [PORT]        (PORT is 1433 when none is given)

Module Program
    Friend User, Password As String

    Sub Main(Args As String())
        User = Args(0)
        Password = Args(1)
        Dim Listener As New TcpListener(IPAddress.Loopback, If(Args.Length > 2, CInt(Args(2)), 1433))
        Listener.Start()
        Console.WriteLine($"SQL Server stand-in listening on {Listener.LocalEndpoint}")
        Do
            Dim Client = Listener.AcceptTcpClient()
            Task.Run(Sub() Call New Session(Client).Run())
        Loop
    End Sub
End Module

''' <summary>One client connection: reads its messages and answers each with a reply of tokens.</summary>
Class Session
    Private Shared ReadOnly Unicode As Encoding = Encoding.Unicode
    ' Latin1_General, case-insensitive and accent-sensitive, LCID 1033: the collation of the text sent.
    Private Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly Client As TcpClient
    Private ReadOnly Stream As NetworkStream
    Private Reply As BinaryWriter
    Private Final As Byte                                       ' DONEPROC ends an RPC, DONE the rest
    Private PacketSize As Integer = 4096
    Private Db As SQLiteConnection

    Sub New(Client As TcpClient)
        Me.Client = Client
        Stream = Client.GetStream()
    End Sub

    Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Message = Receive(Type)
                If Message Is Nothing Then Exit Do
                Dim Request As New BinaryReader(New MemoryStream(Message), Unicode)
                Reply = New BinaryWriter(New MemoryStream(), Unicode)
                Final = If(Type = 3, &HFE, &HFD)
                Try
                    Select Case Type
                        Case &H12 : PreLogin()
                        Case &H10 : Login(Message)
                        Case 1 : Batch(Request)
                        Case 3 : ExecuteSql(Request)
                        Case 6 : Done(&H20, 0, Final)           ' ATTENTION: acknowledged, nothing runs
                        Case Else : Throw New NotSupportedException($"TDS message type {Type} is not taken by the stand-in.")
                    End Select
                Catch Ex As Exception When TypeOf Ex IsNot IOException
                    Fail(50000, 16, Ex.Message)
                    Done(2, 0, Final)
                End Try
                Send()
            Loop
        Catch Ex As IOException
        Finally
            Db?.Close()
            Client.Close()
        End Try
    End Sub

    ''' <summary>Joins the packets of one message. Status bit 1 ends it; the reset-connection bits are
    ''' taken without harm, since a pooled connection keeps its SQLite database.</summary>
    Private Function Receive(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream, Header(7) As Byte
        Do
            If Stream.ReadAtLeast(Header, 8, False) < 8 Then Return Nothing
            Type = Header(0)
            Dim Body((CInt(Header(2)) << 8 Or Header(3)) - 9) As Byte
            Stream.ReadExactly(Body)
            Message.Write(Body)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    ''' <summary>Sends the reply as tabular-result packets no larger than the agreed packet size.</summary>
    Private Sub Send()
        Dim Data = CType(Reply.BaseStream, MemoryStream).ToArray()
        Dim Offset = 0, Id = 1
        Do
            Dim Size = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last = Offset + Size = Data.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), (Size + 8) >> 8, (Size + 8) And &HFF, 0, 0, Id And &HFF, 0})
            Stream.Write(Data, Offset, Size)
            Offset += Size
            Id += 1
            If Last Then Exit Do
        Loop
    End Sub

    Private Sub PreLogin()
        ' Options VERSION, ENCRYPTION, INSTOPT and MARS as token, offset and length, then their data:
        ' version 16.0, encryption not supported, the instance asked for, no MARS.
        Reply.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                                16, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(Message As Byte())
        ' The variable part is found by offset and length in characters, at fixed places in LOGIN7.
        Dim Part = Function(At As Integer) Message.Skip(BitConverter.ToUInt16(Message, At)).Take(BitConverter.ToUInt16(Message, At + 2) * 2).ToArray()
        Dim Name = Unicode.GetString(Part(40)), Database = Unicode.GetString(Part(68))
        ' Each byte of the password has its halves swapped and is then XORed with A5.
        Dim Secret = Unicode.GetString(Part(44).Select(Function(B) CByte(((B Xor &HA5) << 4 Or (B Xor &HA5) >> 4) And &HFF)).ToArray())
        If Name <> User OrElse Secret <> Password Then
            Fail(18456, 14, $"Login failed for user '{Name}'.")
            Done(2, 0)
            Return
        End If
        If Database = "" Then Database = "master"
        Dim Requested = BitConverter.ToInt32(Message, 8)
        If Requested > 0 Then PacketSize = Requested
        Db = New SQLiteConnection(New SQLiteConnectionStringBuilder With {.DataSource = Path.GetFullPath(Database & ".db")}.ConnectionString)
        Db.Open()
        Token(&HE3, Cat({1}, BVarChar(Database), BVarChar("master")))
        Token(&HE3, Cat({7, Collation.Length}, Collation, {0}))
        Token(&HE3, Cat({4}, BVarChar(PacketSize.ToString()), BVarChar("4096")))
        ' LOGINACK: the T-SQL interface, TDS 7.4, the program's name and version 16.0.
        Token(&HAD, Cat({1, &H74, 0, 0, 4}, BVarChar("SQL Server stand-in"), {16, 0, 0, 0}))
        Done(0, 0)
    End Sub

    Private Sub Batch(Request As BinaryReader)
        Request.ReadBytes(Request.ReadInt32() - 4)              ' ALL_HEADERS
        RunSql(Unicode.GetString(Request.ReadBytes(CInt(Request.BaseStream.Length - Request.BaseStream.Position))), {})
    End Sub

    ''' <summary>An RPC to sp_executesql: the statement, its declarations, then the parameters by name.</summary>
    Private Sub ExecuteSql(Request As BinaryReader)
        Request.ReadBytes(Request.ReadInt32() - 4)              ' ALL_HEADERS
        Dim NameLength = Request.ReadUInt16()
        Dim Procedure = If(NameLength = &HFFFF, Request.ReadUInt16().ToString(), Unicode.GetString(Request.ReadBytes(NameLength * 2)))
        If Procedure <> "10" AndAlso Not Procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException($"The stand-in runs no procedure but sp_executesql, not {Procedure}.")
        End If
        Request.ReadUInt16()                                    ' option flags
        Dim Parameters As New List(Of SQLiteParameter)
        While Request.BaseStream.Position < Request.BaseStream.Length
            Dim Name = Unicode.GetString(Request.ReadBytes(Request.ReadByte() * 2))
            Request.ReadByte()                                  ' status flags
            Parameters.Add(New SQLiteParameter(Name, ReadValue(Request)))
        End While
        RunSql(Parameters(0).Value, Parameters.Skip(2).ToArray())
    End Sub

    ''' <summary>Reads a parameter's TYPE_INFO and value: NVARCHAR, or NTEXT past 4000 characters, for
    ''' the statement and declarations, IMAGE for the picture.</summary>
    Private Function ReadValue(Request As BinaryReader) As Object
        Dim Type = Request.ReadByte(), Data As Byte()
        Select Case Type
            Case &HE7
                Dim MaxLength = Request.ReadUInt16()
                Request.ReadBytes(Collation.Length)
                If MaxLength = &HFFFF Then
                    Data = ReadPlp(Request)
                Else
                    Dim Length = Request.ReadUInt16()
                    Data = If(Length = &HFFFF, Nothing, Request.ReadBytes(Length))
                End If
            Case &H63, &H22
                Request.ReadInt32()                             ' max length
                If Type = &H63 Then Request.ReadBytes(Collation.Length)
                Dim Length = Request.ReadInt32()
                Data = If(Length = -1, Nothing, Request.ReadBytes(Length))
            Case Else
                Throw New NotSupportedException($"TDS type 0x{Type:X2} is not taken by the stand-in.")
        End Select
        If Data Is Nothing Then Return DBNull.Value
        Return If(Type = &H22, Data, Unicode.GetString(Data))
    End Function

    Private Shared Function ReadPlp(Request As BinaryReader) As Byte()
        If Request.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim Data As New MemoryStream
        Do
            Dim Chunk = Request.ReadInt32()
            If Chunk = 0 Then Return Data.ToArray()
            Data.Write(Request.ReadBytes(Chunk))
        Loop
    End Function

    ''' <summary>Runs the SQL on SQLite and replies with each result set, then the final DONE with the
    ''' count of rows changed. An SQLite error is thrown and comes back as an ERROR token.</summary>
    Private Sub RunSql(Sql As String, Parameters As SQLiteParameter())
        Using Command As New SQLiteCommand(Sql, Db)
            Command.Parameters.AddRange(Parameters)
            Using Reader = Command.ExecuteReader()
                Do
                    If Reader.FieldCount > 0 Then SendRows(Reader)
                Loop While Reader.NextResult()
                Reader.Close()
                Done(If(Reader.RecordsAffected >= 0, &H10, 0), Math.Max(Reader.RecordsAffected, 0), Final)
            End Using
        End Using
    End Sub

    ''' <summary>COLMETADATA, a ROW token a row and DONE with the count. A column takes the type of its
    ''' values (bigint, float, nvarchar(max) or varbinary(max)); one whose values differ in type is
    ''' sent as text, and one with no values takes the type of its declaration.</summary>
    Private Sub SendRows(Reader As SQLiteDataReader)
        Dim Columns = Enumerable.Range(0, Reader.FieldCount).ToArray()
        Dim Rows As New List(Of Object())
        While Reader.Read()
            Rows.Add(Columns.Select(Function(I) ValueOf(Reader, I)).ToArray())
        End While
        Dim Types = Columns.Select(Function(I)
                                       Dim Seen = Rows.Select(Function(R) R(I)).Where(Function(V) V IsNot DBNull.Value).Select(Function(V) V.GetType()).Distinct().ToArray()
                                       Return TdsType(If(Seen.Length = 1, Seen(0), If(Seen.Length > 1, GetType(String), Reader.GetFieldType(I))))
                                   End Function).ToArray()
        Reply.Write(CByte(&H81))
        Reply.Write(CUShort(Columns.Length))
        For Each I In Columns
            Reply.Write(0)                                      ' user type
            Reply.Write(CUShort(1))                             ' flags: nullable
            Reply.Write(Types(I))
            If Types(I) = &HA5 OrElse Types(I) = &HE7 Then Reply.Write(UShort.MaxValue) Else Reply.Write(CByte(8))
            If Types(I) = &HE7 Then Reply.Write(Collation)
            Reply.Write(BVarChar(Reader.GetName(I)))
        Next
        For Each Row In Rows
            Reply.Write(CByte(&HD1))
            For Each I In Columns
                Dim Value = Row(I)
                If Types(I) = &H26 OrElse Types(I) = &H6D Then
                    Reply.Write(CByte(If(Value Is DBNull.Value, 0, 8)))
                    If Value Is DBNull.Value Then Continue For
                    If Types(I) = &H26 Then Reply.Write(Convert.ToInt64(Value)) Else Reply.Write(Convert.ToDouble(Value))
                ElseIf Value Is DBNull.Value Then
                    Reply.Write(ULong.MaxValue)                 ' PLP NULL
                Else
                    Dim Data As Byte() = If(Types(I) = &HA5, Value, Unicode.GetBytes(If(TypeOf Value Is Byte(), Encoding.UTF8.GetString(DirectCast(Value, Byte())), Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture))))
                    Reply.Write(CULng(Data.Length))             ' PLP: the length, one chunk, the terminator
                    If Data.Length > 0 Then Reply.Write(Data.Length) : Reply.Write(Data)
                    Reply.Write(0)
                End If
            Next
        Next
        Done(&H11, Rows.Count)                                  ' more results follow, with a count
    End Sub

    ''' <summary>The value as SQLite holds it: integer, real, text, blob or NULL.</summary>
    Private Shared Function ValueOf(Reader As SQLiteDataReader, I As Integer) As Object
        Select Case Reader.GetFieldAffinity(I)
            Case TypeAffinity.Int64 : Return Reader.GetInt64(I)
            Case TypeAffinity.Double : Return Reader.GetDouble(I)
            Case TypeAffinity.Text : Return Reader.GetString(I)
            Case TypeAffinity.Blob
                Dim Data(CInt(Reader.GetBytes(I, 0, Nothing, 0, 0)) - 1) As Byte
                Reader.GetBytes(I, 0, Data, 0, Data.Length)
                Return Data
        End Select
        Return DBNull.Value
    End Function

    ''' <summary>INTN as bigint, FLTN as float, BIGVARBINARY or NVARCHAR, both as (max).</summary>
    Private Shared Function TdsType(Type As Type) As Byte
        Select Case System.Type.GetTypeCode(Type)
            Case TypeCode.Boolean, TypeCode.SByte To TypeCode.UInt64 : Return &H26
            Case TypeCode.Single To TypeCode.Decimal : Return &H6D
        End Select
        Return If(Type Is GetType(Byte()), &HA5, &HE7)
    End Function

    Private Sub Fail(Number As Integer, Severity As Byte, Text As String)
        Token(&HAA, Cat(BitConverter.GetBytes(Number), {1, Severity}, BitConverter.GetBytes(CUShort(Text.Length)), Unicode.GetBytes(Text),
                        BVarChar("SQL Server stand-in"), BVarChar(""), BitConverter.GetBytes(1)))
    End Sub

    Private Sub Done(Status As Integer, Count As Long, Optional Type As Byte = &HFD)
        Reply.Write(Type)
        Reply.Write(CUShort(Status))
        Reply.Write(CUShort(0))
        Reply.Write(Count)
    End Sub

    Private Sub Token(Type As Byte, Data As Byte())
        Reply.Write(Type)
        Reply.Write(CUShort(Data.Length))
        Reply.Write(Data)
    End Sub

    Private Shared Function BVarChar(Text As String) As Byte()
        Return Cat({Text.Length}, Unicode.GetBytes(Text))
    End Function

    Private Shared Function Cat(ParamArray Parts As Byte()()) As Byte()
        Return Parts.SelectMany(Function(Part) Part).ToArray()
    End Function
End Class
