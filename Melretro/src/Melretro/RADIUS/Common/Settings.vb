Imports System.Configuration

Namespace Melretro.RADIUS.Common

''' <summary>
''' The server's configuration. DataAccess.LoadConfig fills most of it from the Settings table;
''' BusLayerCode, PacketLog, UserNameAttribute and LogColumns come from appSettings.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Each shared field without an initializer holds its type's default (Nothing, 0 or False)
    ''' until assigned, so code that reads it before loading sees that default.
    ''' </summary>
    Public Shared ServerIP As String
    Public Shared Auth_Port As Integer
    Public Shared Acc_Port As Integer
    Public Shared DisconnectMessage As Boolean
    Public Shared EnableProxy As Boolean
    Public Shared EnableVoIP As Boolean
    Public Shared AllowPAP As Boolean
    Public Shared AllowCHAP As Boolean
    Public Shared AllowMSCHAP As Boolean
    Public Shared AllowMSCHAP2 As Boolean
    Public Shared AllowEAP_MD5 As Boolean
    Public Shared AllowEAP_TLS As Boolean
    Public Shared AllowEAP_MSCHAP_V2 As Boolean
    Public Shared AllowDIGEST_DRAFT As Boolean
    Public Shared Enable_MPPE As Boolean
    Public Shared MPPE_Policy As Byte
    Public Shared MPPE_40 As Boolean
    Public Shared MPPE_128 As Boolean
    Public Shared Enable_Notifications As Boolean
    Public Shared SMTP_Server As String
    Public Shared Notif_Start_Time As String
    Public Shared Notif_Days_Befor As Integer
    Public Shared Notif_Credit_Lessthan As Decimal
    Public Shared LoadCustomAttributes As Boolean
    Public Shared BySeconds As Boolean
    ''' <summary>
    ''' TraceSwitch takes its level from the "LogMode" switch in the config file's
    ''' system.diagnostics section; with no such entry the level is Off, so every level check is
    ''' False.
    ''' </summary>
    Public Shared LogMode As New TraceSwitch("LogMode", "RADIUS server log level")
    Public Shared Log_Errors_In_DB As Boolean
    Public Shared Acct_Interim_Interval As Integer
    Public Shared VoIP_Disconnect_Causes_Charged As String
    Public Shared VoIP_Check_Password As Boolean
    Public Shared VoIP_Call_Origin As String
    Public Shared VoIP_Call_Type As String

    ''' <summary>
    ''' Set when the configuration or the clients could not be loaded.
    ''' </summary>
    Public Shared LoadException As Exception
    ''' <summary>
    ''' Stays Nothing until assigned, so code that runs before the clients are loaded must allow for
    ''' Nothing.
    ''' </summary>
    Public Shared Clients As ClientsCollection
    ''' <summary>
    ''' The server's TLS Certificate and ServerHelloDone handshake messages for EAP-TLS.
    ''' </summary>
    Public Shared CertCache As Byte()

    ''' <summary>
    ''' The source and log that CustomEventLogInstaller registers.
    ''' </summary>
    Public Shared RadiusLog As New EventLog("DrariTor Server Events", ".", "DrariTor Server")

    ''' <summary>
    ''' ConvInt turns a missing key (Nothing) into 0, but a value CInt cannot convert throws, and a
    ''' throw in a shared initializer surfaces as a TypeInitializationException on the first use of
    ''' any Settings member.
    ''' </summary>
    Public Shared BusLayerCode As Integer = Conv.ConvInt(ConfigurationManager.AppSettings("BusLayerCode"))
    Public Shared PacketLog As Integer = Conv.ConvInt(ConfigurationManager.AppSettings("PacketLog"))
    ''' <summary>
    ''' An empty string, not Nothing, when the key is missing.
    ''' </summary>
    Public Shared UserNameAttribute As String = Conv.ConvStr(ConfigurationManager.AppSettings("UserNameAttribute"))
    ''' <summary>
    ''' Commas split it and empty entries are dropped, so "a,,b," gives {"a","b"} and a missing key
    ''' gives an empty array; spaces are kept, so "a, b" gives "a" and " b".
    ''' </summary>
    Public Shared LogColumns As String() = Conv.ConvStr(ConfigurationManager.AppSettings("LogColumns")).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)

    ''' <summary>
    ''' The counters of category "Melretro RADIUS" that MelretroPerformanceCounterInstaller creates.
    ''' </summary>
    Public Shared Counters_Total As PerformanceCounter = Counter("Total Requests")
    Public Shared Counters_PerSecond As PerformanceCounter = Counter("Total Requests/Second")
    Public Shared Counters_Authentication As PerformanceCounter = Counter("Authentication Requests")
    Public Shared Counters_Accounting As PerformanceCounter = Counter("Accounting Requests")
    Public Shared Counters_Accepted As PerformanceCounter = Counter("Authentication Requests Accepted")
    Public Shared Counters_Rejected As PerformanceCounter = Counter("Authentication Requests Rejected")

    ''' <summary>
    ''' A counter made with the parameterless constructor binds to its category only on first use,
    ''' so a missing category throws then, not when Settings initializes; ReadOnly False lets the
    ''' server write to it.
    ''' </summary>
    Private Shared Function Counter(ByVal Name As String) As PerformanceCounter
        Dim Result As New PerformanceCounter
        Result.CategoryName = "Melretro RADIUS"
        Result.CounterName = Name
        Result.ReadOnly = False
        Return Result
    End Function

End Class

End Namespace
