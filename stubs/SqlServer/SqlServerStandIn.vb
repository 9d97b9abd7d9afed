' SQL Server stand-in (not SQL Server): a small TDS server on 127.0.0.1:1433 that takes what Mono's SqlClient
' sends (PRELOGIN, LOGIN7 with its Kerberos token, which it takes without checking, and SQL batches) and hands
' each batch to SQLite: one file a database in the data folder named as its argument, master always there, a
' database made at its first login, and sys.databases listing them. It also answers the SQL Server Browser
' protocol on UDP 127.0.0.1:1434 with its name (localhost), instance, version and TCP port.
Module SqlServerStandIn

    Private Const Port As Integer = 1433
    Private DataFolder As String

    Sub Main(ByVal args As String())
        DataFolder = Path.GetFullPath(args(0))
        Directory.CreateDirectory(DataFolder)
        OpenDatabase("master").Close()
        Dim Browser As New Thread(AddressOf AnswerBrowser) With {.IsBackground = True}
        Browser.Start()
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Port & ", databases in " & DataFolder)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim Session As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            Session.Start()
        Loop
    End Sub

    Private Sub AnswerBrowser()
        Dim Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 1434))
        Dim Answer As Byte() = Text.Encoding.ASCII.GetBytes("ServerName;localhost;InstanceName;MSSQLSERVER;IsClustered;No;Version;16.0.1000.6;tcp;" & Port & ";;")
        Dim Packet As Byte() = New Byte() {5, CByte(Answer.Length And 255), CByte(Answer.Length >> 8)}.Concat(Answer).ToArray()
        Do
            Dim From As IPEndPoint = Nothing
            Udp.Receive(From)
            Udp.Send(Packet, Packet.Length, From)
        Loop
    End Sub

    Private Function OpenDatabase(ByVal Name As String) As SqliteConnection
        Dim Connection As New SqliteConnection("Data Source=" & Path.Combine(DataFolder, Name & ".db"))
        Connection.Open()
        Using Command As SqliteCommand = Connection.CreateCommand()
            Command.CommandText = "ATTACH ':memory:' AS sys; CREATE TABLE sys.databases (name TEXT)"
            Command.ExecuteNonQuery()
        End Using
        Return Connection
    End Function

    Private Sub Serve(ByVal Client As TcpClient)
        Dim Stream As NetworkStream = Client.GetStream()
        Dim Connection As SqliteConnection = Nothing
        Try
            Do
                Dim Type As Byte
                Dim Message As Byte() = ReadMessage(Stream, Type)
                If Message Is Nothing Then Exit Do
                Select Case Type
                    Case &H12 ' PRELOGIN: version 16.0, no encryption
                        Send(Stream, New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7
                        Dim Database As String = Text.Encoding.Unicode.GetString(Message, BitConverter.ToUInt16(Message, 68), 2 * BitConverter.ToUInt16(Message, 70))
                        If Database = "" Then Database = "master"
                        ' Any database name gets a file and opens, unlike SQL Server, which
                        ' rejects a login to a database that does not exist.
                        Connection = OpenDatabase(Database)
                        Dim Reply As New MemoryStream()
                        WriteToken(Reply, &HE3, New Byte() {1}.Concat(BVarChar(Database)).Concat(BVarChar("master")))
                        WriteToken(Reply, &HAD, New Byte() {1, &H74, 0, 0, 4}.Concat(BVarChar("SQL Server stand-in")).Concat(New Byte() {16, 0, 0, 0}))
                        WriteDone(Reply, 0, 0)
                        Send(Stream, Reply.ToArray())
                    Case &H1 ' SQLBatch: ALL_HEADERS, then the text
                        Dim Skip As Integer = BitConverter.ToInt32(Message, 0)
                        Send(Stream, RunBatch(Connection, Text.Encoding.Unicode.GetString(Message, Skip, Message.Length - Skip)))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If Connection IsNot Nothing Then Connection.Close()
            Client.Close()
        End Try
    End Sub

    Private Function RunBatch(ByVal Connection As SqliteConnection, ByVal Sql As String) As Byte()
        Dim Reply As New MemoryStream()
        Try
            Using Command As SqliteCommand = Connection.CreateCommand()
                ' sys.databases is an in-memory table with only a name column, refilled from the
                ' .db files before every batch, unlike SQL Server's catalog view with many
                ' columns.
                Command.CommandText = "DELETE FROM sys.databases"
                Command.ExecuteNonQuery()
                Command.CommandText = "INSERT INTO sys.databases (name) VALUES (@name)"
                Dim Name As SqliteParameter = Command.Parameters.Add("@name", DbType.String)
                For Each File As String In Directory.GetFiles(DataFolder, "*.db").OrderBy(Function(F) F)
                    Name.Value = Path.GetFileNameWithoutExtension(File)
                    Command.ExecuteNonQuery()
                Next
                Command.Parameters.Clear()
                ' The batch text goes to SQLite unchanged, so T-SQL that SQLite does not parse
                ' fails with SQLite's error instead of running as it would on SQL Server.
                Command.CommandText = Sql
                Using Reader As SqliteDataReader = Command.ExecuteReader()
                    Do
                        If Reader.FieldCount > 0 Then
                            Reply.WriteByte(&H81) ' COLMETADATA: every column NVARCHAR(4000)
                            Reply.Write(BitConverter.GetBytes(CUShort(Reader.FieldCount)), 0, 2)
                            For I As Integer = 0 To Reader.FieldCount - 1
                                Reply.Write(New Byte() {0, 0, 0, 0, 1, 0, &HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}, 0, 14)
                                Dim Column As Byte() = BVarChar(Reader.GetName(I))
                                Reply.Write(Column, 0, Column.Length)
                            Next
                            Dim Rows As Integer = 0
                            While Reader.Read()
                                Reply.WriteByte(&HD1) ' ROW
                                For I As Integer = 0 To Reader.FieldCount - 1
                                    ' Every value is sent as its invariant-culture text, or as the
                                    ' NULL length when null, so a client reads an integer 1 as the
                                    ' string "1", unlike SQL Server, which sends the column's own
                                    ' type.
                                    Dim Value As Byte() = If(Reader.IsDBNull(I), Nothing, Text.Encoding.Unicode.GetBytes(Convert.ToString(Reader.GetValue(I), Globalization.CultureInfo.InvariantCulture)))
                                    Reply.Write(BitConverter.GetBytes(If(Value Is Nothing, UShort.MaxValue, CUShort(Value.Length))), 0, 2)
                                    If Value IsNot Nothing Then Reply.Write(Value, 0, Value.Length)
                                Next
                                Rows += 1
                            End While
                            WriteDone(Reply, &H11, Rows)
                        End If
                    Loop While Reader.NextResult()
                    WriteDone(Reply, &H10, Math.Max(Reader.RecordsAffected, 0))
                End Using
            End Using
        Catch ex As SqliteException
            Reply.SetLength(0) ' ERROR 50000, class 16, with SQLite's message
            WriteToken(Reply, &HAA, BitConverter.GetBytes(50000).Concat(New Byte() {1, 16}).Concat(BitConverter.GetBytes(CUShort(ex.Message.Length))).Concat(Text.Encoding.Unicode.GetBytes(ex.Message)).Concat(BVarChar("localhost")).Concat(BVarChar("")).Concat(BitConverter.GetBytes(1)))
            WriteDone(Reply, 2, 0)
        End Try
        Return Reply.ToArray()
    End Function

    Private Function BVarChar(ByVal Value As String) As Byte()
        Return New Byte() {CByte(Value.Length)}.Concat(Text.Encoding.Unicode.GetBytes(Value)).ToArray()
    End Function

    Private Sub WriteToken(ByVal Reply As MemoryStream, ByVal Token As Byte, ByVal Data As IEnumerable(Of Byte))
        Dim Bytes As Byte() = Data.ToArray()
        Reply.WriteByte(Token)
        Reply.Write(BitConverter.GetBytes(CUShort(Bytes.Length)), 0, 2)
        Reply.Write(Bytes, 0, Bytes.Length)
    End Sub

    Private Sub WriteDone(ByVal Reply As MemoryStream, ByVal Status As Short, ByVal Count As Long)
        Reply.WriteByte(&HFD)
        Reply.Write(BitConverter.GetBytes(Status), 0, 2)
        Reply.Write(New Byte() {0, 0}, 0, 2)
        Reply.Write(BitConverter.GetBytes(Count), 0, 8)
    End Sub

    Private Function ReadMessage(ByVal Stream As NetworkStream, ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream()
        Dim Header(7) As Byte
        Do
            If Not ReadFully(Stream, Header) Then Return Nothing
            Type = Header(0)
            Dim Body(Header(2) * 256 + Header(3) - 9) As Byte
            If Not ReadFully(Stream, Body) Then Return Nothing
            Message.Write(Body, 0, Body.Length)
        Loop Until (Header(1) And 1) = 1
        Return Message.ToArray()
    End Function

    Private Function ReadFully(ByVal Stream As NetworkStream, ByVal Buffer As Byte()) As Boolean
        Dim Done As Integer = 0
        While Done < Buffer.Length
            Dim Count As Integer = Stream.Read(Buffer, Done, Buffer.Length - Done)
            If Count = 0 Then Return False
            Done += Count
        End While
        Return True
    End Function

    Private Sub Send(ByVal Stream As NetworkStream, ByVal Data As Byte())
        Dim Position As Integer = 0
        Dim Id As Integer = 1
        Do ' tabular result packets of 4096 bytes at most
            Dim Count As Integer = Math.Min(4088, Data.Length - Position)
            Dim Last As Boolean = Position + Count = Data.Length
            Stream.Write(New Byte() {4, If(Last, 1, 0), CByte((Count + 8) >> 8), CByte((Count + 8) And 255), 0, 0, CByte(Id And 255), 0}, 0, 8)
            Stream.Write(Data, Position, Count)
            Position += Count
            Id += 1
        Loop Until Position = Data.Length
    End Sub

End Module
