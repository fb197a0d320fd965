Option Explicit On

Imports System.Security.Cryptography
Imports Melretro.RADIUS
Imports Melretro.RADIUS.Common

Namespace RadiusEapTunnel
    ''' <summary>
    ''' Runs the server side of an EAP-TLS exchange carried in RADIUS packets, using TLS 1.0 records
    ''' with RSA key exchange and a required client certificate. ProcessPacket is the only entry
    ''' point: it reads the EAP type-data, reassembles fragments, parses the TLS records and answers
    ''' by writing EAP message attributes into the reply packet. Progress between packets is kept in
    ''' a Shared synchronized Hashtable of TunnelSession objects, keyed by an integer that
    ''' SetSessionState writes into the packet and a later request returns. A ClientHello creates a
    ''' session at stage 1 and sends the server flight through SendTlsData. The client's second
    ''' flight is checked with the certificate, Prf, RSA, MAC and cipher helpers, and the server
    ''' Finished moves the session to stage 2, while SendTlsAlert moves it to stage 3. A later bare
    ''' acknowledgement then ends the exchange with EAP Success or Failure and removes the session.
    ''' </summary>
    Class EapTunnelHandler
        ''' <summary>
        ''' EAP identifier of the current request; Failure and Success packets echo it, while new
        ''' requests sent by this class use eapId + 1.
        ''' </summary>
        Private eapId As Byte
        ''' <summary>
        ''' Session table shared by every handler instance, so a session created for one packet is
        ''' found by the instance handling the next one; keys come from sessionCounter.
        ''' </summary>
        Private Shared sessions As Hashtable = Hashtable.Synchronized(New Hashtable)
        ''' <summary>
        ''' Last issued session key, only changed under SyncLock on sessions; it wraps back to 1 so
        ''' keys stay positive.
        ''' </summary>
        Private Shared sessionCounter As Integer
        ''' <summary>
        ''' Key of the session for this packet, taken from the incoming packet or newly issued, and
        ''' echoed back by SetSessionState.
        ''' </summary>
        Private stateKey As Integer
        ''' <summary>
        ''' TLS 1.0 version bytes, written at the start of the ServerHello body.
        ''' </summary>
        Private protocolVersion As Byte() = {3, 1}
        ''' <summary>
        ''' EAP Failure packet (code 4, length 4); the constructor puts the identifier into byte 1.
        ''' </summary>
        Private failurePacket As Byte() = {4, 0, 0, 4}
        ''' <summary>
        ''' Five entries at indexes 0 to 4, filled by the constructor in the server's order of
        ''' preference.
        ''' </summary>
        Private cipherSuites(4) As CipherSuite
        ''' <summary>
        ''' TLS alert description codes, used to log alerts from the peer and as the last byte of
        ''' alerts sent by SendTlsAlert.
        ''' </summary>
        Private Enum TunnelError As Byte
            CloseNotify = 0
            UnexpectedMessage = 10
            BadRecordMac = 20
            DecryptionFailed = 21
            RecordOverflow = 22
            DecompressionFailure = 30
            HandshakeFailure = 40
            BadCertificate = 42
            UnsupportedCertificate = 43
            CertificateExpired = 45
            CertificateUnknown = 46
            IllegalParameter = 47
            UnknownCa = 48
            AccessDenied = 49
            DecodeError = 50
            DecryptError = 51
            ExportRestriction = 60
            ProtocolVersion = 70
            InsufficientSecurity = 71
            InternalError = 80
            UserCanceled = 90
            NoRenegotiation = 100
        End Enum
        ''' <summary>
        ''' Type byte at the start of each TLS handshake message, followed by a 3-byte length.
        ''' </summary>
        Private Enum HandshakeType As Byte
            HelloRequest = 0
            ClientHello = 1
            ServerHello = 2
            Certificate = 11
            ServerKeyExchange = 12
            CertificateRequest = 13
            ServerHelloDone = 14
            CertificateVerify = 15
            ClientKeyExchange = 16
            Finished = 20
        End Enum
        ''' <summary>
        ''' Content-type byte at offset 0 of each TLS record header.
        ''' </summary>
        Private Enum TlsRecordType As Byte
            ChangeCipherSpec = 20
            Alert = 21
            Handshake = 22
            ApplicationData = 23
        End Enum
        ''' <summary>
        ''' TLS cipher suite numbers, compared with the 2-byte codes listed in the ClientHello.
        ''' </summary>
        Private Enum CipherSuiteCode As Integer
            RSA_WITH_RC4_128_MD5 = 4
            RSA_WITH_RC4_128_SHA = 5
            RSA_WITH_DES_CBC_SHA = 9
            RSA_WITH_3DES_EDE_CBC_SHA = 10
            DHE_DSS_WITH_3DES_EDE_CBC_SHA = 19
        End Enum
        Private Enum CipherAlgorithm As Byte
            None = 0
            Rc4 = 1
            Rc2 = 2
            Des = 3
            TripleDes = 4
            Des40 = 5
            Idea = 6
        End Enum
        Private Enum CipherKind As Byte
            Stream = 0
            Block = 1
        End Enum
        ''' <summary>
        ''' The values equal the MAC output length in bytes (16 for MD5, 20 for SHA-1), and
        ''' CipherSuite reuses them as MacLength.
        ''' </summary>
        Private Enum MacAlgorithm As Byte
            None = 0
            HmacMd5 = 16
            HmacSha = 20
        End Enum
        ''' <summary>
        ''' Describes one supported suite: the cipher, stream or block mode, MAC and key size in
        ''' bytes, which set how the key block is cut up.
        ''' </summary>
        Private Class CipherSuite
            Friend Code As Integer
            Friend CipherAlg As CipherAlgorithm
            Friend Kind As CipherKind
            Friend Mac As MacAlgorithm
            Friend KeySize As Byte
            Friend MacLength As Byte

            Public Sub New(ByVal Code As CipherSuiteCode, ByVal CiphAlg As CipherAlgorithm, ByVal CiphTyp As CipherKind, ByVal MacAlg As MacAlgorithm, ByVal KeySize As Byte)
                Me.Code = Code
                CipherAlg = CiphAlg
                Kind = CiphTyp
                Mac = MacAlg
                Me.KeySize = KeySize
                ' Takes the enum value as the length, so HmacSha gives a 20-byte MAC and MAC key.
                MacLength = Mac
            End Sub
        End Class
        ''' <summary>
        ''' State kept between packets of one conversation. ClientHello holds the handshake bytes
        ''' with the record header removed, ServerHello the whole length-prefixed server flight,
        ''' Transcript the fragments received so far, TotalLength the length the peer announced, and
        ''' StartOffset how much of ServerHello has been sent. Stage is 1 after the hello, 2 after
        ''' the server Finished and 3 after an alert.
        ''' </summary>
        Private Class TunnelSession
            Friend ClientHello As Byte()
            Friend ServerHello As Byte()
            Friend Transcript As Byte()
            Friend TotalLength As Integer
            Friend Stage As Byte
            Friend StartOffset As Integer
            Friend Cipher As CipherSuite
            Public Sub New(ByVal inStage As Byte, ByVal inClientHello As Byte(), ByVal inServerHello As Byte(), ByVal Start As Integer, ByVal Cipher As CipherSuite)
                Stage = inStage
                ClientHello = inClientHello
                ServerHello = inServerHello
                StartOffset = Start
                Me.Cipher = Cipher
            End Sub
            ''' <summary>
            ''' The stored ClientHello begins with the 4-byte handshake header and 2 version bytes,
            ''' so the 32-byte random starts at offset 6.
            ''' </summary>
            Public Function GetClientRandom() As Byte()
                Return ByteUtils.ArrayPart(ClientHello, 6, 32)
            End Function
            ''' <summary>
            ''' The stored server flight begins with a 4-byte total length, a 5-byte record header,
            ''' a 4-byte handshake header and 2 version bytes, so its random starts at 4 + 5 + 4 + 2
            ''' = 15.
            ''' </summary>
            Public Function GetServerRandom() As Byte()
                Return ByteUtils.ArrayPart(ServerHello, 15, 32)
            End Function
        End Class

        ''' <summary>
        ''' Each handler serves one packet's identifier; key sizes are in bytes: 16 for 128-bit RC4,
        ''' 8 for DES, 24 for triple DES.
        ''' </summary>
        Sub New(ByVal EAP_ID As Byte)
            eapId = EAP_ID
            failurePacket(1) = eapId

            cipherSuites(0) = New CipherSuite(CipherSuiteCode.RSA_WITH_RC4_128_MD5, CipherAlgorithm.Rc4, CipherKind.Stream, MacAlgorithm.HmacMd5, 16)
            cipherSuites(1) = New CipherSuite(CipherSuiteCode.RSA_WITH_RC4_128_SHA, CipherAlgorithm.Rc4, CipherKind.Stream, MacAlgorithm.HmacSha, 16)
            cipherSuites(2) = New CipherSuite(CipherSuiteCode.RSA_WITH_DES_CBC_SHA, CipherAlgorithm.Des, CipherKind.Block, MacAlgorithm.HmacSha, 8)
            cipherSuites(3) = New CipherSuite(CipherSuiteCode.RSA_WITH_3DES_EDE_CBC_SHA, CipherAlgorithm.TripleDes, CipherKind.Block, MacAlgorithm.HmacSha, 24)
            cipherSuites(4) = New CipherSuite(CipherSuiteCode.DHE_DSS_WITH_3DES_EDE_CBC_SHA, CipherAlgorithm.TripleDes, CipherKind.Block, MacAlgorithm.HmacSha, 24)
        End Sub

        ''' <summary>
        ''' Returns 0 when it writes a failure packet or has nothing to answer, 1 after writing EAP
        ''' Success, and 2 when it wrote a request and expects another round. eapData(1) is the
        ''' EAP-TLS flags byte: &amp;H80 means a 4-byte length follows, and &amp;H40 means more
        ''' fragments follow.
        ''' </summary>
        Public Function ProcessPacket(ByVal eapData() As Byte, ByVal packet As Common.RadiusPacket) As Integer
            Dim handshakeMessages As Byte()
            Dim certVerify As Byte()
            Dim encryptedPreMaster As Byte()
            Dim encryptedFinished As Byte()
            Dim clientCert As Byte()
            Dim sessionId As Byte()
            Dim clientIV As Byte()
            Dim serverIV As Byte()

            Dim session As TunnelSession
            Dim cipherState As Integer
            ' At least the type and flags bytes are needed before any flag test.
            If eapData Is Nothing OrElse eapData.Length < 2 Then Return RejectMessage(packet)
            ' Reads the session key from an attribute whose name is stored encoded; when the
            ' packet has none, session stays Nothing, as it does for a first ClientHello.
            If Not packet.GetAttribValue(StringDecoding.StringDecoder.DecodeBase64("UwB0AGEAdABlAA=="), 0) Is Nothing Then
                stateKey = Common.ByteUtils.Byte2int(packet.GetAttribValue(StringDecoding.StringDecoder.DecodeBase64("UwB0AGEAdABlAA=="), 0))
                session = sessions(stateKey)
            End If
            ' Flags of 0 with no data is a bare acknowledgement, and the answer depends on the
            ' stage. Stage 1 sends the next piece of the server flight, stage 2 ends with EAP
            ' Success (code 3, length 4), and stage 3 ends with the stored failure packet. Other
            ' stages fall through to the data path.
            If eapData(1) = 0 And eapData.Length = 2 Then
                'Start Request
                Dim startFlags As Byte = 0
                If session Is Nothing Then Return 0
                Select Case session.Stage
                    Case 1
                        ' SendTlsData advances session.StartOffset through its ByRef argument, so
                        ' each acknowledgement sends the next slice; flags 0 means later fragments
                        ' carry no length field.
                        SendTlsData(session.ServerHello, session.StartOffset, startFlags, packet)
                        SetSessionState(packet)
                        Return 2
                    Case 2
                        sessions.Remove(stateKey)
                        packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), ByteUtils.CreateArray({3, eapId, 0, 4}), True)
                        Return 1
                    Case 3
                        sessions.Remove(stateKey)
                        packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), failurePacket, True)
                        Return 0
                End Select
            End If

            'Receive Data Packet
            Dim Pos As Integer = 2
            ' With the length flag set, bytes 2 to 5 hold the announced total TLS length, and data
            ' starts at offset 6 instead of 2.
            If (eapData(1) And &H80) = &H80 Then 'Has Length
                If eapData.Length < 6 Then Return RejectMessage(packet)
                Dim totalLength As Integer = Common.ByteUtils.Byte2int(Common.ByteUtils.ArrayPart(eapData, 2, 4))
                If Not session Is Nothing Then session.TotalLength = totalLength
                Pos = 6
            End If

            'Has Fragments?
            Dim FragLen As Integer = eapData.Length - Pos
            ' The fragment is appended to the session's Transcript; with no session yet, only this
            ' packet's payload is parsed.
            Dim payload() As Byte = Common.ByteUtils.ArrayPart(eapData, Pos, FragLen)
            If Not session Is Nothing Then session.Transcript = Common.ByteUtils.MergeArrays(session.Transcript, payload)
            ' More fragments follow, so the reply is an acknowledgement: an EAP request of type 13
            ' with flags 0 and length 6, plus the session key.
            If (eapData(1) And &H40) = &H40 Then
                'Send ACK
                packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), ByteUtils.CreateArray({1, eapId + 1, 0, 6, 13, 0}), True)
                SetSessionState(packet)
                Return 2
            Else
                'Parse Data
                If Not session Is Nothing Then
                    ' The last fragment has arrived, so the whole reassembled Transcript is
                    ' parsed, bounded by the announced length.
                    FragLen = session.TotalLength : payload = session.Transcript
                End If
                If payload Is Nothing Then Return RejectMessage(packet)
                ' A missing (0) or too-large announced length falls back to the bytes actually
                ' received.
                If FragLen > payload.Length OrElse FragLen = 0 Then FragLen = payload.Length
                cipherState = 0
                Pos = 0
                ' Walks TLS records: a type byte, 2 version bytes, a 2-byte length, then data. For
                ' example, length bytes &H01 &H2C give 300, and the next record starts 305 bytes
                ' later. Each bounds check rejects before reading past payload.
                Do
                    If Pos < 0 OrElse Pos + 5 > payload.Length Then Return RejectMessage(packet)
                    ' Byte2int reads 4 bytes here, so two zero bytes are placed before the 2-byte
                    ' length.
                    Dim recordLength As Integer = Common.ByteUtils.Byte2int( _
                        Common.ByteUtils.MergeArrays( _
                            {New Byte() {0, 0}, _
                            Common.ByteUtils.ArrayPart( _
                                payload, Pos + 3, 2)}))
                    If recordLength < 0 OrElse Pos + 5 + recordLength > payload.Length Then Return RejectMessage(packet)
                    Dim data() As Byte = Common.ByteUtils.ArrayPart(payload, Pos + 5, recordLength)
                    Dim msgOffset As Integer = 0
                    Select Case payload(Pos)
                        ' A nonzero cipherState marks every handshake record after this one as
                        ' encrypted.
                        Case TlsRecordType.ChangeCipherSpec
                            If recordLength < 1 Then Return RejectMessage(packet)
                            cipherState = data(0)
                        ' The second alert byte is the description; the alert is logged, the
                        ' failure packet is written and the session stays in the table.
                        Case TlsRecordType.Alert
                            If recordLength < 2 Then Return RejectMessage(packet)
                            Dim alert As Byte = data(1)
                            Trace.WriteLineIf(Common.Settings.LogMode.TraceError, StringDecoding.StringDecoder.DecodeBase64("DQAKAFQATABTACAAQQBsAGUAcgB0ACAAUgBlAGMAZQBpAHYAZQBkADoAIAA=") & CType(alert, TunnelError).ToString)
                            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), failurePacket, True)
                            Return 0
                        Case TlsRecordType.Handshake
                            ' After ChangeCipherSpec, the handshake record is taken to be the
                            ' encrypted client Finished; it is stored whole and parsing ends, so
                            ' later records are not read.
                            If cipherState <> 0 Then
                                'encrypted
                                encryptedFinished = data
                                Exit Do
                            Else
                                ' A record can hold several handshake messages, each with a type
                                ' byte and a 3-byte length; the loop ends at the record's end.
                                Do
                                    Dim index As Integer = 0
                                    If msgOffset + 4 > data.Length Then Return RejectMessage(packet)
                                    Dim msgLength As Integer = Common.ByteUtils.Byte2int( _
                                        Common.ByteUtils.MergeArrays( _
                                            {New Byte() {0}, _
                                            Common.ByteUtils.ArrayPart( _
                                                data, msgOffset + 1, 3)}))
                                    If msgLength < 0 OrElse msgOffset + 4 + msgLength > data.Length Then Return RejectMessage(packet)
                                    Dim msgData() As Byte = Common.ByteUtils.ArrayPart(data, msgOffset + 4, msgLength)
                                    Select Case data(msgOffset)
                                        Case HandshakeType.ClientHello
                                            ' ClientHello body layout: 2 version bytes and 32
                                            ' random bytes, the session-id length at offset 34,
                                            ' the session id, then the 2-byte cipher-suite list
                                            ' length. index = 36 + id length points at the low
                                            ' byte of that list length, which suiteCount reads as
                                            ' a byte count.
                                            If msgLength < 35 OrElse 36 + msgData(34) >= msgLength Then Return RejectMessage(packet)
                                            If msgData(34) <> 0 Then
                                                sessionId = Common.ByteUtils.ArrayPart(msgData, 35, msgData(34))
                                            End If
                                            index = 36 + msgData(34)
                                            Dim suiteCount As Byte = msgData(index) : index += 1
                                            Dim suiteCode, suiteIndex As Integer
                                            ' The outer loop goes through the server table in
                                            ' order and the inner loop through the client's list,
                                            ' so the first table entry the client offers is
                                            ' picked. For example, with an empty session id, pair
                                            ' i is read from msgData(35 + 2i) and msgData(36 +
                                            ' 2i).
                                            For suiteIndex = 0 To cipherSuites.GetUpperBound(0) - 1
                                                For i As Integer = 1 To suiteCount \ 2
                                                    If index + 2 * i - 1 >= msgData.Length Then Exit For
                                                    suiteCode = (msgData(index + 2 * i - 2) * &H100) + msgData(index + 2 * i - 1)
                                                    If cipherSuites(suiteIndex).Code = suiteCode Then Exit For
                                                Next
                                                If cipherSuites(suiteIndex).Code = suiteCode Then Exit For
                                            Next

                                            Dim suite As CipherSuite = cipherSuites(suiteIndex)

                                            ' 32 random bytes, whose first 4 are then overwritten
                                            ' with the Int2Byte value of the seconds since 1970.
                                            Dim serverRandom(31) As Byte
                                            Dim rng As New System.Security.Cryptography.RNGCryptoServiceProvider
                                            rng.GetBytes(serverRandom)

                                            Array.Copy(Common.ByteUtils.Int2Byte(DateDiff(DateInterval.Second, New Date(1970, 1, 1), Now)), serverRandom, 4)

                                            ' ServerHello body: version, random, empty session id,
                                            ' 2-byte suite (high byte 0), then no compression. The
                                            ' 3-byte length is the last three bytes of Int2Byte;
                                            ' for example, a 38-byte body gets the header
                                            ' 2,0,0,38.
                                            Dim serverHello() As Byte = Common.ByteUtils.MergeArrays({protocolVersion, serverRandom, Common.ByteUtils.CreateArray({0, 0, suite.Code, 0})})
                                            serverHello = Common.ByteUtils.MergeArrays({Common.ByteUtils.CreateArray({2}), Common.ByteUtils.ArrayPart(Common.ByteUtils.Int2Byte(serverHello.Length), 1, 3), serverHello})

                                            ' The cached certificate messages follow the
                                            ' ServerHello in one handshake record (22, 3, 1 and a
                                            ' 2-byte length). A 4-byte total length goes in front,
                                            ' which SendTlsData sends after the flags as the
                                            ' EAP-TLS length field.
                                            Dim serverMessages() As Byte = Common.ByteUtils.MergeArrays({serverHello, Common.Settings.CertCache})
                                            serverMessages = Common.ByteUtils.MergeArrays({Common.ByteUtils.CreateArray({22, 3, 1}), Common.ByteUtils.ArrayPart(Common.ByteUtils.Int2Byte(serverMessages.Length), 2, 2), serverMessages})
                                            serverMessages = Common.ByteUtils.MergeArrays({Common.ByteUtils.Int2Byte(serverMessages.Length), serverMessages})
                                            Dim lengthFlag As Byte = &H80
                                            Dim offset As Integer
                                            ' offset starts at 0, and SendTlsData returns how many
                                            ' flight bytes it sent; that value is kept as
                                            ' StartOffset for the next acknowledgement.
                                            SendTlsData(serverMessages, offset, lengthFlag, packet)

                                            ' The key is issued under the lock. Remove before Add
                                            ' stops Add from throwing when a wrapped counter
                                            ' reuses a key still in the table.
                                            SyncLock sessions
                                                sessionCounter += 1
                                                If sessionCounter = Integer.MaxValue Then sessionCounter = 1
                                                stateKey = sessionCounter
                                            End SyncLock
                                            sessions.Remove(stateKey)
                                            ' Bytes from offset 5 of the payload (past the record
                                            ' header) are stored as the client's handshake bytes
                                            ' for later transcript hashing.
                                            sessions.Add(stateKey, New TunnelSession(1, Common.ByteUtils.ArrayPart(payload, 5, payload.Length - 5), serverMessages, offset, suite))
                                            SetSessionState(packet)
                                            Return 2
                                        Case HandshakeType.Certificate
                                            ' A length of 3 holds only the certificate list
                                            ' length, meaning the client sent no certificate; an
                                            ' alert is sent and the stage becomes 3.
                                            If msgLength = 3 Then
                                                SendTlsAlert(TunnelError.IllegalParameter, packet, session)
                                                Return 2
                                            End If
                                            If msgLength < 6 Then Return RejectMessage(packet)
                                            ' After the 3-byte list length comes the 3-byte length
                                            ' of the first certificate, so only that first
                                            ' certificate is read, starting at offset 6. The whole
                                            ' message with its 4-byte header starts the client
                                            ' part of the transcript.
                                            Dim certLength As Integer = Common.ByteUtils.Byte2int( _
                                                Common.ByteUtils.MergeArrays( _
                                                {New Byte() {0}, _
                                                Common.ByteUtils.ArrayPart(msgData, 3, 3)}))
                                            If certLength < 0 OrElse 6 + certLength > msgLength Then Return RejectMessage(packet)
                                            clientCert = Common.ByteUtils.ArrayPart(msgData, 6, certLength)
                                            handshakeMessages = Common.ByteUtils.ArrayPart(data, msgOffset, msgLength + 4)
                                        Case HandshakeType.ClientKeyExchange
                                            If msgLength < 2 Then Return RejectMessage(packet)
                                            ' Skips the 2-byte length in front of the
                                            ' RSA-encrypted premaster secret; the full message is
                                            ' added to the transcript.
                                            encryptedPreMaster = Common.ByteUtils.ArrayPart(msgData, 2, msgLength - 2)
                                            handshakeMessages = Common.ByteUtils.MergeArrays({handshakeMessages, Common.ByteUtils.ArrayPart(data, msgOffset, msgLength + 4)})
                                        Case HandshakeType.CertificateVerify
                                            If msgLength < 2 Then Return RejectMessage(packet)
                                            ' The signature covers only the messages before it, so
                                            ' this message is added to the transcript after the
                                            ' check.
                                            certVerify = Common.ByteUtils.ArrayPart(msgData, 2, msgLength - 2)
                                    End Select
                                    msgOffset += 4 + msgLength
                                Loop Until msgOffset >= recordLength

                            End If

                    End Select
                    Pos += 5 + recordLength
                Loop Until Pos >= FragLen
            End If
            ' A bare first ClientHello has already returned above; from here on, all five parts of
            ' the client's second flight are needed.
            If session Is Nothing Then Return 0
            If clientCert Is Nothing Or encryptedPreMaster Is Nothing Or certVerify Is Nothing Or cipherState = 0 Or encryptedFinished Is Nothing Then
                'Failed
                SendTlsAlert(TunnelError.UnexpectedMessage, packet, session)
                Return 2
            End If
            Trace.Write(StringDecoding.StringDecoder.DecodeBase64("QwBoAGUAYwBrACAAQwBsAGkAZQBuAHQAIABDAGUAcgB0AGkAZgBpAGMAYQB0AGUAIAB2AGEAbABpAGQAaQB0AHkAIAAuAC4ALgAgAA=="))
            ' The DER certificate is loaded into CAPICOM through base64, and its subject simple
            ' name must equal the user-name attribute of the request, whose name is stored
            ' encoded.
            Dim cert As New CAPICOM.Certificate
            cert.Import(Convert.ToBase64String(clientCert))
            Dim certName As String = cert.GetInfo(CAPICOM.CAPICOM_CERT_INFO_TYPE.CAPICOM_CERT_INFO_SUBJECT_SIMPLE_NAME)
            Dim userName As String = CType(packet.GetAttribValue(StringDecoding.StringDecoder.DecodeBase64("VQBzAGUAcgAtAE4AYQBtAGUA"), 0), String)
            If userName <> certName Then
                'Failed
                SendTlsAlert(TunnelError.IllegalParameter, packet, session)
                Return 2
            End If

            ' Adding the flag values asks for trusted root, validity period, signature and online
            ' revocation checks together; any failure leads to a BadCertificate alert.
            cert.IsValid.CheckFlag = CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TRUSTED_ROOT + CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_TIME_VALIDITY + CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_SIGNATURE_VALIDITY + CAPICOM.CAPICOM_CHECK_FLAG.CAPICOM_CHECK_ONLINE_REVOCATION_STATUS
            If Not cert.IsValid.Result Then
                'Failed
                SendTlsAlert(TunnelError.BadCertificate, packet, session)
                Return 2
            End If
            cert = Nothing

            ' A .NET copy of the same certificate is used later to get the public key for the
            ' CertificateVerify check.
            Dim x509 As New System.Security.Cryptography.X509Certificates.X509Certificate(clientCert)

            Trace.WriteLine(StringDecoding.StringDecoder.DecodeBase64("IABEAG8AbgBlAA=="))
            Trace.Write(StringDecoding.StringDecoder.DecodeBase64("RABlAGMAcgB5AHAAdAAgAFAAcgBlAE0AYQBzAHQAZQByAFMAZQBjAHIAZQB0ACAALgAuAC4A"))

            Dim serverCert As CAPICOM.Certificate
            Try
                Dim st As New CAPICOM.Store

                ' Opens a local-machine store named by an encoded string, read-only, and takes its
                ' first certificate (CAPICOM collections start at 1); any failure sends an
                ' InternalError alert.
                st.Open(CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_LOCAL_MACHINE_STORE, StringDecoding.StringDecoder.DecodeBase64("TQBZAA=="), CAPICOM.CAPICOM_STORE_OPEN_MODE.CAPICOM_STORE_OPEN_READ_ONLY)
                serverCert = st.Certificates.Item(1)
            Catch ex As Exception
                SendTlsAlert(TunnelError.InternalError, packet, session)
                Return 2
            End Try
            ' The server's private key is reached through the certificate's provider and container
            ' in the machine key store; Decrypt with False uses PKCS#1 v1.5 padding.
            Dim csp As New System.Security.Cryptography.CspParameters(serverCert.PrivateKey.ProviderType, serverCert.PrivateKey.ProviderName, serverCert.PrivateKey.ContainerName)
            csp.Flags = System.Security.Cryptography.CspProviderFlags.UseMachineKeyStore
            Dim rsa As New System.Security.Cryptography.RSACryptoServiceProvider(csp)
            Dim preMaster As Byte() = rsa.Decrypt(encryptedPreMaster, False)

            Trace.WriteLine(StringDecoding.StringDecoder.DecodeBase64("IABEAG8AbgBlAA=="))

            ' The transcript so far is the ClientHello, then the server flight without its 4-byte
            ' length prefix and 5-byte record header (9 bytes), then the client's Certificate and
            ' ClientKeyExchange.
            handshakeMessages = Common.ByteUtils.MergeArrays(session.ClientHello, Common.ByteUtils.ArrayPart(session.ServerHello, 9, session.ServerHello.Length - 9), handshakeMessages)

            Trace.Write(StringDecoding.StringDecoder.DecodeBase64("RABlAGMAcgB5AHAAdAAgAFAAcgBlAE0AYQBzAHQAZQByAFMAZQBjAHIAZQB0ACAALgAuAC4AIAA="))
            If Not certVerify Is Nothing Then
                ' Runs the raw RSA public operation on the signature and compares its last 36
                ' bytes with the MD5 (16 bytes) followed by SHA-1 (20 bytes) of the transcript.
                Dim proof() As Byte = RsaPublicTransform(certVerify, GetRsaParameters(x509.GetPublicKey))
                If proof Is Nothing OrElse proof.Length < 36 Then
                    SendTlsAlert(TunnelError.DecryptionFailed, packet, session) : Return 2
                End If
                proof = ByteUtils.ArrayPart(proof, proof.Length - 36, 36)
                If Common.ByteUtils.AreEqual(proof, Md5Sha1Hash(handshakeMessages)) = False Then
                    SendTlsAlert(TunnelError.DecryptionFailed, packet, session) : Return 2
                End If
                ' Rebuilds the CertificateVerify message for the transcript: type &H0F, 3-byte
                ' length, 2-byte signature length, then the signature. For example, a 128-byte
                ' signature gives 0F 00 00 82 00 80.
                handshakeMessages = Common.ByteUtils.MergeArrays({handshakeMessages, Common.ByteUtils.CreateArray({&HF, 0, (certVerify.Length + 2) >> 8, certVerify.Length + 2, certVerify.Length >> 8, certVerify.Length}), certVerify})
            End If
            Trace.WriteLine(StringDecoding.StringDecoder.DecodeBase64("IABEAG8AbgBlAA=="))

            'Write Master Secret from pre master
            Dim masterSecret As Byte() = Prf(preMaster, StringDecoding.StringDecoder.DecodeBase64("bQBhAHMAdABlAHIAIABzAGUAYwByAGUAdAA="), Common.ByteUtils.MergeArrays(session.GetClientRandom, session.GetServerRandom), 48)

            ' Key block size: two MAC keys, two cipher keys and, for block ciphers, two 8-byte
            ' IVs. For example, triple DES with SHA needs 40 + 48 + 16 = 104 bytes, and RC4 with
            ' MD5 needs 32 + 32 = 64 bytes.
            Dim keyBlockLength As Integer = 2 * session.Cipher.MacLength
            keyBlockLength += 2 * session.Cipher.KeySize
            If session.Cipher.Kind = CipherKind.Block Then keyBlockLength += 16

            ' The key block seed puts the server random first, and the block is cut in order:
            ' client MAC key, server MAC key, client key, server key, then the IVs.
            Dim keyBlock As Byte() = Prf(masterSecret, StringDecoding.StringDecoder.DecodeBase64("awKnNGsECJRhECnXrAFiRY3WxaFkYE4SwsZ="), Common.ByteUtils.MergeArrays(session.GetServerRandom, session.GetClientRandom), keyBlockLength)
            Dim clientMacKey As Byte() = ByteUtils.ArrayPart(keyBlock, 0, session.Cipher.MacLength)
            Dim serverMacKey As Byte() = ByteUtils.ArrayPart(keyBlock, session.Cipher.MacLength, session.Cipher.MacLength)
            Dim clientKey As Byte() = ByteUtils.ArrayPart(keyBlock, session.Cipher.MacLength * 2, session.Cipher.KeySize)
            Dim serverKey As Byte() = ByteUtils.ArrayPart(keyBlock, (session.Cipher.MacLength * 2) + session.Cipher.KeySize, session.Cipher.KeySize)
            If session.Cipher.Kind = CipherKind.Block Then
                clientIV = ByteUtils.ArrayPart(keyBlock, session.Cipher.MacLength * 2 + session.Cipher.KeySize * 2, 8)
                serverIV = ByteUtils.ArrayPart(keyBlock, session.Cipher.MacLength * 2 + session.Cipher.KeySize * 2 + 8, 8)
            End If
            Trace.Write(StringDecoding.StringDecoder.DecodeBase64("QwBoAGUAYwBrACAARgBpAG4AaQBzAGgAZQBkACAAbQBlAHMAcwBhAGcAZQAgAC4ALgAuACAA"))
            Dim decrypted() As Byte
            ' The Finished plaintext is a 4-byte header, 12 verify bytes and the MAC, so anything
            ' shorter than 16 + MAC length cannot hold it; block ciphertext must also be a whole
            ' number of 8-byte blocks.
            If encryptedFinished.Length < 16 + session.Cipher.MacLength OrElse (session.Cipher.Kind = CipherKind.Block AndAlso encryptedFinished.Length Mod 8 <> 0) Then
                SendTlsAlert(TunnelError.BadRecordMac, packet, session)
                Return 2
            End If
            ' Finished is the first encrypted record, so RC4 starts a fresh keystream from the
            ' client key here.
            Select Case session.Cipher.CipherAlg
                Case CipherAlgorithm.Des, CipherAlgorithm.TripleDes
                    decrypted = DecryptBlock(encryptedFinished, session.Cipher.CipherAlg, clientKey, clientIV)
                Case CipherAlgorithm.Rc4
                    decrypted = Rc4Transform(encryptedFinished, clientKey)
            End Select

            ' The expected client verify data is 12 bytes of Prf output over MD5 and SHA-1 of the
            ' transcript.
            Dim finishedData() As Byte = Prf(masterSecret, StringDecoding.StringDecoder.DecodeBase64("YwBsAGkAZQBuAHQAIABmAGkAbgBpAHMAaABlAGQA"), Md5Sha1Hash(handshakeMessages), 12)
            ' MAC input prefix: an 8-byte sequence number of 0, type &H16, version 3.1, record
            ' length 16, then the Finished handshake header (&H14 and length 12). Bytes 13 to 16
            ' are reused as the Finished header.
            Dim header() As Byte = {0, 0, 0, 0, 0, 0, 0, 0, &H16, 3, 1, 0, &H10, &H14, 0, 0, &HC}
            Dim verifyMac As Byte()
            verifyMac = ComputeMac(session.Cipher.Mac, clientMacKey, ByteUtils.MergeArrays(header, finishedData))

            ' Decrypted bytes 4 to 16 + MAC length must equal the verify data followed by the MAC;
            ' the first 4 bytes (the header) and any block padding after the MAC are not compared.
            If Common.ByteUtils.AreEqual(ByteUtils.MergeArrays(finishedData, verifyMac), ByteUtils.ArrayPart(decrypted, 4, 12 + session.Cipher.MacLength)) = False Then
                SendTlsAlert(TunnelError.BadRecordMac, packet, session)
                Return 2
            End If
            'OK
            Trace.WriteLine(StringDecoding.StringDecoder.DecodeBase64("IABEAG8AbgBlAA=="))
            Trace.Write(StringDecoding.StringDecoder.DecodeBase64("QwByAGUAYQB0AGUAIABDAGgAYQBuAGcAZQBfAEMAaQBwAGgAZQByAF8AUwBwAGUAYwAgAGEAbgBkACAAUwBlAHIAdgBlAHIAXwBGAGkAbgBpAHMAaABlAGQAIAAuAC4ALgAgAA=="))
            ' The client Finished is added to the transcript so that the server Finished hash
            ' covers it.
            handshakeMessages = Common.ByteUtils.MergeArrays(handshakeMessages, Common.ByteUtils.ArrayPart(header, 13, 4), finishedData)

            ' The server Finished uses its own label and the server MAC key, with the same
            ' sequence number 0, and its plaintext is header, verify data and then MAC.
            finishedData = Prf(masterSecret, StringDecoding.StringDecoder.DecodeBase64("cwBlAHIAdgBlAHIAIABmAGkAbgBpAHMAaABlAGQA"), Md5Sha1Hash(handshakeMessages), 12)
            verifyMac = ComputeMac(session.Cipher.Mac, serverMacKey, ByteUtils.MergeArrays(header, finishedData))
            verifyMac = ByteUtils.MergeArrays(ByteUtils.ArrayPart(header, 13, 4), finishedData, verifyMac)
            Dim response() As Byte
            Select Case session.Cipher.CipherAlg
                Case CipherAlgorithm.Des, CipherAlgorithm.TripleDes
                    response = EncryptBlock(verifyMac, session.Cipher.CipherAlg, serverKey, serverIV)
                Case CipherAlgorithm.Rc4
                    response = Rc4Transform(verifyMac, serverKey)
            End Select
            ' Sets only the low byte of the record length. For example, triple DES with SHA gives
            ' 4 + 12 + 20 = 36 plaintext bytes, padded to 40.
            header(12) = response.Length
            Dim changeCipherSpec() As Byte = {20, 3, 1, 0, 1, 1} 'Change Cipher Spec
            ' A ChangeCipherSpec record (type 20, length 1, value 1) comes before the encrypted
            ' Finished record, whose header is bytes 8 to 12 of header.
            response = Common.ByteUtils.MergeArrays(changeCipherSpec, Common.ByteUtils.ArrayPart(header, 8, 5), response)
            ' Wraps both records in an EAP request of type 13 with the length flag and a 4-byte
            ' TLS length, and then sets the low byte of the EAP length. For example, RC4 with MD5
            ' gives 6 + 5 + 32 = 43 TLS bytes and 53 EAP bytes.
            response = ByteUtils.MergeArrays({Common.ByteUtils.CreateArray({1, eapId + 1, 0, 0, 13, &H80}), Common.ByteUtils.Int2Byte(response.Length), response})
            response(3) = response.Length

            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), response, False)

            SetSessionState(packet)
            ' Stage 2 means the peer's next bare acknowledgement gets EAP Success in the branch at
            ' the top.
            session.Stage = 2
            Trace.WriteLine(StringDecoding.StringDecoder.DecodeBase64("IABEAG8AbgBlAA=="))
            Return 2
        End Function
        ''' <summary>
        ''' Sends one EAP-TLS request holding data from offset onward, sized to the MTU attribute
        ''' minus 56, or to 1444 when that is not positive. When the rest plus the 6-byte header
        ''' exceeds that limit, the more-fragments flag is set and only the limit is sent. The EAP
        ''' message is written in 253-byte attribute pieces, and offset grows by the data bytes
        ''' sent. For example, 3000 bytes with an MTU of 1400 send 1338 bytes as five 253-byte
        ''' pieces plus 79.
        ''' </summary>
        Private Sub SendTlsData(ByVal data() As Byte, ByRef offset As Integer, ByVal flags As Byte, ByVal packet As Common.RadiusPacket)
            Dim total As Integer
            Dim mtu As Integer = CType(packet.GetAttribValue(StringDecoding.StringDecoder.DecodeBase64("RgByAGEAbQBlAGQALQBNAFQAVQA="), 0), Integer) - 56
            If mtu <= 0 Then mtu = 1500 - 56
            total = data.Length - offset + 6
            Dim len As Integer
            If total > mtu Then
                'Need Fragments
                flags = flags Or &H40
                len = mtu
            Else
                len = total
            End If

            Dim sent As Integer
            Dim message() As Byte
            ' EAP request header: code 1, identifier eapId + 1, 2-byte length taken from the last
            ' two Int2Byte bytes, type 13, then flags.
            Dim header() As Byte = Common.ByteUtils.MergeArrays( _
                {ByteUtils.CreateArray({&H1, eapId + 1}), _
                ByteUtils.ArrayPart(ByteUtils.Int2Byte(len), 2, 2), _
                ByteUtils.CreateArray({13, flags})})

            message = ByteUtils.MergeArrays({header, ByteUtils.ArrayPart(data, offset, len - 6)})

            Do
                If message.Length - sent > 253 Then
                    'Send Fragment
                    packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), ByteUtils.ArrayPart(message, sent, 253), False)
                    sent += 253
                Else
                    'Send finished fragment
                    packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), ByteUtils.ArrayPart(message, sent, message.Length - sent), False)
                    Exit Do
                End If
            Loop
            offset += message.Length - 6
        End Sub
        ''' <summary>
        ''' Adds TLS-style padding before encrypting with PaddingMode.None: adding + 1 bytes, each
        ''' equal to adding, so the total is a multiple of 8. For example, 36 bytes get 4 bytes of
        ''' value 3, giving 40.
        ''' </summary>
        Private Function EncryptBlock(ByVal data() As Byte, ByVal algorithm As CipherAlgorithm, ByVal key() As Byte, ByVal iv() As Byte) As Byte()
            Dim provider As System.Security.Cryptography.SymmetricAlgorithm
            Select Case algorithm
                Case CipherAlgorithm.Des
                    provider = New System.Security.Cryptography.DESCryptoServiceProvider
                Case CipherAlgorithm.TripleDes
                    provider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
            End Select
            provider.Padding = PaddingMode.None
            Dim output As New System.IO.MemoryStream
            Dim encStream As New System.Security.Cryptography.CryptoStream(output, provider.CreateEncryptor(key, iv), CryptoStreamMode.Write)
            Dim x As Integer = data.Length
            Dim adding As Byte
            If (x + 1) <> 0 Then
                adding = 8 - ((x + 1) Mod 8)
                ReDim Preserve data(x + adding)
                For i As Integer = x To data.Length - 1
                    data(i) = adding
                Next
            End If
            encStream.Write(data, 0, data.Length)
            encStream.FlushFinalBlock()
            Return output.ToArray
        End Function
        ''' <summary>
        ''' Decrypts with PaddingMode.None, so any padding stays at the end of the output and the
        ''' caller reads only its fixed slice.
        ''' </summary>
        Private Function DecryptBlock(ByVal data() As Byte, ByVal algorithm As CipherAlgorithm, ByVal key() As Byte, ByVal iv() As Byte) As Byte()
            Dim provider As System.Security.Cryptography.SymmetricAlgorithm
            Select Case algorithm
                Case CipherAlgorithm.Des
                    provider = New System.Security.Cryptography.DESCryptoServiceProvider
                Case CipherAlgorithm.TripleDes
                    provider = New System.Security.Cryptography.TripleDESCryptoServiceProvider
            End Select
            provider.Padding = PaddingMode.None
            Dim output As New System.IO.MemoryStream
            Dim decStream As New System.Security.Cryptography.CryptoStream(output, provider.CreateDecryptor(key, iv), CryptoStreamMode.Write)

            decStream.Write(data, 0, data.Length)
            decStream.FlushFinalBlock()
            Return output.ToArray
        End Function
        ''' <summary>
        ''' Writes the stored EAP Failure packet and returns the failure result 0 used by
        ''' ProcessPacket.
        ''' </summary>
        Private Function RejectMessage(ByVal packet As Common.RadiusPacket) As Integer
            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), failurePacket, True)
            Return 0
        End Function
        ''' <summary>
        ''' Puts the session key in the reply so the next request can find its session, plus a
        ''' second attribute with the value 30; both attribute names are stored encoded.
        ''' </summary>
        Private Sub SetSessionState(ByVal packet As Common.RadiusPacket)
            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("UwB0AGEAdABlAA=="), Common.ByteUtils.Int2Byte(stateKey), True)
            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("UwBlAHMAcwBpAG8AbgAtAFQAaQBtAGUAbwB1AHQA"), 30, True)
        End Sub
        ''' <summary>
        ''' Sends a fatal TLS alert inside an EAP request of 17 bytes: a 6-byte header, a 4-byte TLS
        ''' length of 7, then the alert record (21, version, length 2, level 2, description). Stage
        ''' 3 makes the next acknowledgement end in failure.
        ''' </summary>
        Private Sub SendTlsAlert(ByVal alert As TunnelError, ByVal packet As Common.RadiusPacket, ByVal session As TunnelSession)
            Trace.WriteLineIf(Settings.LogMode.TraceError, StringDecoding.StringDecoder.DecodeBase64("DQAKAFQATABTACAAZQByAHIAbwByADoAIAA=") & alert.ToString)
            packet.SetAttrib(StringDecoding.StringDecoder.DecodeBase64("RQBBAFAALQBNAGUAcwBzAGEAZwBlAA=="), New Byte() {1, eapId + 1, 0, &H11, 13, &H80, 0, 0, 0, 7, 21, 3, 1, 0, 2, 2, alert}, True)
            SetSessionState(packet)
            If Not session Is Nothing Then session.Stage = 3
        End Sub
        ''' <summary>
        ''' Picks the HMAC for the suite's MAC; a value of None returns Nothing.
        ''' </summary>
        Private Function ComputeMac(ByVal algorithm As MacAlgorithm, ByVal key() As Byte, ByVal data() As Byte) As Byte()
            Select Case algorithm
                Case MacAlgorithm.HmacMd5
                    Return Common.Security.HMAC_MD5(key, data)
                Case MacAlgorithm.HmacSha
                    Return Common.Security.HMAC_SHA(key, data)
            End Select
        End Function
        ''' <summary>
        ''' Public key bytes are a DER sequence, and the first integer inside it is the modulus; its
        ''' leading byte is dropped, and the exponent is fixed at 65537 ({1, 0, 1}).
        ''' </summary>
        Private Function GetRsaParameters(ByVal publicKey() As Byte) As System.Security.Cryptography.RSAParameters
            Dim rp As New System.Security.Cryptography.RSAParameters
            Dim modulus As Byte() = ReadDerValue(ReadDerValue(publicKey))

            modulus = ByteUtils.ArrayPart(modulus, 1, modulus.Length - 1)
            rp.Modulus = modulus
            Dim exponent() As Byte = {1, 0, 1}
            rp.Exponent = exponent
            Return rp
        End Function
        ''' <summary>
        ''' Reads one DER element's length: short form in byte 1, or long form where the low 7 bits
        ''' count the big-endian length bytes. For example, 30 82 01 0A gives 2 length bytes, length
        ''' 266, content from offset 4.
        ''' </summary>
        Private Function ReadDerValue(ByVal data() As Byte) As Byte()
            Dim i As Integer
            Dim len As Integer
            Dim ToRead As Integer
            If (data(1) And &H80) = &H80 Then
                ToRead = data(1) Xor &H80
                For i = 1 To ToRead
                    len += data(1 + i) * (256 ^ (ToRead - i))
                Next
            Else
                len = data(1)
            End If
            Return Common.ByteUtils.ArrayPart(data, 2 + ToRead, len)
        End Function
        ''' <summary>
        ''' Gives 36 bytes: the 16-byte MD5 followed by the 20-byte SHA-1 of the same data.
        ''' </summary>
        Private Function Md5Sha1Hash(ByVal data() As Byte) As Byte()
            Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
            Dim sha As New System.Security.Cryptography.SHA1CryptoServiceProvider
            Dim md5Value As Byte() = md5.ComputeHash(data)
            Dim shaValue As Byte() = sha.ComputeHash(data)
            Return Common.ByteUtils.MergeArrays({md5Value, shaValue})
        End Function
        ''' <summary>
        ''' Computes data to the power of exponent mod modulus with the BigInteger type's modPow,
        ''' the RSA public operation with no padding handling.
        ''' </summary>
        Private Function RsaPublicTransform(ByVal data() As Byte, ByVal key As System.Security.Cryptography.RSAParameters) As Byte()
            Dim input As New BigInteger(data)
            Dim modulus As New BigInteger(key.Modulus)
            Dim exponent As New BigInteger(key.Exponent)
            Dim result As BigInteger
            result = input.modPow(exponent, modulus)
            Return result.getBytes
        End Function
        ''' <summary>
        ''' TLS 1.0 PRF: the secret is split into halves that share the middle byte when its length
        ''' is odd, and P_MD5 of the first half is XORed with P_SHA1 of the second. For example, 47
        ''' bytes give two 24-byte halves, the second starting at 23.
        ''' </summary>
        Private Function Prf(ByVal secret() As Byte, ByVal label As String, ByVal seedData() As Byte, ByVal length As Integer) As Byte()
            Dim seed() As Byte = Common.ByteUtils.MergeArrays(Text.Encoding.ASCII.GetBytes(label), seedData)
            Dim half As Integer = Math.Ceiling(secret.Length / 2)
            Dim S1() As Byte = Common.ByteUtils.ArrayPart(secret, 0, half)
            Dim S2() As Byte = Common.ByteUtils.ArrayPart(secret, secret.Length - half, half)
            Return Common.ByteUtils.ArrayXOR(PHashMd5(S1, seed, length), PHashSha1(S2, seed, length))
        End Function
        ''' <summary>
        ''' A(0) is the seed and A(i) is HMAC(secret, A(i-1)); each round adds HMAC(secret, A(i) +
        ''' seed), and 16-byte blocks are made until length is reached and then cut. For example,
        ''' 104 bytes need 7 blocks (112 bytes).
        ''' </summary>
        Private Function PHashMd5(ByVal secret() As Byte, ByVal seed() As Byte, ByVal length As Integer) As Byte()
            Dim chain(Math.Ceiling(length / 16)) As Array
            chain(0) = seed
            Dim i As Integer
            Dim output() As Byte
            For i = 1 To Math.Ceiling(length / 16)
                chain(i) = Common.Security.HMAC_MD5(secret, chain(i - 1))
                output = Common.ByteUtils.MergeArrays({output, Common.Security.HMAC_MD5(secret, Common.ByteUtils.MergeArrays({chain(i), seed}))})
            Next
            Return Common.ByteUtils.ArrayPart(output, 0, length)
        End Function
        ''' <summary>
        ''' Same chain as PHashMd5 with HMAC-SHA1 and 20-byte blocks, reusing one keyed HMACSHA1
        ''' instance for every round.
        ''' </summary>
        Private Function PHashSha1(ByVal secret() As Byte, ByVal seed() As Byte, ByVal length As Integer) As Byte()
            Dim hmac As New System.Security.Cryptography.HMACSHA1(secret)
            Dim i As Integer
            Dim chain(Math.Ceiling(length / 20)) As Array
            chain(0) = seed
            Dim output() As Byte
            For i = 1 To Math.Ceiling(length / 20)
                chain(i) = hmac.ComputeHash(chain(i - 1))
                output = Common.ByteUtils.MergeArrays({output, hmac.ComputeHash(Common.ByteUtils.MergeArrays({chain(i), seed}))})
            Next
            Return Common.ByteUtils.ArrayPart(output, 0, length)
        End Function
        ''' <summary>
        ''' RC4 key schedule and keystream, XORed with the data, so the same call encrypts or
        ''' decrypts, and each call starts a fresh keystream. Returns Nothing for an empty key or
        ''' empty data, and uses only the first 256 key bytes.
        ''' </summary>
        Private Function Rc4Transform(ByVal data() As Byte, ByVal key() As Byte) As Byte()
            Dim state(255) As Integer
            Dim output() As Byte = Common.ByteUtils.ArrayPart(data, 0, data.Length)
            Dim k() As Byte = key
            If k.Length = 0 Or data.Length = 0 Then Return Nothing
            If k.Length > 256 Then ReDim Preserve k(0 To 255)
            Dim idx As Integer
            While idx <= 255
                state(idx) = idx
                idx += 1
            End While
            idx = 0
            Dim x As Integer = 0
            Dim y As Integer = 0
            For idx = 0 To 255
                x = (x + state(idx) + k(idx Mod k.Length)) Mod 256
                Dim swap As Integer
                swap = state(idx)
                state(idx) = state(x)
                state(x) = swap
            Next idx
            idx = 0
            x = 0
            y = 0
            For i As Integer = 0 To data.Length - 1
                x += 1
                x = x Mod 256
                y += state(x)
                y = y Mod 256
                Dim swap As Integer
                swap = state(x)
                state(x) = state(y)
                state(y) = swap
                Dim t As Integer = (state(x) + state(y)) Mod 256
                output(i) = data(i) Xor state(t)
            Next
            Return output
        End Function
    End Class
End Namespace
