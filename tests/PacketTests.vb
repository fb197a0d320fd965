Imports Melretro.RADIUS.Common
Imports Xunit

Public Class PacketTests

    <Fact>
    Public Sub ReplyCarriesOnlyItsOwnAttributesAndRfcAuthenticators()
        Dim ReqAuth() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray
        ' An Access-Request whose User-Password and User-Name must not reach the reply.
        Dim P As RadiusPacket = Request(PacketType.AccessRequest, ReqAuth, "User-Name", "bob", "User-Password", New Byte(15) {}, "Proxy-State", New Byte() {9, 9})
        P.SetAttrib("Reply-Message", "Welcome", True)
        P.SetAttrib("Message-Authenticator", New Byte(15) {}, True)
        ' The request is turned into the reply in place, so it still holds the request's
        ' attributes until it is sent.
        P.Code = PacketType.AccessAccept
        Dim Sent() As Byte = SendAndReceive(P)

        Assert.Equal(New Byte() {2, 7}, Sent.Take(2).ToArray)
        ' Only Proxy-State (33) survives from the request, ahead of the reply's Reply-Message (18)
        ' and Message-Authenticator (80).
        Assert.Equal(New Integer() {33, 18, 80}, Attributes(Sent).Select(Function(a) a.Key).ToArray)
        ' RFC 3579: HMAC-MD5 over the reply with the request authenticator and a zeroed Message-Authenticator.
        Dim ForMac() As Byte = Sent.ToArray
        Array.Copy(ReqAuth, 0, ForMac, 4, 16)
        ' Header 20 bytes, Proxy-State 4 (2 + 2), Reply-Message 9 (2 + 7), then the 2 header bytes
        ' of Message-Authenticator: its value starts at byte 35.
        Dim MacAt As Integer = 20 + 4 + 9 + 2
        Array.Clear(ForMac, MacAt, 16)
        Assert.Equal(New System.Security.Cryptography.HMACMD5(Secret).ComputeHash(ForMac), Sent.Skip(MacAt).Take(16).ToArray)
        ' RFC 2865: MD5(Code + ID + Length + Request Authenticator + Attributes + Secret).
        Dim ForAuth() As Byte = Sent.ToArray
        Array.Copy(ReqAuth, 0, ForAuth, 4, 16)
        ' This MD5 covers the Message-Authenticator's final value, so that value has to be set
        ' before the response authenticator is computed.
        Assert.Equal(MD5(ForAuth, Secret), Sent.Skip(4).Take(16).ToArray)
    End Sub

    <Fact>
    Public Sub AccountingRequestIsSignedOverZerosAndKeepsTheAuthenticator()
        Dim P As RadiusPacket = Request(PacketType.AccountingRequest, Enumerable.Repeat(CByte(5), 16).ToArray)
        P.SetAttrib("Acct-Status-Type", 1, True)
        P.SetAttrib("Acct-Session-Id", "s1", True)
        Dim Sent() As Byte = SendAndReceive(P)

        Dim Zeroed() As Byte = Sent.ToArray
        ' RFC 2866: the authenticator is MD5 over the packet with 16 zero bytes in its place, plus
        ' the secret.
        Array.Clear(Zeroed, 4, 16)
        Assert.Equal(MD5(Zeroed, Secret), Sent.Skip(4).Take(16).ToArray)
        ' PacketAuth ends up holding the authenticator as sent, which is what a response to this
        ' request is signed over.
        Assert.Equal(Sent.Skip(4).Take(16).ToArray, P.PacketAuth)
        ' Acct-Status-Type 1 goes out as a 4-byte big-endian integer.
        Assert.Equal(New Byte() {0, 0, 0, 1}, Attributes(Sent)(0).Value)
    End Sub

    <Fact>
    Public Sub ReplaceDropsEarlierValuesAndAppendKeepsThem()
        Dim P As RadiusPacket = Request(PacketType.AccessRequest, New Byte(15) {}, "Reply-Message", "old")
        ' True replaces every earlier value; False appends one more.
        P.SetAttrib("Reply-Message", "new", True)
        P.SetAttrib("Proxy-State", New Byte() {1}, False)
        P.SetAttrib("Proxy-State", New Byte() {2}, False)

        Assert.Equal(New Object() {"new"}, P.GetAttribValues("Reply-Message").ToArray)
        ' Index −1 picks the last value.
        Assert.Equal(New Byte() {2}, P.GetAttribValue("Proxy-State", -1))
        Assert.Equal(New Byte() {2}, P.RemoveLastAttrib("Proxy-State"))
        Assert.Equal(1, P.GetAttribValues("Proxy-State").Count)
        ' An index past the end gives Nothing, not an exception.
        Assert.Null(P.GetAttribValue("Proxy-State", 1))
    End Sub

End Class
