Namespace StringDecoding

''' <summary>
''' The program's hidden strings are not decoded here (see the README): every call throws.
''' </summary>
Public Class StringDecoder

    Public Shared Function DecodeBase64(ByVal Encoded As String) As String
        Throw New NotSupportedException("Hidden strings are not decoded in this build.")
    End Function

End Class

End Namespace
