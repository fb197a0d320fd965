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
    ''' Checks the request's credentials against the login's password with each method the settings
    ''' allow. Returns 1 accept, 0 reject, 2 challenge.
    ''' </summary>
    Public Function CheckPassword(ByVal Packet As RadiusPacket, ByVal Login As String, ByVal Password As String, ByVal EAPType As EAPTypes) As Integer
        If Packet.GetAttribValue("User-Password", 0) IsNot Nothing Then
            If Not Settings.AllowPAP Then Return 0
            Return If(DecryptPass(Packet.GetAttribValue("User-Password", 0), Packet.Secret, Packet.PacketAuth) = Password, 1, 0)
        End If
        If Packet.GetAttribValue("CHAP-Password", 0) IsNot Nothing Then
            If Not Settings.AllowCHAP Then Return 0
            Return CheckCHAP(Packet, Password)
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

End Class

End Namespace
