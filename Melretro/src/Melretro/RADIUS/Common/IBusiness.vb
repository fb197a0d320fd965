Namespace Melretro.RADIUS.Common

''' <summary>
''' Holds the server's business logic; the server calls these members, and every implementation must
''' provide all of them.
''' </summary>
Public Interface IBusiness

#Region " Basic calls "

    ''' <summary>
    ''' Called when an authentication packet has been received
    ''' </summary>
    Function Authenticate(ByVal Packet As RadiusPacket) As Integer

    ''' <summary>
    ''' Called when an accounting start has been received
    ''' </summary>
    Sub AccountingStart(ByVal Packet As RadiusPacket)

    ''' <summary>
    ''' Called when an accounting stop has been received
    ''' </summary>
    Sub AccountingStop(ByVal Packet As RadiusPacket)

    Sub AccountingOther(ByVal Packet As RadiusPacket)

#End Region
#Region " Forward stuff "

    ''' <summary>
    ''' Called when a forwarded request packet is going to be sent
    ''' </summary>
    ''' <remarks>Call only Server.Forward!</remarks>
    Sub OnForwardRequest(ByVal Packet As RadiusPacket, ByVal TargetIP As String)

    ''' <summary>
    ''' Called when a forwarded accounting packet is going to be sent
    ''' </summary>
    ''' <remarks>Call only Server.Forward!</remarks>
    Sub OnForwardAccounting(ByVal Packet As RadiusPacket, ByVal TargetIP As String)

    ''' <summary>
    ''' Called when a forwarded packet is going to be sent to its NAS
    ''' </summary>
    ''' <remarks>Call only Server.Forward!</remarks>
    Sub OnForwardToNAS(ByVal Packet As RadiusPacket, ByVal TargetIP As String)

#End Region
#Region " Configuration "

    Sub LoadConfig()

#End Region
#Region " Maintenance "

    Function LoadClients() As ClientsCollection
    ''' <summary>
    ''' Nothing converts to zero for a Long, so an omitted ErrorID arrives as 0.
    ''' </summary>
    Function WriteError(ByVal Message As String, Optional ByVal ErrorID As Long = Nothing) As Long
    ''' <summary>
    ''' Both subs take one Object state, matching TimerCallback and WaitCallback, so they can run on
    ''' timer or thread-pool threads.
    ''' </summary>
    Sub NotifyByEmail(ByVal State As Object)
    Sub ScheduledMaintenance(ByVal State As Object)

#End Region

End Interface

End Namespace
