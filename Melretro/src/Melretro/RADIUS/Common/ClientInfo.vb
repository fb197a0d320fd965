Namespace Melretro.RADIUS.Common

''' <summary>
''' A NAS allowed to talk to the server: its shared secret and the port it takes Disconnect-Requests
''' on (0: none).
''' </summary>
Public Class ClientInfo
    Public IP As String
    Public Secret As String
    Public IncomingPort As Integer

    Public Sub New(ByVal ClientIP As String, ByVal ClientSecret As String, ByVal Port As Integer)
        IP = ClientIP
        Secret = ClientSecret
        IncomingPort = Port
    End Sub
End Class

''' <summary>
''' The clients keyed by IP.
''' </summary>
Public Class ClientsCollection
    Inherits Hashtable

    Public Function GetClient(ByVal IP As String) As ClientInfo
        Return CType(Me(IP), ClientInfo)
    End Function
End Class

End Namespace
