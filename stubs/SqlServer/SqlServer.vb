' Stand-in for Microsoft SQL Server, which these machines can't have: a small TDS 7.4 server on
' loopback for the SqlClient calls of DataAccess. A login opens a MariaDB connection with the same
' user, password and database; each command then runs there, translated from the few T-SQL shapes
' that DataAccess sends, and its rows, row counts and errors go back as TDS tokens.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Module SqlServer
    ''' <summary>
    ''' The MariaDB server, as the start of a MySqlConnector connection string.
    ''' </summary>
    Public MariaDB As String = "Server=127.0.0.1;Port=3306"

    ''' <summary>
    ''' Arguments: the port to listen on (1433), then the MariaDB connection string's start.
    ''' </summary>
    Sub Main(ByVal Args() As String)
        Dim Port As Integer = If(Args.Length > 0, CInt(Args(0)), 1433)
        If Args.Length > 1 Then MariaDB = Args(1)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & Port & ", MariaDB: " & MariaDB)
        Do
            Dim Connection As New Session(Listener.AcceptTcpClient())
            Dim Worker As New Threading.Thread(AddressOf Connection.Run)
            Worker.IsBackground = True
            Worker.Start()
        Loop
    End Sub
End Module

''' <summary>
''' One client connection: TDS messages in, token streams out.
''' </summary>
Class Session
    Private Client As TcpClient
    Private Stream As NetworkStream
    Private Db As MySqlConnection
    ''' <summary>
    ''' Starts at 4096, like SQL Server's default, and Login then takes whatever size the client
    ''' asks for, without the 512 to 32767 bounds that SQL Server applies.
    ''' </summary>
    Private PacketSize As Integer = 4096
    Private Shared ReadOnly Keywords() As String = {"SELECT", "INSERT", "UPDATE", "DELETE", "CALL", "SET"}

    Sub New(ByVal Connection As TcpClient)
        Client = Connection
        Stream = Connection.GetStream
    End Sub

    Sub Run()
        Try
            Do
                Dim Type As Byte
                Dim Message() As Byte = Receive(Type)
                If Message Is Nothing Then Exit Do
                Select Case Type
                    ' Each PRELOGIN gets the same fixed answer, whatever the client offers; a
                    ' client that requires encryption cannot go on, whereas SQL Server can
                    ' negotiate TLS.
                    Case &H12 : Send(PreLogin())
                    Case &H10 : Send(Login(Message))
                    Case 1 : Send(Batch(Message))
                    Case 3 : Send(Rpc(Message))
                    Case Else : Send(Done(&HFD, &H20, 0, 0)) ' attention
                End Select
            Loop
        Catch ex As Exception
            Console.WriteLine("Connection closed: " & ex.Message)
        Finally
            If Db IsNot Nothing Then Db.Dispose()
            Client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' A whole message (its packets joined), or Nothing at the end of the stream.
    ''' </summary>
    Private Function Receive(ByRef Type As Byte) As Byte()
        Dim Message As New MemoryStream
        Do
            Dim Header() As Byte = ReadExactly(8)
            If Header Is Nothing Then Return Nothing
            Type = Header(0)
            Dim Body() As Byte = ReadExactly(Header(2) * 256 + Header(3) - 8)
            If Body Is Nothing Then Return Nothing
            Message.Write(Body, 0, Body.Length)
            If (Header(1) And 1) = 1 Then Return Message.ToArray
        Loop
    End Function

    Private Function ReadExactly(ByVal Count As Integer) As Byte()
        Dim Data(Count - 1) As Byte
        Dim Done As Integer
        Do While Done < Count
            Dim Read As Integer = Stream.Read(Data, Done, Count - Done)
            If Read = 0 Then Return Nothing
            Done += Read
        Loop
        Return Data
    End Function

    ''' <summary>
    ''' Sends a tabular response in packets of the negotiated size.
    ''' </summary>
    Private Sub Send(ByVal Data() As Byte)
        Dim Offset As Integer, PacketId As Byte = 1
        Do
            Dim Length As Integer = Math.Min(PacketSize - 8, Data.Length - Offset)
            Dim Last As Boolean = Offset + Length >= Data.Length
            Dim Packet(Length + 7) As Byte
            Packet(0) = 4
            Packet(1) = If(Last, CByte(1), CByte(0))
            Packet(2) = CByte((Length + 8) >> 8)
            Packet(3) = CByte((Length + 8) And &HFF)
            Packet(6) = PacketId
            Array.Copy(Data, Offset, Packet, 8, Length)
            Stream.Write(Packet, 0, Packet.Length)
            Offset += Length
            PacketId = CByte((PacketId + 1) And &HFF)
            If Last Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' PRELOGIN answer: version, encryption not supported, no instance, no thread id, no MARS.
    ''' </summary>
    Private Function PreLogin() As Byte()
        Dim Options()() As Byte = {New Byte() {0, 16, 0, 0, 0, 0, 0}, New Byte() {1, 2}, New Byte() {2, 0}, New Byte() {3}, New Byte() {4, 0}}
        Dim Head As New MemoryStream, Data As New MemoryStream
        Dim Offset As Integer = Options.Length * 5 + 1
        For Each Item As Byte() In Options
            Head.Write(New Byte() {Item(0), CByte(Offset >> 8), CByte(Offset And &HFF), 0, CByte(Item.Length - 1)}, 0, 5)
            Data.Write(Item, 1, Item.Length - 1)
            Offset += Item.Length - 1
        Next
        Head.WriteByte(&HFF)
        Data.WriteTo(Head)
        Return Head.ToArray
    End Function

    Private Shared Function LoginField(ByVal Login() As Byte, ByVal At As Integer) As String
        Return Encoding.Unicode.GetString(Login, BitConverter.ToUInt16(Login, At), BitConverter.ToUInt16(Login, At + 2) * 2)
    End Function

    ''' <summary>
    ''' LOGIN7: connects to MariaDB as the login's user, on its database.
    ''' </summary>
    Private Function Login(ByVal Message() As Byte) As Byte()
        ' Only the packet size, user name, password and database are read from LOGIN7, and only
        ' MariaDB checks the credentials; SQL Server's other login options, such as integrated
        ' security, are ignored.
        PacketSize = BitConverter.ToInt32(Message, 8)
        Dim Hidden() As Byte = Encoding.Unicode.GetBytes(LoginField(Message, 44))
        For i As Integer = 0 To Hidden.Length - 1
            Dim b As Integer = Hidden(i) Xor &HA5
            Hidden(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim Database As String = LoginField(Message, 68)
        Dim Out As New MemoryStream, W As New BinaryWriter(Out)
        Try
            Db = New MySqlConnection(MariaDB & ";User ID=" & LoginField(Message, 40) & ";Password=" & Encoding.Unicode.GetString(Hidden) & ";Database=" & Database)
            Db.Open()
        Catch ex As MySqlException
            WriteError(W, ex)
            W.Write(Done(&HFD, 2, 0, 0))
            Return Out.ToArray
        End Try
        For Each Change As String() In {New String() {"1", Database}, New String() {"4", PacketSize.ToString}}
            W.Write(CByte(&HE3))
            W.Write(CShort(3 + Change(1).Length * 2))
            W.Write(CByte(Change(0)))
            WriteBVarchar(W, Change(1))
            W.Write(CByte(0))
        Next
        W.Write(New Byte() {&HE3, 8, 0, 7, 5, 9, 4, &HD0, 0, &H34, 0}) ' the default collation, Latin1
        Dim Name As String = "SQL Server stand-in"
        W.Write(CByte(&HAD))
        W.Write(CShort(10 + Name.Length * 2))
        W.Write(CByte(1))
        W.Write(Message.Skip(4).Take(4).Reverse.ToArray) ' the client's TDS version, big-endian
        WriteBVarchar(W, Name)
        W.Write(New Byte() {16, 0, 0, 0})
        W.Write(Done(&HFD, 0, 0, 0))
        Return Out.ToArray
    End Function

    ''' <summary>
    ''' SQL batch: ALL_HEADERS, then the text.
    ''' </summary>
    Private Function Batch(ByVal Message() As Byte) As Byte()
        ' The headers are only skipped by their total length, so a transaction descriptor in them
        ' is ignored, unlike SQL Server, which checks it against the session's transaction.
        Dim Skip As Integer = BitConverter.ToInt32(Message, 0)
        Return Execute(Encoding.Unicode.GetString(Message, Skip, Message.Length - Skip), New List(Of MySqlParameter), False)
    End Function

    ''' <summary>
    ''' RPC: a stored procedure by name with its parameters, or sp_executesql (statement, parameter
    ''' declarations, values).
    ''' </summary>
    Private Function Rpc(ByVal Message() As Byte) As Byte()
        Dim Pos As Integer = BitConverter.ToInt32(Message, 0)
        Dim NameLength As Integer = BitConverter.ToUInt16(Message, Pos)
        Pos += 2
        Dim Procedure As String = Nothing
        ' The procedure id's value is never read, so any id is run as sp_executesql; SQL Server
        ' gives other system procedures, such as sp_prepare, their own ids.
        If NameLength = &HFFFF Then
            Pos += 2 ' the procedure id: sp_executesql
        Else
            Procedure = Encoding.Unicode.GetString(Message, Pos, NameLength * 2)
            Pos += NameLength * 2
        End If
        Pos += 2 ' option flags
        Dim Params As New List(Of MySqlParameter)
        Do While Pos < Message.Length
            Dim Name As String = Encoding.Unicode.GetString(Message, Pos + 1, Message(Pos) * 2)
            ' The status flags are skipped, so an output parameter is sent as an input, and no
            ' RETURNSTATUS or RETURNVALUE token ever comes back as it does from SQL Server.
            Pos += 2 + Message(Pos) * 2 ' name and status flags
            Params.Add(New MySqlParameter(Name, ReadValue(Message, Pos)))
        Loop
        If Procedure Is Nothing Then Return Execute(CStr(Params(0).Value), Params.Skip(2).ToList, True)
        Return Execute("CALL " & Procedure & "(" & String.Join(",", Params.Select(Function(p) p.ParameterName)) & ")", Params, True)
    End Function

    ''' <summary>
    ''' A parameter value with its TYPE_INFO: the types that DataAccess's parameters take.
    ''' </summary>
    Private Shared Function ReadValue(ByVal M() As Byte, ByRef Pos As Integer) As Object
        Dim Type As Byte = M(Pos)
        Select Case Type
            Case &H26, &H6E ' INTN, MONEYN: max length, length, little-endian value
                Dim Length As Integer = M(Pos + 2)
                Pos += 3 + Length
                If Length = 0 Then Return DBNull.Value
                If Type = &H26 Then
                    If Length = 8 Then Return BitConverter.ToInt64(M, Pos - 8)
                    Return BitConverter.ToInt32(M, Pos - 4)
                End If
                If Length = 4 Then Return BitConverter.ToInt32(M, Pos - 4) / 10000D
                Return ((CLng(BitConverter.ToInt32(M, Pos - 8)) << 32) Or BitConverter.ToUInt32(M, Pos - 4)) / 10000D
            Case &HE7, &HA7 ' NVARCHAR, VARCHAR: max length, collation, length, text
                Dim Length As Integer = BitConverter.ToUInt16(M, Pos + 8)
                Pos += 10
                If Length = &HFFFF Then Return DBNull.Value
                Pos += Length
                If Type = &HA7 Then Return Encoding.GetEncoding(1252).GetString(M, Pos - Length, Length)
                Return Encoding.Unicode.GetString(M, Pos - Length, Length)
            Case Else
                ' The exception leaves Run and ends the whole connection, while SQL Server accepts
                ' parameter types such as bit, datetime and varbinary.
                Throw New NotSupportedException("Parameter type 0x" & Hex(Type) & " is not handled")
        End Select
    End Function

    ''' <summary>
    ''' The T-SQL shapes DataAccess sends, in MariaDB's dialect.
    ''' </summary>
    Public Shared Function Translate(ByVal Sql As String) As String
        Sql = Regex.Replace(Sql, "\[((?:[^\]]|\]\])*)\]", Function(m) "`" & m.Groups(1).Value.Replace("]]", "]") & "`")
        Sql = Regex.Replace(Sql, "dateadd\(\s*d\s*,\s*([^,]+?)\s*,\s*(\w+\(\)|[^(),]+?)\s*\)", "DATE_ADD($2, INTERVAL $1 DAY)", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "getdate\(\)", "NOW()", RegexOptions.IgnoreCase)
        Dim Top As Match = Regex.Match(Sql, "^\s*select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Top.Success Then Sql = "SELECT " & Top.Groups(2).Value & " LIMIT " & Top.Groups(1).Value
        Dim Proc As Match = Regex.Match(Sql, "^\s*(?:exec(?:ute)?\s+)?(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Proc.Success AndAlso Not Keywords.Contains(Proc.Groups(1).Value.ToUpper) Then Return "CALL " & Proc.Groups(1).Value & "(" & Proc.Groups(2).Value & ")"
        ' A 'yyyyMMdd HH:mm:ss.fff' literal; procedures read it through ToTime.
        Sql = Regex.Replace(Sql, "'(\d{4})(\d\d)(\d\d) (\d\d:\d\d:\d\d)\.\d+'", "'$1-$2-$3 $4'")
        Return Sql
    End Function

    ''' <summary>
    ''' Runs the command on MariaDB and answers with its result sets, then its row count or error.
    ''' </summary>
    Private Function Execute(ByVal Sql As String, ByVal Params As List(Of MySqlParameter), ByVal IsRpc As Boolean) As Byte()
        Dim Out As New MemoryStream, W As New BinaryWriter(Out)
        Dim Translated As String = Translate(Sql)
        Console.WriteLine(If(IsRpc, "RPC ", "SQL ") & Sql & " => " & Translated & " " & String.Join(", ", Params.Select(Function(p) p.ParameterName & "=" & p.Value.ToString)))
        Try
            Using Cmd As New MySqlCommand(Translated, Db)
                Cmd.Parameters.AddRange(Params.ToArray)
                Using Reader As MySqlDataReader = Cmd.ExecuteReader()
                    Do
                        If Reader.FieldCount > 0 Then
                            Dim Types() As Type = WriteColumns(W, Reader)
                            Dim Count As Integer
                            Do While Reader.Read
                                WriteRow(W, Reader, Types)
                                Count += 1
                            Loop
                            W.Write(Done(If(IsRpc, &HFF, &HFD), &H11, &HC1, Count))
                        End If
                    Loop While Reader.NextResult
                    W.Write(Done(If(IsRpc, &HFE, &HFD), If(Reader.RecordsAffected >= 0, &H10, 0), 0, Math.Max(0, Reader.RecordsAffected)))
                End Using
            End Using
        Catch ex As MySqlException
            Console.WriteLine("Error: " & ex.Message)
            Out.SetLength(0)
            WriteError(W, ex)
            W.Write(Done(If(IsRpc, &HFE, &HFD), 2, 0, 0))
        End Try
        Return Out.ToArray
    End Function

    ''' <summary>
    ''' COLMETADATA: bit, bigint, money, float, datetime, or nvarchar for anything else.
    ''' </summary>
    Private Shared Function WriteColumns(ByVal W As BinaryWriter, ByVal Reader As MySqlDataReader) As Type()
        Dim Types(Reader.FieldCount - 1) As Type
        W.Write(CByte(&H81))
        W.Write(CShort(Reader.FieldCount))
        For i As Integer = 0 To Reader.FieldCount - 1
            Types(i) = Reader.GetFieldType(i)
            ' Each column is declared nullable, and its TDS type comes from the .NET field type
            ' alone, unlike SQL Server, which reports each column's own type and nullability.
            W.Write(0) ' user type
            W.Write(CShort(1)) ' nullable
            Select Case Type.GetTypeCode(Types(i))
                Case TypeCode.Boolean : W.Write(New Byte() {&H68, 1})
                Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64
                    Types(i) = GetType(Long)
                    W.Write(New Byte() {&H26, 8})
                Case TypeCode.Decimal : W.Write(New Byte() {&H6E, 8})
                Case TypeCode.Double, TypeCode.Single
                    Types(i) = GetType(Double)
                    W.Write(New Byte() {&H6D, 8})
                Case TypeCode.DateTime : W.Write(New Byte() {&H6F, 8})
                Case Else
                    Types(i) = GetType(String)
                    W.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34}) ' nvarchar(4000), Latin1 collation
            End Select
            WriteBVarchar(W, Reader.GetName(i))
        Next
        Return Types
    End Function

    Private Shared Sub WriteRow(ByVal W As BinaryWriter, ByVal Reader As MySqlDataReader, ByVal Types() As Type)
        W.Write(CByte(&HD1))
        For i As Integer = 0 To Types.Length - 1
            If Reader.IsDBNull(i) Then
                If Types(i) Is GetType(String) Then W.Write(UShort.MaxValue) Else W.Write(CByte(0))
                Continue For
            End If
            Dim Value As Object = Reader.GetValue(i)
            Select Case Type.GetTypeCode(Types(i))
                Case TypeCode.Boolean : W.Write(New Byte() {1, If(CBool(Value), CByte(1), CByte(0))})
                Case TypeCode.Int64
                    W.Write(CByte(8))
                    W.Write(Convert.ToInt64(Value))
                Case TypeCode.Decimal
                    Dim Money As Long = CLng(Decimal.Round(CDec(Value) * 10000D))
                    W.Write(CByte(8))
                    W.Write(CInt(Money >> 32))
                    W.Write(CUInt(Money And &HFFFFFFFFL))
                Case TypeCode.Double
                    W.Write(CByte(8))
                    W.Write(Convert.ToDouble(Value))
                Case TypeCode.DateTime
                    Dim Time As Date = CDate(Value)
                    W.Write(CByte(8))
                    W.Write(CInt((Time.Date - New Date(1900, 1, 1)).TotalDays))
                    W.Write(CUInt(Math.Round(Time.TimeOfDay.TotalMilliseconds * 0.3)))
                Case Else
                    Dim Text() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(Value))
                    W.Write(CUShort(Text.Length))
                    W.Write(Text)
            End Select
        Next
    End Sub

    Private Shared Sub WriteError(ByVal W As BinaryWriter, ByVal ex As MySqlException)
        Dim Server As String = "stand-in"
        W.Write(CByte(&HAA))
        W.Write(CShort(4 + 1 + 1 + 2 + ex.Message.Length * 2 + 1 + Server.Length * 2 + 1 + 4))
        ' The error number is MariaDB's plus 50000 and the class is always 16, so a client that
        ' tests for SQL Server's own numbers finds other values.
        W.Write(50000 + ex.Number)
        W.Write(CByte(1)) ' state
        W.Write(CByte(16)) ' class: an error the user can correct
        W.Write(CShort(ex.Message.Length))
        W.Write(Encoding.Unicode.GetBytes(ex.Message))
        WriteBVarchar(W, Server)
        W.Write(CByte(0)) ' procedure
        W.Write(0) ' line
    End Sub

    ''' <summary>
    ''' DONE, DONEPROC or DONEINPROC with status, current command and row count.
    ''' </summary>
    Private Shared Function Done(ByVal Token As Integer, ByVal Status As Integer, ByVal Command As Integer, ByVal Count As Long) As Byte()
        Dim Out As New MemoryStream, W As New BinaryWriter(Out)
        W.Write(CByte(Token))
        W.Write(CShort(Status))
        W.Write(CShort(Command))
        W.Write(Count)
        Return Out.ToArray
    End Function

    Private Shared Sub WriteBVarchar(ByVal W As BinaryWriter, ByVal Text As String)
        W.Write(CByte(Text.Length))
        W.Write(Encoding.Unicode.GetBytes(Text))
    End Sub
End Class
