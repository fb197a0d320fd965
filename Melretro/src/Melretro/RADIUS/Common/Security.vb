Imports System.Security.Cryptography

Namespace Melretro.RADIUS.Common

''' <summary>
''' Password checks and the cryptography they share.
''' </summary>
Public Class Security

    ''' <summary>
    ''' Set by AuthListener when it starts.
    ''' </summary>
    Public Shared Signal As Byte()

    ''' <summary>
    ''' EAP conversations waiting for their next round, by State.
    ''' </summary>
    Private Shared Sessions As New Hashtable

    Private Class EapSession
        Public Challenge As Byte()
        Public NTResponse As Byte()
    End Class

    ''' <summary>
    ''' Checks the request's credentials against the login's password with each method the settings
    ''' allow. Returns 1 accept, 0 reject, 2 challenge.
    ''' </summary>
    Public Function CheckPassword(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String, ByVal EAPType As EAPTypes) As Integer
        If Packet.GetAttribValue("EAP-Message", 0) IsNot Nothing Then Return CheckEAP(Packet, Login, Password, EAPType)
        If Packet.GetAttribValue("User-Password", 0) IsNot Nothing Then
            If Not Settings.AllowPAP Then Return 0
            Return If(DecryptPass(Packet.GetAttribValue("User-Password", 0), Packet.Secret, Packet.PacketAuth) = Password, 1, 0)
        End If
        If Packet.GetAttribValue("CHAP-Password", 0) IsNot Nothing Then
            If Not Settings.AllowCHAP Then Return 0
            Return CheckCHAP(Packet, Password)
        End If
        If Packet.GetAttribValue("MS-CHAP2-Response", 0) IsNot Nothing Then
            If Not Settings.AllowMSCHAP2 Then Return 0
            Return CheckMSCHAP2(Packet, Login, Password)
        End If
        If Packet.GetAttribValue("MS-CHAP-Response", 0) IsNot Nothing Then
            If Not Settings.AllowMSCHAP Then Return 0
            Return CheckMSCHAP(Packet, Password)
        End If
        If Packet.GetAttribValue("Digest-Response", 0) IsNot Nothing Then
            If Not Settings.AllowDIGEST_DRAFT Then Return 0
            Return CheckDigest(Packet, Login, Password)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' RFC 1994 through RFC 2865: MD5(CHAP Ident + password + challenge), the challenge being
    ''' CHAP-Challenge or else the request authenticator.
    ''' </summary>
    Private Function CheckCHAP(ByVal Packet As RadiusPacket, ByVal Password As String) As Integer
        Dim ChapPassword() As Byte = CType(Packet.GetAttribValue("CHAP-Password", 0), Byte())
        If ChapPassword.Length <> 17 Then Return 0
        Dim Challenge() As Byte = CType(Packet.GetAttribValue("CHAP-Challenge", 0), Byte())
        If Challenge Is Nothing Then Challenge = Packet.PacketAuth
        Dim Expected() As Byte = MD5.Create().ComputeHash(ByteUtils.MergeArrays(New Byte() {ChapPassword(0)}, Text.Encoding.UTF8.GetBytes(Password), Challenge))
        Return If(ByteUtils.AreEqual(Expected, ByteUtils.ArrayPart(ChapPassword, 1, 16)), 1, 0)
    End Function

    ''' <summary>
    ''' MS-CHAP (RFC 2433, attributes of RFC 2548): the NT-Response to MS-CHAP-Challenge.
    ''' </summary>
    Private Function CheckMSCHAP(ByVal Packet As RadiusPacket, ByVal Password As String) As Integer
        Dim Challenge() As Byte = CType(Packet.GetAttribValue("MS-CHAP-Challenge", 0), Byte())
        Dim Response() As Byte = CType(Packet.GetAttribValue("MS-CHAP-Response", 0), Byte())
        If Challenge Is Nothing OrElse Response.Length <> 50 Then Return 0
        Dim PasswordHash() As Byte = MD4(Text.Encoding.Unicode.GetBytes(Password))
        If Not ByteUtils.AreEqual(ChallengeResponse(Challenge, PasswordHash), ByteUtils.ArrayPart(Response, 26, 24)) Then Return 0
        If Settings.Enable_MPPE Then
            ' RFC 2548 2.4.1: LM-Key (zeros: no LAN Manager hash is kept), NT-Key = MD4(NT hash), padding.
            Dim Keys() As Byte = ByteUtils.MergeArrays(New Byte(7) {}, MD4(PasswordHash), New Byte(7) {})
            Packet.SetAttrib("MS-CHAP-MPPE-Keys", EncryptPass(Keys, Packet.Secret, Packet.PacketAuth), True)
            SetEncryptionPolicy(Packet)
        End If
        Return 1
    End Function

    ''' <summary>
    ''' MS-CHAPv2 (RFC 2759): MS-CHAP2-Success carries the authenticator response.
    ''' </summary>
    Private Function CheckMSCHAP2(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String) As Integer
        Dim Challenge() As Byte = CType(Packet.GetAttribValue("MS-CHAP-Challenge", 0), Byte())
        Dim Response() As Byte = CType(Packet.GetAttribValue("MS-CHAP2-Response", 0), Byte())
        If Challenge Is Nothing OrElse Response.Length <> 50 Then Return 0
        Dim NTResponse() As Byte = ByteUtils.ArrayPart(Response, 26, 24)
        Dim Success() As Byte = MSCHAP2(Challenge, ByteUtils.ArrayPart(Response, 2, 16), NTResponse, Login, Password)
        If Success Is Nothing Then Return 0
        Packet.SetAttrib("MS-CHAP2-Success", ByteUtils.MergeArrays(New Byte() {Response(0)}, Success), True)
        If Settings.Enable_MPPE Then SetMppeKeys(Packet, Password, NTResponse)
        Return 1
    End Function

    ''' <summary>
    ''' RFC 2759: checks the NT-Response and returns the authenticator response ("S=" and 40 hex
    ''' digits), or Nothing for a wrong password.
    ''' </summary>
    Private Shared Function MSCHAP2(ByVal AuthChallenge() As Byte, ByVal PeerChallenge() As Byte, ByVal NTResponse() As Byte, ByVal UserName As String, ByVal Password As String) As Byte()
        Dim SHA As SHA1 = SHA1.Create()
        Dim User As String = UserName.Substring(UserName.LastIndexOf("\"c) + 1)
        Dim Challenge() As Byte = ByteUtils.ArrayPart(SHA.ComputeHash(ByteUtils.MergeArrays(PeerChallenge, AuthChallenge, Text.Encoding.ASCII.GetBytes(User))), 0, 8)
        Dim PasswordHash() As Byte = MD4(Text.Encoding.Unicode.GetBytes(Password))
        If Not ByteUtils.AreEqual(ChallengeResponse(Challenge, PasswordHash), NTResponse) Then Return Nothing
        Dim Digest() As Byte = SHA.ComputeHash(ByteUtils.MergeArrays(MD4(PasswordHash), NTResponse, Text.Encoding.ASCII.GetBytes("Magic server to client signing constant")))
        Digest = SHA.ComputeHash(ByteUtils.MergeArrays(Digest, Challenge, Text.Encoding.ASCII.GetBytes("Pad to make it do more than one iteration")))
        Return Text.Encoding.ASCII.GetBytes("S=" & BitConverter.ToString(Digest).Replace("-", ""))
    End Function

    ''' <summary>
    ''' RFC 2759 ChallengeResponse: the challenge DES-encrypted under each 7 bytes of the password
    ''' hash padded to 21.
    ''' </summary>
    Private Shared Function ChallengeResponse(ByVal Challenge() As Byte, ByVal PasswordHash() As Byte) As Byte()
        Dim Keys() As Byte = ByteUtils.MergeArrays(PasswordHash, New Byte(4) {})
        Dim Result As New IO.MemoryStream
        For Part As Integer = 0 To 14 Step 7
            Dim Key(7) As Byte
            For i As Integer = 0 To 7
                ' Bits 7i to 7i+6 of the 56-bit key, moved above the parity bit.
                Dim Window As Integer = (If(i > 0, CInt(Keys(Part + i - 1)), 0) << 8) Or If(i < 7, CInt(Keys(Part + i)), 0)
                Key(i) = CByte(((Window >> (i + 1)) And &H7F) << 1)
            Next
            Dim Des As DES = DES.Create()
            Des.Mode = CipherMode.ECB
            Des.Padding = PaddingMode.None
            Result.Write(Des.CreateEncryptor(Key, New Byte(7) {}).TransformFinalBlock(Challenge, 0, 8), 0, 8)
        Next
        Return Result.ToArray
    End Function

    ''' <summary>
    ''' RFC 3079 keys from the MS-CHAPv2 exchange, sent encrypted as RFC 2548 2.4.2 says.
    ''' </summary>
    Private Shared Sub SetMppeKeys(ByVal Packet As RadiusPacket, ByVal Password As String, ByVal NTResponse() As Byte)
        Dim SHA As SHA1 = SHA1.Create()
        Dim MasterKey() As Byte = ByteUtils.ArrayPart(SHA.ComputeHash(ByteUtils.MergeArrays(MD4(MD4(Text.Encoding.Unicode.GetBytes(Password))), NTResponse, Text.Encoding.ASCII.GetBytes("This is the MPPE Master Key"))), 0, 16)
        Dim Pad2() As Byte = Enumerable.Repeat(CByte(&HF2), 40).ToArray
        Dim SendKey() As Byte = SHA.ComputeHash(ByteUtils.MergeArrays(MasterKey, New Byte(39) {}, Text.Encoding.ASCII.GetBytes("On the client side, this is the receive key; on the server side, it is the send key."), Pad2))
        Dim RecvKey() As Byte = SHA.ComputeHash(ByteUtils.MergeArrays(MasterKey, New Byte(39) {}, Text.Encoding.ASCII.GetBytes("On the client side, this is the send key; on the server side, it is the receive key."), Pad2))
        Packet.SetAttrib("MS-MPPE-Send-Key", EncryptKey(ByteUtils.ArrayPart(SendKey, 0, 16), Packet), True)
        Packet.SetAttrib("MS-MPPE-Recv-Key", EncryptKey(ByteUtils.ArrayPart(RecvKey, 0, 16), Packet), True)
        SetEncryptionPolicy(Packet)
    End Sub

    ''' <summary>
    ''' RFC 2548 2.4.2: a salt with its high bit set, then the key's length and the key hidden as
    ''' User-Password is, under the request authenticator followed by the salt.
    ''' </summary>
    Private Shared Function EncryptKey(ByVal Key() As Byte, ByVal Packet As RadiusPacket) As Byte()
        Dim Salt(1) As Byte
        RandomNumberGenerator.Create().GetBytes(Salt)
        Salt(0) = Salt(0) Or CByte(&H80)
        Return ByteUtils.MergeArrays(Salt, EncryptPass(ByteUtils.MergeArrays(New Byte() {CByte(Key.Length)}, Key), Packet.Secret, ByteUtils.MergeArrays(Packet.PacketAuth, Salt)))
    End Function

    Private Shared Sub SetEncryptionPolicy(ByVal Packet As RadiusPacket)
        Packet.SetAttrib("MS-MPPE-Encryption-Policy", Settings.MPPE_Policy, True)
        Packet.SetAttrib("MS-MPPE-Encryption-Types", If(Settings.MPPE_40, 2, 0) Or If(Settings.MPPE_128, 4, 0), True)
    End Sub

    ''' <summary>
    ''' EAP (RFC 3748) over RADIUS (RFC 3579). An Identity response is answered with the request of
    ''' the login's method; later rounds are checked by the method of the response.
    ''' </summary>
    Private Function CheckEAP(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String, ByVal EAPType As EAPTypes) As Integer
        Dim Eap() As Byte = ByteUtils.MergeArrays(CType(Packet.GetAttribValues("EAP-Message").ToArray(GetType(Byte())), Array()))
        Packet.SetAttrib("Message-Authenticator", New Byte(15) {}, True)
        If Eap.Length < 5 OrElse Eap(0) <> 2 Then Return EapEnd(Packet, 0, False)
        Dim Id As Byte = Eap(1)
        Dim Session As EapSession = Nothing
        Dim State() As Byte = CType(Packet.GetAttribValue("State", 0), Byte())
        If State IsNot Nothing Then
            Session = CType(Sessions(BitConverter.ToString(State)), EapSession)
            Sessions.Remove(BitConverter.ToString(State))
        End If

        Select Case Eap(4)
            Case 1 ' Identity
                Dim Challenge(15) As Byte
                RandomNumberGenerator.Create().GetBytes(Challenge)
                Select Case EAPType
                    Case EAPTypes.MD5_Challenge
                        If Settings.AllowEAP_MD5 Then Return EapChallenge(Packet, Id, ByteUtils.MergeArrays(New Byte() {4, 16}, Challenge), Challenge)
                    Case EAPTypes.MSCHAP_V2
                        If Settings.AllowEAP_MSCHAP_V2 Then Return EapChallenge(Packet, Id, MSCHAPv2Data(1, Id + 1, ByteUtils.MergeArrays(New Byte() {16}, Challenge, Text.Encoding.ASCII.GetBytes("DrariTor"))), Challenge)
                    Case EAPTypes.EAP_TLS
                        ' EAP-TLS Start; the tunnel keeps its own state from here on.
                        If Settings.AllowEAP_TLS Then Return EapChallenge(Packet, Id, New Byte() {13, &H20}, Nothing)
                End Select
            Case EAPTypes.MD5_Challenge ' RFC 3748 5.4: MD5(Identifier + password + challenge)
                If Settings.AllowEAP_MD5 AndAlso Session IsNot Nothing AndAlso Eap.Length >= 22 AndAlso Eap(5) = 16 Then
                    Dim Expected() As Byte = MD5.Create().ComputeHash(ByteUtils.MergeArrays(New Byte() {Id}, Text.Encoding.UTF8.GetBytes(Password), Session.Challenge))
                    Return EapEnd(Packet, Id, ByteUtils.AreEqual(Expected, ByteUtils.ArrayPart(Eap, 6, 16)))
                End If
            Case EAPTypes.EAP_TLS
                If Settings.AllowEAP_TLS Then Return New RadiusEapTunnel.EapTunnelHandler(Id).ProcessPacket(ByteUtils.ArrayPart(Eap, 4, Eap.Length - 4), Packet)
            Case EAPTypes.MSCHAP_V2
                If Settings.AllowEAP_MSCHAP_V2 AndAlso Session IsNot Nothing AndAlso Eap.Length >= 6 Then
                    If Eap(5) = 2 AndAlso Eap.Length >= 59 Then ' Response: Peer-Challenge, Reserved, NT-Response, Flags
                        Dim NTResponse() As Byte = ByteUtils.ArrayPart(Eap, 34, 24)
                        Dim Success() As Byte = MSCHAP2(Session.Challenge, ByteUtils.ArrayPart(Eap, 10, 16), NTResponse, Login, Password)
                        If Success Is Nothing Then Return EapEnd(Packet, Id, False)
                        Return EapChallenge(Packet, Id, MSCHAPv2Data(3, Eap(6), Success), Session.Challenge, NTResponse)
                    ElseIf Eap(5) = 3 AndAlso Session.NTResponse IsNot Nothing Then ' the peer took the Success
                        If Settings.Enable_MPPE Then SetMppeKeys(Packet, Password, Session.NTResponse)
                        Return EapEnd(Packet, Id, True)
                    End If
                End If
        End Select
        Return EapEnd(Packet, Id, False)
    End Function

    ''' <summary>
    ''' The type data of an EAP-MSCHAPv2 packet: type, OpCode, MS-CHAPv2-ID, MS-Length, value.
    ''' </summary>
    Private Shared Function MSCHAPv2Data(ByVal OpCode As Byte, ByVal MsId As Integer, ByVal Value() As Byte) As Byte()
        Return ByteUtils.MergeArrays(ByteUtils.CreateArray({EAPTypes.MSCHAP_V2, OpCode, MsId}), ByteUtils.ArrayPart(ByteUtils.Int2Byte(Value.Length + 4), 2, 2), Value)
    End Function

    ''' <summary>
    ''' Answers with an EAP-Request of the given type data and, for a round still to be checked here,
    ''' a State under which its challenge waits.
    ''' </summary>
    Private Shared Function EapChallenge(ByVal Packet As RadiusPacket, ByVal Id As Byte, ByVal TypeData() As Byte, ByVal Challenge() As Byte, Optional ByVal NTResponse() As Byte = Nothing) As Integer
        SetEapMessage(Packet, ByteUtils.MergeArrays(ByteUtils.CreateArray({1, Id + 1}), ByteUtils.ArrayPart(ByteUtils.Int2Byte(TypeData.Length + 4), 2, 2), TypeData))
        If Challenge IsNot Nothing Then
            Dim State(15) As Byte
            RandomNumberGenerator.Create().GetBytes(State)
            Dim Session As New EapSession
            Session.Challenge = Challenge
            Session.NTResponse = NTResponse
            Sessions(BitConverter.ToString(State)) = Session
            Packet.SetAttrib("State", State, True)
        End If
        Return 2
    End Function

    ''' <summary>
    ''' Ends the conversation with EAP-Success (returns 1) or EAP-Failure (returns 0).
    ''' </summary>
    Private Shared Function EapEnd(ByVal Packet As RadiusPacket, ByVal Id As Byte, ByVal Success As Boolean) As Integer
        SetEapMessage(Packet, New Byte() {If(Success, CByte(3), CByte(4)), Id, 0, 4})
        Return If(Success, 1, 0)
    End Function

    ''' <summary>
    ''' Replaces the EAP-Message attributes with the message, split into 253-byte pieces.
    ''' </summary>
    Private Shared Sub SetEapMessage(ByVal Packet As RadiusPacket, ByVal Message() As Byte)
        For Offset As Integer = 0 To Message.Length - 1 Step 253
            Packet.SetAttrib("EAP-Message", ByteUtils.ArrayPart(Message, Offset, Math.Min(253, Message.Length - Offset)), Offset = 0)
        Next
    End Sub

    ''' <summary>
    ''' HTTP Digest through RADIUS (draft-sterman-aaa-sip): Digest-Response against RFC 2617's
    ''' response for the sub-attributes of Digest-Attributes.
    ''' </summary>
    Private Function CheckDigest(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String) As Integer
        Dim Fields As New Hashtable
        For Each Value As Byte() In Packet.GetAttribValues("Digest-Attributes")
            Dim i As Integer = 0
            Do While i + 2 <= Value.Length AndAlso Value(i + 1) >= 2
                Fields(CInt(Value(i))) = Text.Encoding.UTF8.GetString(Value, i + 2, Value(i + 1) - 2)
                i += Value(i + 1)
            Loop
        Next
        ' 1 Realm, 2 Nonce, 3 Method, 4 URI, 5 QOP, 6 Algorithm, 7 Body-Digest, 8 CNonce, 9 Nonce-Count, 10 User-Name
        Dim User As String = If(CStr(Fields(10)), Login)
        Dim HA1 As String = MD5Hex(User & ":" & Fields(1) & ":" & Password)
        If String.Compare(CStr(Fields(6)), "MD5-sess", True) = 0 Then HA1 = MD5Hex(HA1 & ":" & Fields(2) & ":" & Fields(8))
        Dim HA2 As String = MD5Hex(Fields(3) & ":" & Fields(4) & If(CStr(Fields(5)) = "auth-int", ":" & Fields(7), ""))
        Dim Expected As String
        If CStr(Fields(5)) <> "" Then
            Expected = MD5Hex(HA1 & ":" & Fields(2) & ":" & Fields(9) & ":" & Fields(8) & ":" & Fields(5) & ":" & HA2)
        Else
            Expected = MD5Hex(HA1 & ":" & Fields(2) & ":" & HA2)
        End If
        Return If(String.Compare(Expected, CStr(Packet.GetAttribValue("Digest-Response", 0)), True) = 0, 1, 0)
    End Function

    Private Shared Function MD5Hex(ByVal Text As String) As String
        Return BitConverter.ToString(MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(Text))).Replace("-", "").ToLower
    End Function

    ''' <summary>
    ''' MD4 (RFC 1320), which the NT password hash needs and .NET lacks.
    ''' </summary>
    Public Shared Function MD4(ByVal Data() As Byte) As Byte()
        Dim Padded(((Data.Length + 8) \ 64 + 1) * 64 - 1) As Byte
        Array.Copy(Data, Padded, Data.Length)
        Padded(Data.Length) = &H80
        Array.Copy(BitConverter.GetBytes(CLng(Data.Length) * 8), 0, Padded, Padded.Length - 8, 8)
        Dim H() As UInteger = {&H67452301UI, &HEFCDAB89UI, &H98BADCFEUI, &H10325476UI}
        Dim Shifts(,) As Integer = {{3, 7, 11, 19}, {3, 5, 9, 13}, {3, 9, 11, 15}}
        Dim Order3() As Integer = {0, 8, 4, 12, 2, 10, 6, 14, 1, 9, 5, 13, 3, 11, 7, 15}
        Dim Constants() As ULong = {0, &H5A827999UL, &H6ED9EBA1UL}
        For Block As Integer = 0 To Padded.Length - 1 Step 64
            ' S holds the register each step updates, then the three it reads.
            Dim S() As UInteger = CType(H.Clone, UInteger())
            For i As Integer = 0 To 47
                Dim Round As Integer = i \ 16, j As Integer = i Mod 16
                Dim B As UInteger = S(1), C As UInteger = S(2), D As UInteger = S(3)
                Dim F As UInteger, Word As Integer
                Select Case Round
                    Case 0 : F = (B And C) Or ((Not B) And D) : Word = j
                    Case 1 : F = (B And C) Or (B And D) Or (C And D) : Word = (j Mod 4) * 4 + j \ 4
                    Case Else : F = B Xor C Xor D : Word = Order3(j)
                End Select
                Dim Sum As UInteger = CUInt((CULng(S(0)) + F + BitConverter.ToUInt32(Padded, Block + Word * 4) + Constants(Round)) And &HFFFFFFFFUL)
                Dim Shift As Integer = Shifts(Round, j Mod 4)
                S = New UInteger() {D, (Sum << Shift) Or (Sum >> (32 - Shift)), B, C}
            Next
            For i As Integer = 0 To 3
                H(i) = CUInt((CULng(H(i)) + S(i)) And &HFFFFFFFFUL)
            Next
        Next
        Return H.SelectMany(Function(Word) BitConverter.GetBytes(Word)).ToArray
    End Function

    Public Shared Function HMAC_MD5(ByVal Key() As Byte, ByVal Data() As Byte) As Byte()
        Return New HMACMD5(Key).ComputeHash(Data)
    End Function

    Public Shared Function HMAC_SHA(ByVal Key() As Byte, ByVal Data() As Byte) As Byte()
        Return New HMACSHA1(Key).ComputeHash(Data)
    End Function

    ''' <summary>
    ''' RFC 2865 5.2: the password padded with zeros to a multiple of 16 bytes, each block XORed with
    ''' MD5(secret + the previous cipher block), the first with the request authenticator.
    ''' </summary>
    Public Shared Function EncryptPass(ByVal Password() As Byte, ByVal Secret() As Byte, ByVal Authenticator() As Byte) As Byte()
        Dim Result(Math.Max(16, ((Password.Length + 15) \ 16) * 16) - 1) As Byte
        Array.Copy(Password, Result, Password.Length)
        Dim Previous() As Byte = Authenticator
        For Block As Integer = 0 To Result.Length - 1 Step 16
            Dim Mask() As Byte = MD5.Create().ComputeHash(ByteUtils.MergeArrays(Secret, Previous))
            For i As Integer = 0 To 15
                Result(Block + i) = Result(Block + i) Xor Mask(i)
            Next
            Previous = ByteUtils.ArrayPart(Result, Block, 16)
        Next
        Return Result
    End Function

    ''' <summary>
    ''' Reverses EncryptPass and drops the padding.
    ''' </summary>
    Public Shared Function DecryptPass(ByVal Encrypted() As Byte, ByVal Secret() As Byte, ByVal Authenticator() As Byte) As String
        Dim Result(Encrypted.Length - 1) As Byte
        Dim Previous() As Byte = Authenticator
        For Block As Integer = 0 To Encrypted.Length - 16 Step 16
            Dim Mask() As Byte = MD5.Create().ComputeHash(ByteUtils.MergeArrays(Secret, Previous))
            For i As Integer = 0 To 15
                Result(Block + i) = Encrypted(Block + i) Xor Mask(i)
            Next
            Previous = ByteUtils.ArrayPart(Encrypted, Block, 16)
        Next
        Return Text.Encoding.UTF8.GetString(Result).TrimEnd(ChrW(0))
    End Function

    ''' <summary>
    ''' Builds Settings.CertCache, the TLS Certificate and ServerHelloDone messages that EAP-TLS sends,
    ''' from the first certificate in the local machine's "MY" store; without one it stays empty.
    ''' </summary>
    Public Shared Sub LoadCertCache()
        Dim Store As New CAPICOM.Store
        Store.Open(CAPICOM.CAPICOM_STORE_LOCATION.CAPICOM_LOCAL_MACHINE_STORE, "MY", CAPICOM.CAPICOM_STORE_OPEN_MODE.CAPICOM_STORE_OPEN_READ_ONLY)
        If Store.Certificates.Count = 0 Then Exit Sub
        Dim Cert() As Byte = Convert.FromBase64String(Store.Certificates.Item(1).Export(CAPICOM.CAPICOM_ENCODING_TYPE.CAPICOM_ENCODE_BASE64))
        Dim List() As Byte = ByteUtils.MergeArrays(ByteUtils.ArrayPart(ByteUtils.Int2Byte(Cert.Length), 1, 3), Cert)
        List = ByteUtils.MergeArrays(ByteUtils.ArrayPart(ByteUtils.Int2Byte(List.Length), 1, 3), List)
        Settings.CertCache = ByteUtils.MergeArrays(New Byte() {11}, ByteUtils.ArrayPart(ByteUtils.Int2Byte(List.Length), 1, 3), List, New Byte() {14, 0, 0, 0})
    End Sub

End Class

End Namespace
