Namespace Melretro.RADIUS.Common

Public Class Tools

    ''' <summary>
    ''' The message of the exception and of each inner exception, one a line.
    ''' </summary>
    Public Shared Function GetAllErrorMessages(ByVal ex As Exception) As String
        Dim Messages As New Text.StringBuilder
        Do While ex IsNot Nothing
            Messages.Append(vbCrLf & ex.Message)
            ex = ex.InnerException
        Loop
        Return Messages.ToString
    End Function

End Class

''' <summary>
''' Conversions of database values in which DBNull gives the type's empty value.
''' </summary>
Public Class Conv

    Public Shared Function ConvStr(ByVal Value As Object) As String
        If IsDBNull(Value) OrElse Value Is Nothing Then Return ""
        Return CStr(Value)
    End Function

    Public Shared Function ConvInt(ByVal Value As Object) As Integer
        If IsDBNull(Value) OrElse Value Is Nothing Then Return 0
        Return CInt(Value)
    End Function

    Public Shared Function ConvDec(ByVal Value As Object) As Decimal
        If IsDBNull(Value) OrElse Value Is Nothing Then Return 0
        Return CDec(Value)
    End Function

    Public Shared Function ConvDate(ByVal Value As Object) As Date
        If IsDBNull(Value) OrElse Value Is Nothing Then Return Date.MinValue
        Return CDate(Value)
    End Function

End Class

End Namespace
