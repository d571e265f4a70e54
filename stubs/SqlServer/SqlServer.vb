' Stand-in for Microsoft SQL Server, which does not run on these machines. It listens on 127.0.0.1 and
' speaks the part of TDS 7.4 that System.Data.SqlClient sends for clsConn's calls: PRELOGIN (encryption
' not supported), LOGIN7 with a SQL login, SQL batches and sp_executesql RPC calls. Each client
' connection gets its own Microsoft.Data.Sqlite connection to FOLDER/<initial catalog>.db, which runs
' the statements; integer, real and text columns are sent as bigint, float and nvarchar.
' Start: dotnet run --project stubs/SqlServer -- PORT USER PASSWORD FOLDER
Module Program
    Sub Main(Args As String())
        Dim Port = New SqlServerStandIn(Args(1), Args(2), Args(3)).Start(CInt(Args(0)))
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

Public Class SqlServerStandIn
    Private ReadOnly User, Password, Folder As String

    Public Sub New(User As String, Password As String, Folder As String)
        Me.User = User : Me.Password = Password : Me.Folder = Folder
    End Sub

    ''' <summary>Listens on 127.0.0.1 at Port (0 takes a free one), one thread a client, and returns the port.</summary>
    Public Function Start(Port As Integer) As Integer
        Directory.CreateDirectory(Folder)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Run(Sub()
                Do
                    Dim Client = Listener.AcceptTcpClient()
                    Run(Sub() Serve(Client))
                Loop
            End Sub)
        Return CType(Listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Shared Sub Run(Work As ThreadStart)
        Dim Worker As New Thread(Work) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Private Sub Serve(Client As TcpClient)
        Dim Db As SqliteConnection = Nothing
        Try
            Dim Net = Client.GetStream()
            Do
                Dim Header(7) As Byte, Message As New MemoryStream
                Do
                    Net.ReadExactly(Header)
                    Dim Body((CInt(Header(2)) << 8 Or Header(3)) - 9) As Byte
                    Net.ReadExactly(Body)
                    Message.Write(Body)
                Loop Until (Header(1) And 1) = 1
                Dim Data = Message.ToArray(), Reply As New MemoryStream, W As New BinaryWriter(Reply)
                Select Case Header(0)
                    Case &H12 ' PRELOGIN: VERSION and ENCRYPTION options, encryption not supported
                        W.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        Db = Login(Data, W)
                    Case 1 ' SQL batch, after ALL_HEADERS
                        Dim Start = BitConverter.ToInt32(Data, 0)
                        Execute(Db, Encoding.Unicode.GetString(Data, Start, Data.Length - Start), Nothing, W)
                    Case 3 ' RPC: sp_executesql with the statement, its parameter list and the parameters
                        Dim P = BitConverter.ToInt32(Data, 0)
                        P += If(BitConverter.ToUInt16(Data, P) = &HFFFF, 4, 2 + 2 * BitConverter.ToUInt16(Data, P)) + 2
                        Dim Values As New List(Of SqliteParameter)
                        Do While P < Data.Length
                            Dim Name = Encoding.Unicode.GetString(Data, P + 1, 2 * Data(P))
                            P += 2 + 2 * Data(P)
                            Values.Add(New SqliteParameter(Name, ReadValue(Data, P)))
                        Loop
                        Execute(Db, Values(0).Value, Values.Skip(2), W)
                End Select
                Send(Net, Reply.ToArray())
                If Header(0) = &H10 AndAlso Db Is Nothing Then Exit Do
            Loop
        Catch ex As Exception ' the client went away
        Finally
            Db?.Dispose()
            Client.Dispose()
        End Try
    End Sub

    Private Function Login(Data As Byte(), W As BinaryWriter) As SqliteConnection
        Dim Field = Function(N As Integer) Data.Skip(BitConverter.ToUInt16(Data, 36 + 4 * N)).Take(2 * BitConverter.ToUInt16(Data, 38 + 4 * N)).ToArray()
        Dim Name = Encoding.Unicode.GetString(Field(1)), Pass = Field(2)
        For I = 0 To Pass.Length - 1 ' the password's bytes come with their halves swapped, then XOR A5
            Dim B = CByte(Pass(I) Xor &HA5)
            Pass(I) = (B << 4) Or (B >> 4)
        Next
        If Name <> User OrElse Encoding.Unicode.GetString(Pass) <> Password Then
            Fail(W, 18456, 14, "Login failed for user '" & Name & "'.")
            Done(W, &HFD, 2, 0, 0)
            Return Nothing
        End If
        Dim Catalog = Encoding.Unicode.GetString(Field(8))
        If Catalog = "" Then Catalog = "master"
        ' A catalog with no file is created empty at login here, while SQL Server refuses a login
        ' to a database that does not exist.
        Dim Db As New SqliteConnection("Data Source=" & Path.Combine(Folder, Catalog & ".db"))
        Db.Open()
        Token(W, &HE3, Sub(B) ' ENVCHANGE database
                           B.Write(CByte(1))
                           VarChar(B, Catalog, 1)
                           B.Write(CByte(0))
                       End Sub)
        Token(W, &HE3, Sub(B) B.Write(New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})) ' ENVCHANGE collation
        Token(W, &HAD, Sub(B) ' LOGINACK, TDS 7.4
                           B.Write(New Byte() {1, &H74, 0, 0, 4})
                           VarChar(B, "SqlServerStandIn", 1)
                           B.Write(New Byte() {16, 0, 0, 0})
                       End Sub)
        Done(W, &HFD, 0, 0, 0)
        Return Db
    End Function

    ''' <summary>Reads one RPC parameter value: INTN, FLTN, BITN, or (N)VARCHAR/(N)CHAR, PLP included.</summary>
    Private Shared Function ReadValue(Data As Byte(), ByRef P As Integer) As Object
        Dim Type = Data(P), Size As Integer
        Select Case Type
            Case &H26, &H6D, &H68
                Size = Data(P + 2)
                P += 3 + Size
                If Size = 0 Then Return DBNull.Value
                If Type = &H68 Then Return Data(P - 1) <> 0
                If Type = &H6D Then Return If(Size = 4, BitConverter.ToSingle(Data, P - 4), BitConverter.ToDouble(Data, P - 8))
                Return If(Size = 1, Data(P - 1), If(Size = 2, BitConverter.ToInt16(Data, P - 2), If(Size = 4, BitConverter.ToInt32(Data, P - 4), BitConverter.ToInt64(Data, P - 8))))
            Case &HE7, &HEF, &HA7, &HAF
                Dim Text As New MemoryStream, Plp = BitConverter.ToUInt16(Data, P + 1) = &HFFFF
                P += 8
                If Plp AndAlso BitConverter.ToInt64(Data, P) = -1 Then P += 8 : Return DBNull.Value
                If Plp Then P += 8
                Do
                    Size = If(Plp, BitConverter.ToInt32(Data, P), BitConverter.ToUInt16(Data, P))
                    P += If(Plp, 4, 2)
                    If Not Plp AndAlso Size = &HFFFF Then Return DBNull.Value
                    Text.Write(Data, P, Size)
                    P += Size
                Loop While Plp AndAlso Size > 0
                Return If(Type > &HE0, Encoding.Unicode, Encoding.Latin1).GetString(Text.ToArray())
        End Select
        ' Any other type, such as a date or decimal, throws out to Serve's catch and drops the
        ' whole connection, though SQL Server accepts those parameter types.
        Throw New NotSupportedException("Parameter type " & Type & " is not supported.")
    End Function

    ''' <summary>Runs a batch on SQLite. SET FMTONLY ON sends no rows; SET NO_BROWSETABLE ON adds TABNAME and COLINFO.</summary>
    Private Shared Sub Execute(Db As SqliteConnection, Sql As String, Parameters As IEnumerable(Of SqliteParameter), W As BinaryWriter)
        Dim InProc = Parameters IsNot Nothing
        ' With FMTONLY ON SQL Server only returns column metadata, but here the statements still
        ' run and only the reading of rows is skipped, so an INSERT or UPDATE in such a batch
        ' changes data.
        Dim FmtOnly = Regex.IsMatch(Sql, "SET\s+FMTONLY\s+ON", RegexOptions.IgnoreCase)
        Dim Browse = Regex.IsMatch(Sql, "SET\s+NO_BROWSETABLE\s+ON", RegexOptions.IgnoreCase)
        Try
            Using Command = Db.CreateCommand()
                Command.CommandText = Regex.Replace(Sql, "SET\s+(FMTONLY|NO_BROWSETABLE)\s+(ON|OFF)\s*;?", "", RegexOptions.IgnoreCase)
                If InProc Then Command.Parameters.AddRange(Parameters)
                Using R = Command.ExecuteReader()
                    Do
                        If R.FieldCount > 0 Then SendRows(R, W, FmtOnly, Browse, InProc)
                    Loop While R.NextResult()
                    ' One DONE carries the total row count of the whole batch, where SQL Server
                    ' sends a DONE or DONEINPROC after each statement.
                    If R.RecordsAffected >= 0 Then Done(W, If(InProc, &HFF, &HFD), &H11, 0, R.RecordsAffected)
                End Using
            End Using
            Done(W, If(InProc, &HFE, &HFD), 0, 0, 0)
        Catch ex As Exception
            ' Every failure is reported as error 50000, severity 16, with SQLite's message, not
            ' the number SQL Server would give for the same fault.
            Fail(W, 50000, 16, ex.Message)
            Done(W, If(InProc, &HFE, &HFD), 2, 0, 0)
        End Try
    End Sub

    Private Shared Sub SendRows(R As SqliteDataReader, W As BinaryWriter, FmtOnly As Boolean, Browse As Boolean, InProc As Boolean)
        Dim Count = R.FieldCount, Kinds(Count - 1) As Char, Rows As New List(Of Object())
        Dim Declared = Enumerable.Range(0, Count).Select(Function(I) R.GetDataTypeName(I).ToUpper()).ToArray()
        Dim Schema = R.GetSchemaTable().Rows
        Do While Not FmtOnly AndAlso R.Read()
            Dim Row(Count - 1) As Object
            R.GetValues(Row)
            Rows.Add(Row)
        Loop
        W.Write(CByte(&H81)) ' COLMETADATA
        W.Write(CUShort(Count))
        For I = 0 To Count - 1
            Dim First = Rows.Select(Function(Row) Row(I)).FirstOrDefault(Function(V) V IsNot DBNull.Value)
            Select Case True ' by the declared type's affinity, else by the first value
                Case Declared(I).Contains("INT") : Kinds(I) = "i"c
                Case Regex.IsMatch(Declared(I), "CHAR|CLOB|TEXT") : Kinds(I) = "s"c
                Case Regex.IsMatch(Declared(I), "REAL|FLOA|DOUB") OrElse TypeOf First Is Double : Kinds(I) = "f"c
                Case Else : Kinds(I) = If(TypeOf First Is Long, "i"c, "s"c)
            End Select
            W.Write(0) ' user type
            ' Every column is flagged nullable and updatable whatever the table says; SQL Server
            ' reports each column's own flags.
            W.Write(CUShort(&H9)) ' nullable, updatable
            W.Write(If(Kinds(I) = "i"c, New Byte() {&H26, 8}, If(Kinds(I) = "f"c, New Byte() {&H6D, 8}, New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})))
            VarChar(W, R.GetName(I), 1)
        Next
        If Browse Then
            Dim Tables = Schema.Cast(Of DataRow).Select(Function(S) S("BaseTableName").ToString()).Where(Function(T) T <> "").Distinct().ToList()
            Token(W, &HA4, Sub(B) ' TABNAME, one part a name
                               For Each Table In Tables
                                   B.Write(CByte(1))
                                   VarChar(B, Table, 2)
                               Next
                           End Sub)
            Token(W, &HA5, Sub(B) ' COLINFO: table number; expression 4, key 8, other base name &H20
                               For I = 0 To Count - 1
                                   Dim Table = Tables.IndexOf(Schema(I)("BaseTableName").ToString()) + 1, Base = Schema(I)("BaseColumnName").ToString()
                                   Dim Status = If(Table = 0, 4, 0) Or If(Schema(I)("IsKey").Equals(True), 8, 0) Or If(Table > 0 AndAlso Base <> R.GetName(I), &H20, 0)
                                   B.Write(New Byte() {I + 1, Table, Status})
                                   If Status >= &H20 Then VarChar(B, Base, 1)
                               Next
                           End Sub)
        End If
        For Each Row In Rows
            W.Write(CByte(&HD1)) ' ROW
            For I = 0 To Count - 1
                If Row(I) Is DBNull.Value Then
                    W.Write(If(Kinds(I) = "s"c, New Byte() {&HFF, &HFF}, New Byte() {0}))
                ElseIf Kinds(I) = "s"c Then
                    Dim Text = Encoding.Unicode.GetBytes(Convert.ToString(Row(I), CultureInfo.InvariantCulture))
                    W.Write(CUShort(Text.Length))
                    W.Write(Text)
                Else
                    W.Write(CByte(8))
                    If Kinds(I) = "i"c Then W.Write(Convert.ToInt64(Row(I))) Else W.Write(Convert.ToDouble(Row(I)))
                End If
            Next
        Next
        Done(W, If(InProc, &HFF, &HFD), &H11, &HC1, Rows.Count)
    End Sub

    Private Shared Sub Send(Net As Stream, Data As Byte())
        Dim Offset = 0
        Do
            Dim Size = Math.Min(4088, Data.Length - Offset)
            ' Packets here are at most 4096 bytes, with SPID 0 and packet number 1 each time; SQL
            ' Server uses the negotiated packet size, the session's SPID and a packet number that
            ' counts up.
            Net.Write(New Byte() {4, If(Offset + Size = Data.Length, 1, 0), (Size + 8) >> 8, (Size + 8) And &HFF, 0, 0, 1, 0})
            Net.Write(Data, Offset, Size)
            Offset += Size
        Loop Until Offset = Data.Length
    End Sub

    ''' <summary>Writes a string after its length in chars, in LengthBytes bytes.</summary>
    Private Shared Sub VarChar(W As BinaryWriter, Text As String, LengthBytes As Integer)
        If LengthBytes = 1 Then W.Write(CByte(Text.Length)) Else W.Write(CUShort(Text.Length))
        W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub

    Private Shared Sub Token(W As BinaryWriter, Type As Byte, Fill As Action(Of BinaryWriter))
        Dim Body As New MemoryStream
        Fill(New BinaryWriter(Body))
        W.Write(Type)
        W.Write(CUShort(Body.Length))
        W.Write(Body.ToArray())
    End Sub

    Private Shared Sub Fail(W As BinaryWriter, Number As Integer, Severity As Byte, Text As String)
        Token(W, &HAA, Sub(B) ' ERROR: number, state, class, message, server, procedure, line
                           B.Write(Number)
                           B.Write(New Byte() {1, Severity})
                           VarChar(B, Text, 2)
                           B.Write(New Byte() {0, 0})
                           B.Write(1)
                       End Sub)
    End Sub

    Private Shared Sub Done(W As BinaryWriter, Type As Byte, Status As UShort, Command As UShort, Count As Long)
        W.Write(Type)
        W.Write(Status)
        W.Write(Command)
        W.Write(Count)
    End Sub
End Class
