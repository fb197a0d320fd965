Namespace Melretro.RADIUS.Common

''' <summary>
''' A RADIUS packet (RFC 2865, 2866, 3576). A received request becomes its own reply: the server sets
''' the reply's attributes and Code on it, and SendPacket then sends only the attributes set since it
''' was read, plus the request's Proxy-State. A packet sent with the code it was made with (a
''' forwarded request, a relayed reply, a new request) keeps all its attributes.
''' </summary>
Public Class RadiusPacket

    Public Enum DirectionEnum
        Recv
    End Enum

    Public Code As PacketType
    Public Identifier As Byte
    ''' <summary>
    ''' The authenticator read with the packet; for a reply, the request authenticator it answers.
    ''' </summary>
    Public PacketAuth As Byte()
    Public ClientIP As String
    Public Secret As Byte()
    ''' <summary>
    ''' The vendor whose h323 attributes the NAS uses: Cisco's unless a received one names another.
    ''' </summary>
    Public H323VendorID As Integer = 9

    Private CreatedCode As PacketType
    Private Attribs As New ArrayList
    Private Received As New ArrayList

    Public Sub New(ByVal PacketCode As PacketType, ByVal PacketIdentifier As Byte, ByVal Authenticator As Byte())
        Code = PacketCode
        CreatedCode = PacketCode
        Identifier = PacketIdentifier
        PacketAuth = Authenticator
    End Sub

    ''' <summary>
    ''' All values of the attribute in packet order, or Nothing when it is absent.
    ''' </summary>
    Public Function GetAttribValues(ByVal Name As String) As ArrayList
        Dim Values As New ArrayList
        For Each Attrib As Attribute In Attribs
            If String.Compare(Attrib.Name, Name, True) = 0 Then Values.AddRange(Attrib.Values)
        Next
        If Values.Count = 0 Then Return Nothing
        Return Values
    End Function

    ''' <summary>
    ''' The value at Index (-1: the last), or Nothing.
    ''' </summary>
    Public Function GetAttribValue(ByVal Name As String, ByVal Index As Integer) As Object
        Dim Values As ArrayList = GetAttribValues(Name)
        If Values Is Nothing Then Return Nothing
        If Index = -1 Then Index = Values.Count - 1
        If Index < 0 OrElse Index >= Values.Count Then Return Nothing
        Return Values(Index)
    End Function

    ''' <summary>
    ''' Adds an attribute read from the wire, with its values. Replace drops the attribute's earlier
    ''' values; otherwise the new ones follow them.
    ''' </summary>
    Public Sub SetAttrib(ByVal Attrib As Attribute, ByVal Replace As Boolean)
        If Replace Then RemoveAll(Attrib.Name)
        Attribs.Add(Attrib)
        Received.Add(Attrib)
    End Sub

    Public Sub SetAttrib(ByVal Name As String, ByVal Value As Object, ByVal Replace As Boolean)
        SetValue(Dictionary.GetAttrib(Name), Name, Value, Replace)
    End Sub

    Public Sub SetAttrib(ByVal Code As Integer, ByVal Value As Object, ByVal Replace As Boolean)
        SetValue(Dictionary.GetAttrib(Code), Code.ToString, Value, Replace)
    End Sub

    Public Sub SetAttrib(ByVal VendorID As Integer, ByVal VendorType As Integer, ByVal Value As Object, ByVal Replace As Boolean)
        SetValue(Dictionary.GetVSA(VendorID, VendorType), VendorID & ":" & VendorType, Value, Replace)
    End Sub

    Private Sub SetValue(ByVal Attrib As Attribute, ByVal Name As String, ByVal Value As Object, ByVal Replace As Boolean)
        If Attrib Is Nothing Then
            Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & " : Attribute (" & Name & ") is not defined in Dictionary.")
            Exit Sub
        End If
        Attrib.Values.Add(Value)
        If Replace Then RemoveAll(Attrib.Name)
        Attribs.Add(Attrib)
    End Sub

    Private Sub RemoveAll(ByVal Name As String)
        For i As Integer = Attribs.Count - 1 To 0 Step -1
            If String.Compare(CType(Attribs(i), Attribute).Name, Name, True) = 0 Then Attribs.RemoveAt(i)
        Next
    End Sub

    ''' <summary>
    ''' Removes and returns the last value of the attribute, or Nothing.
    ''' </summary>
    Public Function RemoveLastAttrib(ByVal Name As String) As Object
        For i As Integer = Attribs.Count - 1 To 0 Step -1
            Dim Attrib As Attribute = CType(Attribs(i), Attribute)
            If String.Compare(Attrib.Name, Name, True) = 0 AndAlso Attrib.Values.Count > 0 Then
                Dim Value As Object = Attrib.Values(Attrib.Values.Count - 1)
                Attrib.Values.RemoveAt(Attrib.Values.Count - 1)
                If Attrib.Values.Count = 0 Then Attribs.RemoveAt(i)
                Return Value
            End If
        Next
        Return Nothing
    End Function

    Public Sub LogPacket(ByVal Direction As DirectionEnum, ByVal EndPoint As String)
        Dim Log As New Text.StringBuilder
        Log.Append(vbCrLf & Now & " " & Direction.ToString & " " & Code.ToString & " (" & Identifier & ") " & EndPoint)
        For Each Attrib As Attribute In Attribs
            For Each Value As Object In Attrib.Values
                If TypeOf Value Is Byte() Then Value = BitConverter.ToString(CType(Value, Byte()))
                Log.Append(vbCrLf & "    " & Attrib.Name & " = " & CStr(Value))
            Next
        Next
        Trace.WriteLine(Log.ToString)
        Trace.Flush()
    End Sub

    ''' <summary>
    ''' Encodes the packet with its authenticator and Message-Authenticator (RFC 3579, when it carries
    ''' one) and sends it. Access-Request keeps PacketAuth; Accounting-Request and Disconnect-Request
    ''' are signed over zeros and the result is stored in PacketAuth; a reply is signed over
    ''' PacketAuth, the request authenticator.
    ''' </summary>
    Public Sub SendPacket(ByVal Socket As Net.Sockets.Socket, ByVal Target As Net.EndPoint)
        Dim IsReply As Boolean = Code <> CreatedCode AndAlso (CreatedCode = PacketType.AccessRequest OrElse CreatedCode = PacketType.AccountingRequest OrElse CreatedCode = PacketType.DisconnectRequest)
        Dim Body As New IO.MemoryStream
        Dim MsgAuthOffset As Integer = -1
        For Each Attrib As Attribute In Attribs
            If IsReply AndAlso Received.Contains(Attrib) AndAlso String.Compare(Attrib.Name, "Proxy-State", True) <> 0 Then Continue For
            For Each Value As Object In Attrib.Values
                If Attrib.VendorID = 0 AndAlso Attrib.Code = 80 Then
                    MsgAuthOffset = 20 + CInt(Body.Length) + 2
                    Value = New Byte(15) {}
                End If
                Dim Data() As Byte = Attrib.Encode(Value)
                Body.Write(Data, 0, Data.Length)
            Next
        Next

        Dim Packet() As Byte = ByteUtils.MergeArrays(New Byte() {CByte(Code), Identifier}, ByteUtils.ArrayPart(ByteUtils.Int2Byte(20 + CInt(Body.Length)), 2, 2), New Byte(15) {}, Body.ToArray)
        Dim Signed As Boolean = (Code = PacketType.AccountingRequest OrElse Code = PacketType.DisconnectRequest)
        If Not Signed Then Array.Copy(PacketAuth, 0, Packet, 4, 16)
        If MsgAuthOffset >= 0 Then Array.Copy(Security.HMAC_MD5(Secret, Packet), 0, Packet, MsgAuthOffset, 16)
        If Code <> PacketType.AccessRequest Then
            Dim Authenticator() As Byte = System.Security.Cryptography.MD5.Create().ComputeHash(ByteUtils.MergeArrays(Packet, Secret))
            Array.Copy(Authenticator, 0, Packet, 4, 16)
            If Signed Then PacketAuth = Authenticator
        End If
        Socket.SendTo(Packet, Target)
    End Sub

End Class

End Namespace
