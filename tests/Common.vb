Imports System.Net
Imports System.Net.Sockets
Imports Melretro.RADIUS.Common
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the secret, packets read as the server reads them, and a loopback NAS.
''' </summary>
Module Common
    Public Secret() As Byte = Text.Encoding.ASCII.GetBytes("testing123")

    Public Function MD5(ByVal ParamArray Parts As Byte()()) As Byte()
        Return System.Security.Cryptography.MD5.Create().ComputeHash(Parts.SelectMany(Function(p) p).ToArray)
    End Function

    ''' <summary>
    ''' A request as the server's decoder builds it: each attribute added as read from the wire.
    ''' </summary>
    Public Function Request(ByVal Code As PacketType, ByVal Auth() As Byte, ByVal ParamArray NameValues() As Object) As RadiusPacket
        Dictionary.Load()
        Dim P As New RadiusPacket(Code, 7, Auth)
        P.Secret = Secret
        For i As Integer = 0 To NameValues.Length - 1 Step 2
            Dim A As Attribute = Dictionary.GetAttrib(CStr(NameValues(i)))
            A.Values.Add(NameValues(i + 1))
            P.SetAttrib(A, False)
        Next
        Return P
    End Function

    ''' <summary>
    ''' Sends the packet to a loopback socket and returns the bytes that arrive.
    ''' </summary>
    Public Function SendAndReceive(ByVal P As RadiusPacket) As Byte()
        Using Nas As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Nas.Client.ReceiveTimeout = 5000
            P.SendPacket(New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp), Nas.Client.LocalEndPoint)
            Return Nas.Receive(Nothing)
        End Using
    End Function

    ''' <summary>
    ''' The (type, value) pairs of a packet's attributes.
    ''' </summary>
    Public Function Attributes(ByVal Packet() As Byte) As List(Of KeyValuePair(Of Integer, Byte()))
        Dim Result As New List(Of KeyValuePair(Of Integer, Byte()))
        Dim Offset As Integer = 20
        Do While Offset < Packet.Length
            Result.Add(New KeyValuePair(Of Integer, Byte())(Packet(Offset), Packet.Skip(Offset + 2).Take(Packet(Offset + 1) - 2).ToArray))
            Offset += Packet(Offset + 1)
        Loop
        Return Result
    End Function
End Module

''' <summary>
''' The test database, reached through the SQL Server stand-in as DataAccess reaches it.
''' </summary>
Module Database
    ''' <summary>
    ''' Runs a command with values @p0, @p1, ... and returns its first column.
    ''' </summary>
    Public Function Sql(ByVal Text As String, ByVal ParamArray Values() As Object) As Object
        Using Connection As New SqlClient.SqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            Connection.Open()
            Dim Command As New SqlClient.SqlCommand(Text, Connection)
            For i As Integer = 0 To Values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, Values(i))
            Next
            Return Command.ExecuteScalar
        End Using
    End Function

    ''' <summary>
    ''' The NAS of the tests: 127.0.0.1 with secret testing123, taking Disconnect-Requests on 18170.
    ''' </summary>
    Public Sub RegisterNas()
        Sql("DELETE FROM Clients; INSERT INTO Clients (IP, Secret, IncomingPort) VALUES (@p0, @p1, 18170)", "127.0.0.1", "testing123")
    End Sub

    ''' <summary>
    ''' A usage service (fees as text) and a customer of it with balance 10, then each column (of C
    ''' the customer, S the service) and value given; returns the customer's ID.
    ''' </summary>
    Public Function NewCustomer(ByVal LoginID As String, ByVal Password As String, ByVal MinuteFee As String, ByVal ParamArray ColumnValues() As Object) As Integer
        Dim ServiceID As Integer = CInt(Sql("INSERT INTO Services (MinuteFee, MinuteFee2) VALUES (@p0, @p0); SELECT LAST_INSERT_ID()", MinuteFee))
        Dim ID As Integer = CInt(Sql("INSERT INTO Customers (LoginID, Password, ServiceID, Balance) VALUES (@p0, @p1, @p2, 10); SELECT LAST_INSERT_ID()", LoginID, Password, ServiceID))
        For i As Integer = 0 To ColumnValues.Length - 1 Step 2
            Sql("UPDATE Customers C JOIN Services S ON S.ID = C.ServiceID SET " & CStr(ColumnValues(i)) & " = @p1 WHERE C.ID = @p0", ID, ColumnValues(i + 1))
        Next
        Return ID
    End Function
End Module
