Imports Melretro.RADIUS.Common
Imports BusLayer

Friend Class RadiusRequest
    ''' <summary>
    ''' Raw datagram, trimmed in the constructor to exactly the received length. The authenticator
    ''' checks in ProcessPacket hash and edit this array in place.
    ''' </summary>
    Dim Packet() As Byte
    Dim TotalBytes As Integer
    Dim Source As System.Net.EndPoint
    Dim WorkSocket As Net.Sockets.Socket
    ''' <summary>
    ''' Shared across all requests. It maps the integer key carried in a Proxy-State attribute to
    ''' the ForwardInfo of a request relayed upstream, so the upstream reply can be verified and
    ''' sent back to the originating NAS. The Synchronized wrapper makes single calls thread-safe,
    ''' and key allocation also locks on this object.
    ''' </summary>
    Private Shared Forwarded As Hashtable = Hashtable.Synchronized(New Hashtable)
    Dim MD5 As New System.Security.Cryptography.MD5CryptoServiceProvider
    ''' <summary>
    ''' Sequence used to allocate Forwarded keys. It is only changed under SyncLock Forwarded and
    ''' wraps back to 1 when it reaches Int32.MaxValue.
    ''' </summary>
    Private Shared LastForwarded As Integer
    Friend Shared ExpDate As DateTime
    Sub New(ByVal So As Listeners.StateObject, ByVal In_TotalBytes As Int32, ByVal In_NAS As Net.EndPoint)
        ' Once Now passes ExpDate, the constructor returns before storing the packet, endpoint or
        ' socket, and before counting the request.
        If Now > ExpDate Then Exit Sub

        Packet = So.buffer

        ' ReDim Preserve allocates a new array of In_TotalBytes elements and copies into it.
        ' Packet therefore no longer shares So.buffer, and later hashes cover only the received
        ' bytes, not the rest of the receive buffer.
        ReDim Preserve Packet(In_TotalBytes - 1)
        TotalBytes = In_TotalBytes
        Source = In_NAS
        ' The same socket is used to send every reply and forwarded packet, and its local address
        ' goes into the Proxy-State attribute.
        WorkSocket = So.workSocket

        Settings.Counters_Total.Increment()
        Settings.Counters_PerSecond.Increment()
    End Sub

    ''' <summary>
    ''' This overload takes a single Object argument so it can be queued as a callback. The state
    ''' argument is ignored.
    ''' </summary>
    Public Sub ProcessPacket(ByVal State As Object)
        Call ProcessPacket()
    End Sub

    ''' <summary>
    ''' Parses and validates one datagram, then routes it. Requests are either proxied upstream by
    ''' the first matching rule or handled by the Business layer. Any other code is treated as an
    ''' upstream reply and relayed back to the NAS recorded in Forwarded.
    ''' </summary>
    Public Sub ProcessPacket()
        Dim PacketLen As Integer
        Dim Size As Integer
        Dim Type As Integer
        Dim Offset As Integer
        Dim MsgAut_Offset As Integer
        Dim Attrib As Attribute
        Dim Value As Object
        Dim AttribData() As Byte
        Dim AttList As ArrayList
        Dim RP As RadiusPacket
        Dim PT As PacketType
        Dim SharedSecret() As Byte
        Dim FwdItem As ForwardInfo
        ' Fewer than 20 bytes cannot hold the fixed header: code, identifier, two-byte length and
        ' a 16-byte authenticator.
        If TotalBytes < 20 Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Invalid packet size.")
                Trace.Flush()
            End If
            Exit Sub
        End If
        ' Big-endian length from bytes 2 and 3. For example, bytes 1 and 44 give 1*256+44 = 300.
        PacketLen = Packet(2) * 256 + Packet(3)
        ' The declared length must equal the bytes received exactly, so trailing bytes after the
        ' declared length also cause the packet to be discarded.
        If TotalBytes <> PacketLen Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Invalid packet size.")
                Trace.Flush()
            End If
            Exit Sub
        End If
        PT = CType(Packet(0), PacketType)
        ' Byte 0 is the code, byte 1 the identifier, and bytes 4 to 19 the authenticator.
        RP = New RadiusPacket(PT, Packet(1), ByteUtils.ArrayPart(Packet, 4, 16))
        ' This address string is the key for the shared-secret lookup and for the
        ' Client-IP-Address proxy rule.
        RP.ClientIP = CType(Source, System.Net.IPEndPoint).Address.ToString
        Select Case PT
            Case PacketType.AccessRequest
                Settings.Counters_Authentication.Increment()
            Case PacketType.AccountingRequest
                Settings.Counters_Accounting.Increment()
        End Select
        ' Offset points at the length byte of the current attribute, and the type byte sits just
        ' before it. The first attribute starts at index 20, so its length is at 21. With a length
        ' of 6, the data is 22 to 25 and the next length byte is at 27.
        Offset = 21
        While Offset < PacketLen
            ' A failure while decoding one attribute is logged and the loop goes on, because
            ' Offset += Size lies outside the Try.
            Try
                Type = CInt(Packet(Offset - 1))
                Size = CInt(Packet(Offset))
                ' A length below 2 would not advance Offset past the attribute's own header, so
                ' the whole packet is abandoned.
                If Size < 2 Then
                    If Settings.LogMode.TraceError Then
                        Trace.WriteLine(vbCrLf & Now & " - Invalid attribute length.")
                        Trace.Flush()
                    End If
                    Exit Sub
                End If
                AttribData = ByteUtils.ArrayPart(Packet, Offset + 1, Size - 2)
                ' Records where this attribute's 16 data bytes start, so the Message-Authenticator
                ' check can zero exactly those bytes.
                If Type = 80 Then MsgAut_Offset = Offset + 1
                ' Type 26 data is read as a 4-byte vendor ID, a vendor type byte, a vendor length
                ' byte, then the value. VenSize removes 8 header bytes (2 outer plus 6 inner): a
                ' Size of 20 leaves 12 value bytes.
                If Type = 26 Then
                    Dim VenID As Integer = ByteUtils.Byte2int(ByteUtils.ArrayPart(AttribData, 0, 4))
                    Dim VenType As Integer = AttribData(4)
                    Dim VenSize As Integer = Size - 8
                    Dim VsaText As String

                    AttribData = ByteUtils.ArrayPart(AttribData, 6, VenSize)

                    Select Case VenID
                        Case 9, 6618, 16459
                            VsaText = System.Text.Encoding.UTF8.GetString(AttribData)
                            ' For these vendors, the text before the first "=" also goes to the
                            ' dictionary lookup. "h323-return-code=0", for example, passes
                            ' "h323-return-code".
                            If VsaText.IndexOf("=") <> -1 Then
                                Attrib = Dictionary.GetVSA(VenID, VenType, VsaText.Substring(0, VsaText.IndexOf("=")))
                            Else
                                Attrib = Dictionary.GetVSA(VenID, VenType)
                            End If
                        Case Else
                            Attrib = Dictionary.GetVSA(VenID, VenType)
                    End Select

                    If Not Attrib Is Nothing Then
                        ' The vendor ID of any attribute whose dictionary name contains "h323" is
                        ' kept. AccessAccept and AccessReject later use it to add their
                        ' return-code attribute.
                        If Attrib.Name.ToLower.IndexOf("h323") <> -1 Then RP.H323VendorID = VenID
                    End If
                Else
                    Attrib = Dictionary.GetAttrib(Type)
                End If
                If Not Attrib Is Nothing Then
                    ' The dictionary type decides the decoding: UTF-8 text, raw bytes, a dotted
                    ' IPv4 string, or an unsigned integer.
                    Select Case Attrib.Type
                        Case "string" : Value = System.Text.Encoding.UTF8.GetString(AttribData)
                        Case "octets" : Value = AttribData
                        Case "ipaddr" : Value = Byte2IP(AttribData)
                        Case "integer" : Value = ByteUtils.Byte2uInt(AttribData)
                    End Select
                    Attrib.Values.Add(Value)
                    RP.SetAttrib(Attrib, False)
                Else
                    ' Attributes the dictionary does not know are skipped and never added to RP.
                    Value = AttribData
                End If
            Catch ex As Exception
                Settings.RadiusLog.WriteEntry("Error while reading Attributes: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
                Trace.WriteIf(Settings.LogMode.TraceVerbose, vbCrLf & "Error --> See Application event log" & vbCrLf)
            End Try
            Offset += Size
        End While

        If Settings.LogMode.TraceInfo Then RP.LogPacket(RadiusPacket.DirectionEnum.Recv, Source.ToString)

        'Quitar espacios en blanco al UserName
        RP.SetAttrib(Settings.UserNameAttribute, Trim(RP.GetAttribValue(Settings.UserNameAttribute, 0)), True)

        'Leer el secret
        SharedSecret = GetSecret(RP.ClientIP)

        ' Packets from addresses missing from Settings.Clients are discarded without a reply.
        If SharedSecret Is Nothing Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Cannot find a Secret for this Client.")
                Trace.Flush()
            End If
            Exit Sub
        End If
        RP.Secret = SharedSecret

        'Validar MessageAuthenticator
        If RP.Code <> PacketType.AccessRequest Then
            'Request Authenticator
            Dim ReqAut() As Byte = Packet
            Dim ProxyState As Byte()
            Dim FwdAuth As Integer

            ' Accounting requests are hashed with the authenticator field zeroed. Replies to a
            ' forwarded request are hashed with the authenticator this server sent upstream in
            ' place of the received one.
            Select Case RP.Code
                Case PacketType.AccountingRequest
                    Array.Clear(ReqAut, 4, 16)
                Case PacketType.AccessAccept, PacketType.AccessReject, PacketType.AccountingResponse, PacketType.AccessChallenge
                    ProxyState = RP.GetAttribValue("Proxy-State", -1)

                    If Not ProxyState Is Nothing Then
                        Dim LocalIP() As Byte = CType(WorkSocket.LocalEndPoint, System.Net.IPEndPoint).Address.GetAddressBytes
                        ' Proxy-State is built in ForwardRequest and ForwardAccounting as 4
                        ' local-address bytes followed by the key, so bytes 4 to 7 hold the
                        ' Forwarded key.
                        FwdAuth = ByteUtils.Byte2int(ByteUtils.ArrayPart(ProxyState, 4, 4))
                        FwdItem = CType(Forwarded(FwdAuth), ForwardInfo)
                        If ByteUtils.AreEqual(LocalIP, ProxyState) OrElse FwdItem Is Nothing Then
                            If Settings.LogMode.TraceError Then
                                Trace.WriteLine(vbCrLf & Now & " - Unable to forward response packet.")
                                Trace.Flush()
                            End If
                            Exit Sub
                        Else
                            ' The entry is removed once matched, so each forwarded request is
                            ' answered at most once. A duplicate reply finds no entry and is
                            ' discarded.
                            Forwarded.Remove(FwdAuth)
                            Array.Copy(FwdItem.AuthS, 0, ReqAut, 4, 16)
                        End If
                    Else
                        If Settings.LogMode.TraceError Then
                            Trace.WriteLine(vbCrLf & Now & " - Proxy response has no Proxy-State.")
                            Trace.Flush()
                        End If
                        Exit Sub
                    End If
            End Select

            Dim Authenticator() As Byte
            ' The expected authenticator is MD5 over the edited packet bytes followed by the
            ' shared secret, compared against the authenticator as received.
            Authenticator = MD5.ComputeHash( _
                ByteUtils.MergeArrays(New Array() {ReqAut, SharedSecret}))

            If Not ByteUtils.AreEqual(Authenticator, RP.PacketAuth) Then
                If Settings.LogMode.TraceError Then
                    Trace.WriteLine(vbCrLf & Now & " - Invalid Packet Authenticator.")
                    Trace.Flush()
                End If
                Exit Sub
            End If
        End If

        If Not RP.GetAttribValue("Message-Authenticator", 0) Is Nothing Then
            'Request Authenticator
            Dim ReqAut() As Byte = Packet
            ' HMAC-MD5 keyed with the secret is computed over the packet with the
            ' Message-Authenticator's 16 data bytes zeroed.
            Array.Clear(ReqAut, MsgAut_Offset, 16)
            ' For upstream replies, the authenticator sent upstream is substituted again, because
            ' the keyed hash of a reply covers the request's authenticator.
            If RP.Code <> PacketType.AccessRequest AndAlso Not FwdItem Is Nothing Then Array.Copy(FwdItem.AuthS, 0, ReqAut, 4, 16)
            If Not ByteUtils.AreEqual(Security.HMAC_MD5(SharedSecret, ReqAut), RP.GetAttribValue("Message-Authenticator", 0)) Then
                If Settings.LogMode.TraceError Then
                    Trace.WriteLine(vbCrLf & Now & " - Invalid Message-Authenticator from user --> " & RP.GetAttribValue(Settings.UserNameAttribute, 0))
                    Trace.Flush()
                End If
                Exit Sub
            End If
        End If

        'Proxy
        Dim RuleMatches As Boolean
        Dim ForwardTo As Net.IPEndPoint
        ' Only requests can be proxied. Replies from upstream always go back through ForwardToNAS.
        If Settings.EnableProxy AndAlso (RP.Code = PacketType.AccessRequest Or RP.Code = PacketType.AccountingRequest) Then
            Dim Prx As ProxyInfo.Proxy
            ' Rules are tried in order, and the loop stops at the first rule that yields a target
            ' for this packet code.
            For Each Prx In ProxyInfo.Rules
                AttList = RP.GetAttribValues(Prx.AttribName)
                If Not AttList Is Nothing Then
                    ' Only the first value of the attribute is tested, case-insensitively. 0 means
                    ' contains, 1 means starts with, and 2 means ends with: with 2 and "@corp", a
                    ' User-Name of "user@CORP" matches.
                    Select Case Prx.ValuePos
                        Case 0 : RuleMatches = (InStr(CStr(AttList(0)).ToLower, Prx.AttribValue.ToLower) <> 0)
                        Case 1 : RuleMatches = (Left(CStr(AttList(0)).ToLower, Prx.AttribValue.Length) = Prx.AttribValue.ToLower)
                        Case 2 : RuleMatches = (Right(CStr(AttList(0)).ToLower, Prx.AttribValue.Length) = Prx.AttribValue.ToLower)
                    End Select
                Else
                    ' When the packet lacks the attribute, a rule can still match:
                    ' Client-IP-Address is compared with the source address, and "*" with "*"
                    ' matches any packet.
                    If Prx.AttribName = "Client-IP-Address" And Prx.AttribValue = RP.ClientIP Then
                        RuleMatches = True
                    ElseIf Prx.AttribName = "*" And Prx.AttribValue = "*" Then
                        RuleMatches = True
                    End If
                End If

                If RuleMatches Then
                    Select Case RP.Code
                        Case PacketType.AccessRequest
                            ForwardTo = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(Prx.AuthServer), Prx.AuthPort)
                        Case PacketType.AccountingRequest
                            ForwardTo = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(Prx.AccServer), Prx.AccPort)
                    End Select
                    If Not ForwardTo Is Nothing Then Exit For
                End If
            Next

        End If
        '--------
        Select Case RP.Code
            Case PacketType.AccessRequest
                If ForwardTo IsNot Nothing Then
                    Call ForwardRequest(RP, ForwardTo)
                Else
                    Dim oBus As New Business
                    Try
                        ' 0 rejects, 1 accepts and 2 challenges. Any other result, or an
                        ' exception, sends no reply.
                        Select Case oBus.Authenticate(RP)
                            Case 0 : Call AccessReject(RP)
                            Case 1 : Call AccessAccept(RP)
                            Case 2 : Call AccessChallenge(RP)
                        End Select
                    Catch ex As Exception
                        Settings.RadiusLog.WriteEntry("Error in Business DLL: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
                        Trace.WriteIf(Settings.LogMode.TraceVerbose, vbCrLf & "Error --> See Application event log" & vbCrLf)
                    Finally
                        oBus = Nothing
                    End Try
                End If
            Case PacketType.AccountingRequest
                If ForwardTo IsNot Nothing Then
                    Call ForwardAccounting(RP, ForwardTo)
                Else
                    Dim oBus As New Business
                    Try
                        ' 1 is start and 2 is stop; every other status type goes to
                        ' AccountingOther.
                        Select Case RP.GetAttribValue("Acct-Status-Type", 0)
                            Case 1
                                oBus.AccountingStart(RP)
                            Case 2
                                oBus.AccountingStop(RP)
                            Case Else
                                'Acct-Status-Type 7, 8,9, 10
                                oBus.AccountingOther(RP)
                        End Select
                    Catch ex As Exception
                        Settings.RadiusLog.WriteEntry("Error in Business DLL: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
                        Trace.WriteIf(Settings.LogMode.TraceVerbose, vbCrLf & "Error --> See Application event log" & vbCrLf)
                    Finally
                        oBus = Nothing

                        ' Placed in Finally, so the NAS gets an Accounting-Response even when the
                        ' Business layer throws.
                        Call AccountingAck(RP)
                    End Try
                End If
            Case Else
                ' The remaining codes are replies to forwarded requests. FwdItem was looked up and
                ' removed from Forwarded during authenticator verification above.
                Call ForwardToNAS(RP, FwdItem)
        End Select

        RP = Nothing
    End Sub

    Private Sub AccessAccept(ByVal Packet As RadiusPacket)
        ' Adds vendor type 103 under the H323 vendor ID recorded while parsing, with return code
        ' 0.
        If Settings.EnableVoIP Then Packet.SetAttrib(Packet.H323VendorID, 103, "h323-return-code=0", True)
        Call CreatePacket(Packet, PacketType.AccessAccept, DirectCast(Source, System.Net.IPEndPoint))
        Settings.Counters_Accepted.Increment()
    End Sub

    ''' <summary>
    ''' With VoIP enabled, the Reply-Message set by the Business layer is mapped to an
    ''' h323-return-code. For example, "Account Expired" gives 5 and unlisted text gives 7. The
    ''' rejection is then sent and traced.
    ''' </summary>
    Private Sub AccessReject(ByVal Packet As RadiusPacket)
        'h323-return-code
        'http://www.cisco.com/c/en/us/td/docs/wireless/access_point/1100/scg/configuration/guide/bkconfig1100/bkosipcodes.html
        Dim rcCode As Byte

        If Settings.EnableVoIP Then
            Select Case Packet.GetAttribValue("Reply-Message", 0)
                Case "Invalid User" : rcCode = 1  'SIP Call Leg Setup Fail - GW not Entered
                Case "No Service Assigned" : rcCode = 8   ' SIP Call Req Pending - No Service Assigned
                Case "Account Disabled" : rcCode = 7   'SIP Call Rej Temp Unavailable
                Case "Account Expired" : rcCode = 5   'SIP Status Forbidden
                Case "Service is Disabled"
                    rcCode = 9   'SIP Call Req Terminated
                    If Settings.EnableVoIP Then
                        ' The called number from Called-Station-Id is appended to this reply text.
                        Packet.SetAttrib("Reply-Message", "Service is Disabled for " & Packet.GetAttribValue("Called-Station-Id", 0), True)
                    End If
                Case "Exceeding Concurrent Connections" : rcCode = 3  'SIP Status Moved Permanently with A GW
                Case "Service not allowed in this Period." : rcCode = 8  'SIP Call Req Pending - No Service Assigned
                Case "Insufficient Credit" : rcCode = 12   ' SIP Call Rej-Not Acceptable Here A
                Case Else : rcCode = 7  'SIP Call Rej Temp Unavailable
            End Select

            Packet.SetAttrib(Packet.H323VendorID, 103, "h323-return-code=" & rcCode.ToString, True)
        End If

        Call CreatePacket(Packet, PacketType.AccessReject, DirectCast(Source, System.Net.IPEndPoint))

        If Settings.LogMode.TraceError Then
            Trace.WriteLine(vbCrLf & Now & " - Rejected user """ & CStr(Packet.GetAttribValue(Settings.UserNameAttribute, 0)) & """ " & CStr(Packet.GetAttribValue("Reply-Message", 0)))
            Trace.Flush()
        End If
        Settings.Counters_Rejected.Increment()
    End Sub

    Private Sub AccessChallenge(ByVal Packet As RadiusPacket)
        Call CreatePacket(Packet, PacketType.AccessChallenge, DirectCast(Source, System.Net.IPEndPoint))
    End Sub

    Private Sub AccountingAck(ByVal Packet As RadiusPacket)
        Call CreatePacket(Packet, PacketType.AccountingResponse, DirectCast(Source, System.Net.IPEndPoint))
    End Sub

    ''' <summary>
    ''' Relays an access request upstream. A PAP password is decrypted with the client's secret,
    ''' then re-encrypted with the upstream secret and the same authenticator. Decryption must
    ''' happen before Secret is replaced below. Other authentication types pass through unchanged.
    ''' </summary>
    Public Sub ForwardRequest(ByVal NewPacket As RadiusPacket, ByVal Target As System.Net.EndPoint)
        Dim oBus As New Business
        oBus.OnForwardRequest(NewPacket, DirectCast(Target, System.Net.IPEndPoint).Address.ToString)
        Dim AuthType As String = "PAP"
        ' Later checks override earlier ones, so EAP takes precedence when several of these
        ' attributes are present.
        If Not NewPacket.GetAttribValue("CHAP-Password", 0) Is Nothing Then AuthType = "CHAP"
        If Not NewPacket.GetAttribValue("MS-CHAP-Response", 0) Is Nothing Then AuthType = "MS-CHAP"
        If Not NewPacket.GetAttribValue("MS-CHAP2-Response", 0) Is Nothing Then AuthType = "MS-CHAP2"
        If Not NewPacket.GetAttribValue("EAP-Message", 0) Is Nothing Then AuthType = "EAP"
        Dim Pass As String
        If AuthType = "PAP" Then Pass = Security.DecryptPass(NewPacket.GetAttribValue("User-Password", 0), NewPacket.Secret, NewPacket.PacketAuth)
        NewPacket.Secret = GetSecret(DirectCast(Target, System.Net.IPEndPoint).Address.ToString)
        If NewPacket.Secret Is Nothing Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Cannot find a Secret for this Client.")
                Trace.Flush()
            End If
            Exit Sub
        End If
        If AuthType = "PAP" Then NewPacket.SetAttrib("User-Password", Security.EncryptPass(System.Text.Encoding.UTF8.GetBytes(Pass), NewPacket.Secret, NewPacket.PacketAuth), True)

        ' The key is taken under a lock so that concurrent forwards never receive the same number.
        Dim Key As Integer
        SyncLock Forwarded
            LastForwarded += 1
            If LastForwarded = Int32.MaxValue Then LastForwarded = 1
            Key = LastForwarded
        End SyncLock

        ' Hashtable.Add throws on an existing key, and after the counter wraps a stale entry may
        ' still hold this key, so it is removed first.
        Forwarded.Remove(Key)

        ' The NAS address, port and current authenticator are recorded so the upstream reply can
        ' be verified and returned to that NAS.
        Dim FwdItem As New ForwardInfo(DirectCast(Source, System.Net.IPEndPoint).Address.GetAddressBytes, DirectCast(Source, System.Net.IPEndPoint).Port, NewPacket.PacketAuth)

        Forwarded.Add(Key, FwdItem)

        Dim LocalIP() As Byte = DirectCast(WorkSocket.LocalEndPoint, System.Net.IPEndPoint).Address.GetAddressBytes
        ' Forces the local address to 4 bytes so the key always starts at offset 4, where
        ' ProcessPacket reads it.
        ReDim Preserve LocalIP(3)
        Dim ProxyState() As Byte = ByteUtils.MergeArrays(New Array() {LocalIP, ByteUtils.Int2Byte(Key)})
        NewPacket.SetAttrib("Proxy-State", ProxyState, False)

        Call CreatePacket(NewPacket, NewPacket.Code, DirectCast(Target, System.Net.IPEndPoint))
    End Sub

    ''' <summary>
    ''' Relays an accounting request upstream. No password re-encryption is needed, and the
    ''' authenticator is zeroed before sending.
    ''' </summary>
    Private Sub ForwardAccounting(ByVal NewPacket As RadiusPacket, ByVal Target As System.Net.EndPoint)
        Dim oBus As New Business
        oBus.OnForwardAccounting(NewPacket, DirectCast(Target, System.Net.IPEndPoint).Address.ToString)
        NewPacket.Secret = GetSecret(DirectCast(Target, System.Net.IPEndPoint).Address.ToString)
        If NewPacket.Secret Is Nothing Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Cannot find a Secret for this Client.")
                Trace.Flush()
            End If
            Exit Sub
        End If

        Dim Key As Integer
        SyncLock Forwarded
            LastForwarded += 1
            If LastForwarded = Int32.MaxValue Then LastForwarded = 1
            Key = LastForwarded
        End SyncLock
        Forwarded.Remove(Key)

        ' Built before the authenticator is cleared: the constructor copies it, so AuthN keeps the
        ' NAS's original authenticator.
        Dim FwdItem As New ForwardInfo(DirectCast(Source, System.Net.IPEndPoint).Address.GetAddressBytes, DirectCast(Source, System.Net.IPEndPoint).Port, NewPacket.PacketAuth)

        Forwarded.Add(Key, FwdItem)

        Dim LocalIP() As Byte = DirectCast(WorkSocket.LocalEndPoint, System.Net.IPEndPoint).Address.GetAddressBytes
        ReDim Preserve LocalIP(3)
        Dim ProxyState() As Byte = ByteUtils.MergeArrays(New Array() {LocalIP, ByteUtils.Int2Byte(Key)})
        NewPacket.SetAttrib("Proxy-State", ProxyState, False)

        'Request Authenticator
        Array.Clear(NewPacket.PacketAuth, 0, 16)

        Call CreatePacket(NewPacket, NewPacket.Code, DirectCast(Target, System.Net.IPEndPoint))

        ' Read after CreatePacket so AuthS holds the authenticator as SendPacket left it, which
        ' the upstream reply is checked against.
        FwdItem.AuthS = NewPacket.PacketAuth
    End Sub

    ''' <summary>
    ''' Returns an upstream reply to the originating NAS. It strips the Proxy-State added on the way
    ''' out, restores the NAS's own authenticator, and re-signs with the NAS's secret.
    ''' </summary>
    Private Sub ForwardToNAS(ByVal NewPacket As RadiusPacket, ByVal ForwardedItem As ForwardInfo)
        Dim OriginRAS As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(Byte2IP(ForwardedItem.IP)), ForwardedItem.Port)
        Dim oBus As New Business
        oBus.OnForwardToNAS(NewPacket, OriginRAS.Address.ToString)
        NewPacket.RemoveLastAttrib("Proxy-State")
        NewPacket.PacketAuth = ForwardedItem.AuthN
        NewPacket.Secret = GetSecret(OriginRAS.Address.ToString)
        If NewPacket.Secret Is Nothing Then
            If Settings.LogMode.TraceError Then
                Trace.WriteLine(vbCrLf & Now & " - Cannot find a Secret for this Client.")
                Trace.Flush()
            End If
            Exit Sub
        End If
        Call CreatePacket(NewPacket, NewPacket.Code, OriginRAS)
    End Sub

    ''' <summary>
    ''' Sets the outgoing code and sends on the receiving socket. Socket errors are logged; any
    ''' other exception reaches the caller.
    ''' </summary>
    Private Sub CreatePacket(ByVal Packet As RadiusPacket, ByVal PacketCode As PacketType, ByVal Target As Net.IPEndPoint)
        Packet.Code = CInt(PacketCode)
        Try
            Packet.SendPacket(WorkSocket, Target)
        Catch ex As Net.Sockets.SocketException
            Settings.RadiusLog.WriteEntry("Unable to send " & PacketCode.ToString() & ". " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
            Trace.WriteIf(Settings.LogMode.TraceVerbose, vbCrLf & "Error --> See Application event log" & vbCrLf)
        End Try
    End Sub

    Private Function Byte2IP(ByVal IP() As Byte) As String
        Return IP(0).ToString & "." & IP(1).ToString & "." & IP(2).ToString & "." & IP(3).ToString
    End Function

    ''' <summary>
    ''' Returns the UTF-8 bytes of the secret configured for this address, or Nothing when the
    ''' address is not a known client.
    ''' </summary>
    Private Function GetSecret(ByVal IP As String) As Byte()
        Dim ClientInfo As ClientInfo = Settings.Clients.GetClient(IP)
        If ClientInfo Is Nothing Then
            Return Nothing
        Else
            Return System.Text.Encoding.UTF8.GetBytes(ClientInfo.Secret)
        End If
    End Function
End Class

''' <summary>
''' State kept for one forwarded request until its reply arrives.
''' </summary>
Public Class ForwardInfo
    Public IP() As Byte
    Public Port As Int32
    ''' <summary>
    ''' AuthN is the authenticator received from the NAS and used when answering it. AuthS is the
    ''' authenticator sent upstream and used to verify the reply.
    ''' </summary>
    Public AuthN(15) As Byte
    Public AuthS(15) As Byte

    Sub New(ByVal OriginIP() As Byte, ByVal OriginPort As Int32, ByVal Authenticator() As Byte)
        IP = OriginIP
        Port = OriginPort
        ' Copies rather than references the authenticator, so later changes to the caller's array
        ' do not alter these fields. An authenticator longer than 16 bytes makes Array.Copy throw.
        Array.Copy(Authenticator, AuthN, Authenticator.Length)
        Array.Copy(Authenticator, AuthS, Authenticator.Length)
    End Sub
End Class
