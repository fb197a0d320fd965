Namespace Melretro.RADIUS.Common

''' <summary>
''' The proxy rules, read from the file "proxy" in the server's folder: one a line,
''' "AttribName AttribValue ValuePos AuthServer AuthPort AccServer AccPort"; '#' starts a comment.
''' ValuePos: 0 the value contains AttribValue, 1 starts with it, 2 ends with it.
''' </summary>
Public Class ProxyInfo

    Public Class Proxy
        Public AttribName As String
        Public AttribValue As String
        Public ValuePos As Integer
        Public AuthServer As String
        Public AuthPort As Integer
        Public AccServer As String
        Public AccPort As Integer
    End Class

    Public Shared Rules As New ArrayList

    ''' <summary>
    ''' (Re)loads the rules in the file's order.
    ''' </summary>
    Public Shared Sub Load()
        Dim NewRules As New ArrayList
        For Each Line As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "proxy"))
            Dim Fields() As String = Line.Split("#"c)(0).Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
            If Fields.Length < 7 Then Continue For
            Dim Rule As New Proxy
            Rule.AttribName = Fields(0)
            Rule.AttribValue = Fields(1)
            Rule.ValuePos = CInt(Fields(2))
            Rule.AuthServer = Fields(3)
            Rule.AuthPort = CInt(Fields(4))
            Rule.AccServer = Fields(5)
            Rule.AccPort = CInt(Fields(6))
            NewRules.Add(Rule)
        Next
        Rules = NewRules
    End Sub

End Class

End Namespace
