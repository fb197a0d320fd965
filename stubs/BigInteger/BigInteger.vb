''' <summary>
''' Stand-in for the third-party BigInteger class that EapTunnelHandler uses for RSA: unsigned,
''' big-endian byte arrays, with the work done by System.Numerics.BigInteger.
''' </summary>
Public Class BigInteger
    Private Value As System.Numerics.BigInteger

    Private Sub New(ByVal Number As System.Numerics.BigInteger)
        Value = Number
    End Sub

    ''' <summary>
    ''' The number whose unsigned big-endian bytes are Data.
    ''' </summary>
    Public Sub New(ByVal Data() As Byte)
        Dim LittleEndian(Data.Length) As Byte
        For i As Integer = 0 To Data.Length - 1
            LittleEndian(i) = Data(Data.Length - 1 - i)
        Next
        Value = New System.Numerics.BigInteger(LittleEndian)
    End Sub

    Public Function modPow(ByVal Exponent As BigInteger, ByVal Modulus As BigInteger) As BigInteger
        Return New BigInteger(System.Numerics.BigInteger.ModPow(Value, Exponent.Value, Modulus.Value))
    End Function

    ''' <summary>
    ''' The unsigned big-endian bytes, without leading zeros.
    ''' </summary>
    Public Function getBytes() As Byte()
        Dim Data() As Byte = Value.ToByteArray
        Dim Length As Integer = Data.Length
        Do While Length > 1 AndAlso Data(Length - 1) = 0
            Length -= 1
        Loop
        Dim Result(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            Result(i) = Data(Length - 1 - i)
        Next
        Return Result
    End Function
End Class
