Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' EAP conversations through CheckPassword, each round a new request as the NAS sends it.
''' </summary>
Public Class EapTests
    ''' <summary>
    ''' The same request authenticator, bytes 1 to 16, for every round.
    ''' </summary>
    Private ReadOnly Auth() As Byte = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray

    ''' <summary>
    ''' xUnit builds the class anew for each test, so flags that EveryMethodWhoseFlagIsOffRejects
    ''' turns off are on again for the next test.
    ''' </summary>
    Public Sub New()
        Settings.AllowEAP_MD5 = True
        Settings.AllowEAP_MSCHAP_V2 = True
        Settings.Enable_MPPE = True
    End Sub

    ''' <summary>
    ''' Sends one EAP response (with the State of the last answer) and returns the result, the EAP
    ''' message of the answer and its State.
    ''' </summary>
    Private Function Round(ByVal Eap() As Byte, ByVal State() As Byte, ByVal Type As EAPTypes, ByVal Password As String, ByRef Answer() As Byte, ByRef P As RadiusPacket) As Integer
        ' Only the low byte of the EAP length is written, which is enough for messages under 256
        ' bytes. The array is changed in place, so the shared Identity gets its length on every
        ' call.
        Eap(3) = CByte(Eap.Length)
        P = If(State Is Nothing, Request(PacketType.AccessRequest, Auth, "User-Name", "User", "EAP-Message", Eap),
               Request(PacketType.AccessRequest, Auth, "User-Name", "User", "EAP-Message", Eap, "State", State))
        ' As this class uses them, 2 means a challenge went back with a State, 1 means accept and
        ' 0 means reject.
        Dim Result As Integer = New Security().CheckPassword(P, "User", Password, Type)
        ' CheckPassword writes the answer's attributes into P itself, which is why the EAP message
        ' and State are read back from P.
        Answer = P.GetAttribValue("EAP-Message", 0)
        ' RFC 3579: a packet carrying EAP-Message must also carry a Message-Authenticator.
        Assert.NotNull(P.GetAttribValue("Message-Authenticator", 0))
        Return Result
    End Function

    ''' <summary>
    ''' An EAP Response (code 2) with identifier 1, a length that Round fills in, and type 1
    ''' (Identity), followed by the identity's bytes.
    ''' </summary>
    Private Shared ReadOnly Identity() As Byte = {2, 1, 0, 0, 1, 85, 115, 101, 114}

    <Fact>
    Public Sub Md5ChallengeAcceptsTheRightAnswerOnceAndRejectsAWrongOne()
        Dim Answer() As Byte = Nothing, P As RadiusPacket = Nothing
        Assert.Equal(2, Round(Identity, Nothing, EAPTypes.MD5_Challenge, "secret", Answer, P))
        ' A Request (1) with identifier 2, length 22 and type 4 (MD5-Challenge), whose value size
        ' is 16. Six header bytes plus the 16-byte challenge make the 22.
        Assert.Equal(New Byte() {1, 2, 0, 22, 4, 16}, Answer.Take(6).ToArray)
        Dim State() As Byte = P.GetAttribValue("State", 0)
        ' RFC 1994: MD5 over the identifier 2, the password, and the challenge that follows the
        ' six header bytes.
        Dim Response() As Byte = New Byte() {2, 2, 0, 0, 4, 16}.Concat(MD5(New Byte() {2}, Text.Encoding.ASCII.GetBytes("secret"), Answer.Skip(6).ToArray)).ToArray

        Assert.Equal(1, Round(Response, State, EAPTypes.MD5_Challenge, "secret", Answer, P))
        ' EAP Success (3) with the same identifier and a bare 4-byte length.
        Assert.Equal(New Byte() {3, 2, 0, 4}, Answer)
        ' The State is spent: the same answer again is refused.
        Assert.Equal(0, Round(Response, State, EAPTypes.MD5_Challenge, "secret", Answer, P))
        ' EAP Failure (4).
        Assert.Equal(New Byte() {4, 2, 0, 4}, Answer)

        Round(Identity, Nothing, EAPTypes.MD5_Challenge, "secret", Answer, P)
        ' A fresh conversation issues a new State and challenge, so an answer computed for the old
        ' challenge fails.
        Assert.Equal(0, Round(Response, P.GetAttribValue("State", 0), EAPTypes.MD5_Challenge, "secret", Answer, P))
    End Sub

    ''' <summary>
    ''' RFC 2759 ChallengeResponse, from the password hash of "clientPass" (RFC 2759 9.2).
    ''' </summary>
    Private Shared Function NTResponse(ByVal Challenge() As Byte) As Byte()
        Dim Hash() As Byte = MSCHAPTests.Bytes("44EBBA8D5312B8D611474411F56989AE0000000000")
        Dim Des = System.Security.Cryptography.DES.Create()
        Des.Mode = System.Security.Cryptography.CipherMode.ECB
        Des.Padding = System.Security.Cryptography.PaddingMode.None
        Return Enumerable.Range(0, 3).SelectMany(Function(Part)
                                                     ' Each of the three parts takes 7 bytes of the
                                                     ' 21-byte hash (16 bytes plus 5 zero bytes) as one
                                                     ' 56-bit number.
                                                     Dim Bits As ULong = Hash.Skip(Part * 7).Take(7).Aggregate(0UL, Function(a, b) (a << 8) Or b)
                                                     ' Spreads the 56 bits over 8 key bytes, 7 bits each
                                                     ' from the top down, so i = 0 takes bits 55 to 49.
                                                     ' Each byte is shifted left one place, leaving the
                                                     ' parity bit 0.
                                                     Dim Key() As Byte = Enumerable.Range(0, 8).Select(Function(i) CByte(((Bits >> (49 - 7 * i)) And &H7FUL) << 1)).ToArray
                                                     ' ECB ignores the zero IV. The three DES encryptions
                                                     ' of the 8-byte challenge hash make the 24-byte
                                                     ' response.
                                                     Return Des.CreateEncryptor(Key, New Byte(7) {}).TransformFinalBlock(Challenge, 0, 8)
                                                 End Function).ToArray
    End Function

    <Fact>
    Public Sub MSCHAPv2GoesThroughChallengeResponseAndSuccess()
        Dim Answer() As Byte = Nothing, P As RadiusPacket = Nothing
        Assert.Equal(2, Round(Identity, Nothing, EAPTypes.MSCHAP_V2, "clientPass", Answer, P))
        ' Type 29 with op-code 1, the challenge.
        Assert.Equal(New Byte() {29, 1}, Answer.Skip(4).Take(2).ToArray)
        ' The 16-byte authenticator challenge comes after ten bytes: code, id, the 2-byte length,
        ' type, op-code, MS-CHAPv2-ID, the 2-byte MS-Length and the value size.
        Dim AuthChallenge() As Byte = Answer.Skip(10).Take(16).ToArray
        Dim PeerChallenge() As Byte = Enumerable.Range(50, 16).Select(Function(i) CByte(i)).ToArray
        ' RFC 2759 ChallengeHash: the first 8 bytes of SHA-1 over the peer challenge, the
        ' authenticator challenge and the user name.
        Dim ChallengeHash() As Byte = System.Security.Cryptography.SHA1.Create().ComputeHash(PeerChallenge.Concat(AuthChallenge).Concat(Text.Encoding.ASCII.GetBytes("User")).ToArray).Take(8).ToArray
        ' Op-code 2 (Response), the MS-CHAPv2-ID echoed from the challenge and an MS-Length left
        ' at 0. The value size is 49: 16 bytes of peer challenge, 8 reserved, 24 of NT-Response
        ' and 1 flags byte. The flags byte 0 and the name follow.
        Dim Response() As Byte = New Byte() {2, 2, 0, 0, 29, 2, Answer(6), 0, 0, 49}.Concat(PeerChallenge).Concat(New Byte(7) {}).Concat(NTResponse(ChallengeHash)).Concat(New Byte() {0, 85, 115, 101, 114}).ToArray

        Assert.Equal(2, Round(Response, P.GetAttribValue("State", 0), EAPTypes.MSCHAP_V2, "clientPass", Answer, P))
        Assert.Equal(New Byte() {29, 3}, Answer.Skip(4).Take(2).ToArray)
        ' The authenticator response starts at offset 9, after the op-code, the MS-CHAPv2-ID and
        ' the 2-byte MS-Length.
        Assert.Equal("S=", Text.Encoding.ASCII.GetString(Answer, 9, 2))
        ' The peer's Success acknowledgement (op-code 3) ends the conversation with EAP Success.
        Assert.Equal(1, Round(New Byte() {2, 3, 0, 0, 29, 3}, P.GetAttribValue("State", 0), EAPTypes.MSCHAP_V2, "clientPass", Answer, P))
        Assert.Equal(New Byte() {3, 3, 0, 4}, Answer)
        ' The MPPE keys appear because the constructor turned Enable_MPPE on.
        Assert.NotNull(P.GetAttribValue("MS-MPPE-Recv-Key", 0))

        Round(Identity, Nothing, EAPTypes.MSCHAP_V2, "clientPass", Answer, P)
        ' A fresh conversation with the wrong password ends in rejection.
        Assert.Equal(0, Round(Response, P.GetAttribValue("State", 0), EAPTypes.MSCHAP_V2, "wrongPass", Answer, P))
    End Sub

    <Fact>
    Public Sub EveryMethodWhoseFlagIsOffRejects()
        Settings.AllowEAP_MD5 = False
        Settings.AllowEAP_MSCHAP_V2 = False
        Settings.AllowEAP_TLS = False
        Settings.AllowMSCHAP = False
        Settings.AllowMSCHAP2 = False
        Settings.AllowDIGEST_DRAFT = False
        Dim Answer() As Byte = Nothing, P As RadiusPacket = Nothing
        ' Each EAP type is refused at the Identity round, before any challenge is sent.
        For Each Type As EAPTypes In {EAPTypes.MD5_Challenge, EAPTypes.MSCHAP_V2, EAPTypes.EAP_TLS}
            Assert.Equal(0, Round(Identity, Nothing, Type, "secret", Answer, P))
        Next
        For Each Name As String In {"MS-CHAP-Response", "MS-CHAP2-Response", "Digest-Response"}
            ' MS-CHAP, MS-CHAPv2 and Digest, each with zero-filled values, are each refused while
            ' its flag is off.
            Assert.Equal(0, New Security().CheckPassword(Request(PacketType.AccessRequest, Auth, "MS-CHAP-Challenge", New Byte(15) {}, Name, New Byte(49) {}), "User", "secret", EAPTypes.MD5_Challenge))
        Next
    End Sub

End Class
