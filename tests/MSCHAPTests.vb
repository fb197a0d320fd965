Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' MS-CHAP, MS-CHAPv2 with MPPE keys, and Digest, on the RFCs' published example values.
''' </summary>
Public Class MSCHAPTests
    ''' <summary>
    ''' Request authenticator bytes 100 to 115. DecryptKey also uses them for the first block's
    ''' mask.
    ''' </summary>
    Private ReadOnly Auth() As Byte = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray

    ''' <summary>
    ''' Enable_MPPE stays off unless a test turns it on, so only
    ''' MSCHAPv2MppeKeysFollowRfc3079Example sees key attributes.
    ''' </summary>
    Public Sub New()
        Settings.AllowMSCHAP = True
        Settings.AllowMSCHAP2 = True
        Settings.AllowDIGEST_DRAFT = True
        Settings.Enable_MPPE = False
    End Sub

    Public Shared Function Bytes(ByVal Hex As String) As Byte()
        ' Two hex digits per byte: "0A1B" gives {10, 27}. A trailing odd digit is dropped by the
        ' integer division.
        Return Enumerable.Range(0, Hex.Length \ 2).Select(Function(i) Convert.ToByte(Hex.Substring(i * 2, 2), 16)).ToArray
    End Function

    ' RFC 2759 section 9.2
    Private ReadOnly AuthenticatorChallenge() As Byte = Bytes("5B5D7C7D7B3F2F3E3C2C602132262628")
    Private ReadOnly PeerChallenge() As Byte = Bytes("21402324255E262A28295F2B3A337C7E")
    Private ReadOnly NTResponse2() As Byte = Bytes("82309ECD8D708B5EA08FAA3981CD83544233114A3D85D6DF")

    Friend Function MSCHAP2Request() As RadiusPacket
        ' RFC 2548 layout, 50 bytes in all: ident 5, flags 0, the 16-byte peer challenge, 8
        ' reserved zero bytes and the 24-byte NT-Response.
        Dim Response() As Byte = New Byte() {5, 0}.Concat(PeerChallenge).Concat(New Byte(7) {}).Concat(NTResponse2).ToArray
        Return Request(PacketType.AccessRequest, Auth, "User-Name", "User", "MS-CHAP-Challenge", AuthenticatorChallenge, "MS-CHAP2-Response", Response)
    End Function

    <Fact>
    Public Sub MSCHAPv2AcceptsRfc2759ExampleAndSendsTheAuthenticatorResponse()
        Dim P As RadiusPacket = MSCHAP2Request()
        Assert.Equal(1, New Security().CheckPassword(P, "User", "clientPass", EAPTypes.MD5_Challenge))
        ' The MS-CHAP2-Success value repeats ident 5 in front of the authenticator response.
        Assert.Equal(New Byte() {5}.Concat(Text.Encoding.ASCII.GetBytes("S=407A5589115FD0D6209F510FE9C04566932CDA56")).ToArray, P.GetAttribValue("MS-CHAP2-Success", 0))
        Assert.Equal(0, New Security().CheckPassword(MSCHAP2Request(), "User", "wrongPass", EAPTypes.MD5_Challenge))
    End Sub

    ''' <summary>
    ''' RFC 2548 2.4.2, undone: the key behind the salt, under MD5(secret + request authenticator + salt).
    ''' </summary>
    Private Function DecryptKey(ByVal Value() As Byte) As Byte()
        Dim Plain As New List(Of Byte)
        ' The salt is the value's first two bytes. The first mask covers the request authenticator
        ' followed by the salt.
        Dim Previous() As Byte = Auth.Concat(Value.Take(2)).ToArray
        ' Walks each 16-byte block after the salt: a 34-byte value has blocks at offsets 2 and 18.
        For Block As Integer = 2 To Value.Length - 16 Step 16
            ' The mask is made from Previous before Previous moves on to the current cipher block,
            ' which then masks the next block.
            Dim Mask() As Byte = MD5(Secret, Previous)
            Previous = Value.Skip(Block).Take(16).ToArray
            Plain.AddRange(Previous.Select(Function(b, i) b Xor Mask(i)))
        Next
        ' The first plain byte gives the key length, and the padding after the key is dropped.
        Return Plain.Skip(1).Take(Plain(0)).ToArray
    End Function

    <Fact>
    Public Sub MSCHAPv2MppeKeysFollowRfc3079Example()
        Settings.Enable_MPPE = True
        Settings.MPPE_Policy = 1
        Settings.MPPE_40 = False
        Settings.MPPE_128 = True
        Dim P As RadiusPacket = MSCHAP2Request()
        Assert.Equal(1, New Security().CheckPassword(P, "User", "clientPass", EAPTypes.MD5_Challenge))
        ' RFC 3079 3.5.3: the 128-bit start key from master key FDECE3717A8C838CB388E527AE3CDD31.
        Assert.Equal(Bytes("8B7CDC149B993A1BA118CB153F56DCCB"), DecryptKey(P.GetAttribValue("MS-MPPE-Send-Key", 0)))
        ' 4 is the 128-bit type, matching MPPE_128 on and MPPE_40 off.
        Assert.Equal(4, P.GetAttribValue("MS-MPPE-Encryption-Types", 0))
        ' The policy of 1 set above comes back as a single byte.
        Assert.Equal(CByte(1), P.GetAttribValue("MS-MPPE-Encryption-Policy", 0))
    End Sub

    <Fact>
    Public Sub MSCHAPv1AcceptsRfc2433ExampleOnly()
        ' RFC 2433 appendix B: challenge and NT-Response for "MyPw".
        Dim Response() As Byte = New Byte() {1, 1}.Concat(New Byte(23) {}).Concat(Bytes("4E9D3C8F9CFD385D5BF4D3246791956CA4C351AB409A3D61")).ToArray
        ' The response is ident 1, flags 1 (use the NT-Response), a zero LM-Response of 24 bytes,
        ' then the 24-byte NT-Response.
        Dim P As RadiusPacket = Request(PacketType.AccessRequest, Auth, "MS-CHAP-Challenge", Bytes("102DB5DF085D3041"), "MS-CHAP-Response", Response)
        Assert.Equal(1, New Security().CheckPassword(P, "User", "MyPw", EAPTypes.MD5_Challenge))
        Assert.Equal(0, New Security().CheckPassword(P, "User", "wrongPass", EAPTypes.MD5_Challenge))
    End Sub

    Private Shared Function SubAttribute(ByVal Type As Byte, ByVal Value As String) As Byte()
        ' A Digest sub-attribute: its type, a length of the value plus its 2 header bytes, then
        ' the value.
        Return New Byte() {Type, CByte(Value.Length + 2)}.Concat(Text.Encoding.ASCII.GetBytes(Value)).ToArray
    End Function

    Private Shared Function Md5Hex(ByVal Text As String) As String
        Return String.Concat(MD5(System.Text.Encoding.ASCII.GetBytes(Text)).Select(Function(b) b.ToString("x2")))
    End Function

    <Fact>
    Public Sub DigestChecksTheRfc2617ResponseWithQop()
        ' RFC 2617 with qop auth: HA1 over user:realm:password, HA2 over method:URI, and the
        ' response over HA1:nonce:nc:cnonce:qop:HA2.
        Dim HA1 As String = Md5Hex("bob:sip.test:secret")
        Dim HA2 As String = Md5Hex("INVITE:sip:alice@sip.test")
        Dim Expected As String = Md5Hex(HA1 & ":abc123:00000001:xyz:auth:" & HA2)
        For Each Password As String In {"secret", "wrong"}
            ' Sub-attribute types 1 realm, 2 nonce, 3 method, 4 URI, 5 qop, 8 cnonce and 9 nonce
            ' count. The first Digest-Attributes holds two sub-attributes at once.
            Dim P As RadiusPacket = Request(PacketType.AccessRequest, Auth, "User-Name", "bob", "Digest-Response", Expected,
                "Digest-Attributes", SubAttribute(1, "sip.test").Concat(SubAttribute(2, "abc123")).ToArray, "Digest-Attributes", SubAttribute(3, "INVITE"),
                "Digest-Attributes", SubAttribute(4, "sip:alice@sip.test"), "Digest-Attributes", SubAttribute(5, "auth"),
                "Digest-Attributes", SubAttribute(8, "xyz"), "Digest-Attributes", SubAttribute(9, "00000001"))
            ' The response is the same in both rounds; only the password the server checks against
            ' changes.
            Assert.Equal(If(Password = "secret", 1, 0), New Security().CheckPassword(P, "bob", Password, EAPTypes.MD5_Challenge))
        Next
    End Sub

End Class
