Imports Melretro.RADIUS.Common
Imports Xunit

Public Class SecurityTests
    ''' <summary>
    ''' Shared because the Shared Pap helper needs it.
    ''' </summary>
    Private Shared ReadOnly Auth() As Byte = Enumerable.Range(100, 16).Select(Function(i) CByte(i)).ToArray

    ''' <summary>
    ''' Reset for every test, because AMethodWhoseFlagIsOffRejects turns these flags off on the
    ''' shared Settings.
    ''' </summary>
    Public Sub New()
        Settings.AllowPAP = True
        Settings.AllowCHAP = True
    End Sub

    ''' <summary>
    ''' RFC 2865 5.2 for a password of one block: the padded password XOR MD5(secret + authenticator).
    ''' </summary>
    Friend Shared Function Pap(ByVal Password As String) As RadiusPacket
        Dim Block(15) As Byte
        ' A password shorter than 16 ASCII bytes is padded with zeros. A longer one does not fit
        ' Block and CopyTo throws.
        Text.Encoding.ASCII.GetBytes(Password).CopyTo(Block, 0)
        ' Only the first block's mask is needed here. EncryptPass covers longer passwords.
        Dim Mask() As Byte = MD5(Secret, Auth)
        Return Request(PacketType.AccessRequest, Auth, "User-Password", Block.Select(Function(b, i) b Xor Mask(i)).ToArray)
    End Function

    ''' <summary>
    ''' RFC 2865 2.2: CHAP Ident + MD5(Ident + password + challenge).
    ''' </summary>
    Private Function Chap(ByVal Password As String, ByVal WithChallenge As Boolean) As RadiusPacket
        ' Ident 42. Without a CHAP-Challenge attribute, the request authenticator serves as the
        ' challenge (RFC 2865 2.2).
        Dim Challenge() As Byte = If(WithChallenge, New Byte() {1, 2, 3, 4, 5, 6, 7, 8}, Auth)
        Dim Response() As Byte = New Byte() {42}.Concat(MD5(New Byte() {42}, Text.Encoding.ASCII.GetBytes(Password), Challenge)).ToArray
        If WithChallenge Then Return Request(PacketType.AccessRequest, Auth, "CHAP-Password", Response, "CHAP-Challenge", Challenge)
        Return Request(PacketType.AccessRequest, Auth, "CHAP-Password", Response)
    End Function

    <Fact>
    Public Sub PapAcceptsTheRightPasswordOnly()
        Assert.Equal(1, New Security().CheckPassword(Pap("secret"), "bob", "secret", EAPTypes.MD5_Challenge))
        Assert.Equal(0, New Security().CheckPassword(Pap("wrong"), "bob", "secret", EAPTypes.MD5_Challenge))
    End Sub

    <Fact>
    Public Sub ChapAcceptsTheRightPasswordWithEitherChallenge()
        Assert.Equal(1, New Security().CheckPassword(Chap("secret", True), "bob", "secret", EAPTypes.MD5_Challenge))
        Assert.Equal(1, New Security().CheckPassword(Chap("secret", False), "bob", "secret", EAPTypes.MD5_Challenge))
        Assert.Equal(0, New Security().CheckPassword(Chap("wrong", True), "bob", "secret", EAPTypes.MD5_Challenge))
    End Sub

    <Fact>
    Public Sub AMethodWhoseFlagIsOffRejects()
        Settings.AllowPAP = False
        Settings.AllowCHAP = False
        Assert.Equal(0, New Security().CheckPassword(Pap("secret"), "bob", "secret", EAPTypes.MD5_Challenge))
        Assert.Equal(0, New Security().CheckPassword(Chap("secret", True), "bob", "secret", EAPTypes.MD5_Challenge))
    End Sub

    <Fact>
    Public Sub EncryptPassRoundTripsThroughDecryptPass()
        Dim Long20 As String = "a-password-of-20-chr"
        ' 20 characters need two 16-byte blocks, so the chaining into the second block is
        ' exercised, which Pap's single block never does.
        Assert.Equal(Long20, Security.DecryptPass(Security.EncryptPass(Text.Encoding.ASCII.GetBytes(Long20), Secret, Auth), Secret, Auth))
    End Sub

End Class
