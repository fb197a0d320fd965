Namespace Melretro.RADIUS.Common

''' <summary>
''' Byte array helpers for packet building. Integers are big-endian, as on the wire.
''' </summary>
Public Class ByteUtils

    ''' <summary>
    ''' A copy of Length bytes of Source from Start.
    ''' </summary>
    Public Shared Function ArrayPart(ByVal Source() As Byte, ByVal Start As Integer, ByVal Length As Integer) As Byte()
        ' A Length of 0 gives an empty array. Array.Copy throws if Start plus Length runs past the
        ' end of Source.
        Dim Result(Length - 1) As Byte
        Array.Copy(Source, Start, Result, 0, Length)
        Return Result
    End Function

    ''' <summary>
    ''' Joins byte arrays in order; an array that is Nothing adds nothing.
    ''' </summary>
    Public Shared Function MergeArrays(ByVal ParamArray Arrays() As Array) As Byte()
        Dim Result As New IO.MemoryStream
        ' Each element is cast to Byte(), so an array of any other element type throws here.
        For Each Part As Byte() In Arrays
            If Part IsNot Nothing Then Result.Write(Part, 0, Part.Length)
        Next
        Return Result.ToArray
    End Function

    Public Shared Function CreateArray(ByVal Values() As Integer) As Byte()
        Dim Result(Values.Length - 1) As Byte
        For i As Integer = 0 To Values.Length - 1
            ' Only the low 8 bits are kept: 300 becomes 44 and -1 becomes 255.
            Result(i) = CByte(Values(i) And &HFF)
        Next
        Return Result
    End Function

    Public Shared Function Byte2int(ByVal Value() As Byte) As Integer
        ' The unsigned bits are reinterpreted as signed, so {&HFF, &HFF, &HFF, &HFF} gives -1.
        Return BitConverter.ToInt32(BitConverter.GetBytes(Byte2uInt(Value)), 0)
    End Function

    Public Shared Function Byte2uInt(ByVal Value() As Byte) As UInteger
        Dim Result As UInteger
        For Each b As Byte In Value
            ' The bytes are read big-endian: {1, 2} gives 258. An empty array gives 0, and beyond
            ' four bytes only the last four count.
            Result = (Result << 8) Or b
        Next
        Return Result
    End Function

    Public Shared Function Int2Byte(ByVal Value As Integer) As Byte()
        ' For example, 258 gives {0, 0, 1, 2}. Callers take ArrayPart(..., 2, 2) for 16-bit
        ' lengths and (..., 1, 3) for 24-bit lengths.
        Return New Byte() {CByte((Value >> 24) And &HFF), CByte((Value >> 16) And &HFF), CByte((Value >> 8) And &HFF), CByte(Value And &HFF)}
    End Function

    Public Shared Function AreEqual(ByVal A() As Byte, ByVal B() As Byte) As Boolean
        ' Nothing never compares equal, not even to another Nothing.
        If A Is Nothing OrElse B Is Nothing OrElse A.Length <> B.Length Then Return False
        For i As Integer = 0 To A.Length - 1
            If A(i) <> B(i) Then Return False
        Next
        Return True
    End Function

    Public Shared Function ArrayXOR(ByVal A() As Byte, ByVal B() As Byte) As Byte()
        ' The result's length follows A: a shorter B throws, and extra bytes in a longer B are
        ' ignored.
        Dim Result(A.Length - 1) As Byte
        For i As Integer = 0 To A.Length - 1
            Result(i) = A(i) Xor B(i)
        Next
        Return Result
    End Function

End Class

End Namespace
