Imports System.Net
Imports System.Net.Sockets
Imports Melretro.RADIUS.Common
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: the secret, packets read as the server reads them, and a loopback NAS.
''' </summary>
Module Common
    Public ReadOnly Secret() As Byte = Text.Encoding.ASCII.GetBytes("testing123")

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
