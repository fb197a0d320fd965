Imports System.ServiceProcess
Imports System.Threading
Imports Melretro.RADIUS.Common

''' <summary>
''' The Windows service "DrariTor": loads the configuration, starts the RADIUS listeners and the
''' maintenance timers, and answers the commands that CallaVel sends.
''' </summary>
Public Class DrariTorService
    Inherits ServiceBase

    ''' <summary>
    ''' Bus is typed as IBusiness, so the configuration, client list, maintenance and e-mail work
    ''' are all reached through that interface.
    ''' </summary>
    Private Bus As IBusiness = New BusLayer.Business
    Private Auth As New Listeners.AuthListener
    Private Acc As New Listeners.AccListener
    Private LogFile As File_Trace_Listener
    Private Maintenance, Notifications As Timer

    Public Sub New()
        ServiceName = "DrariTor"
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New DrariTorService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        LogFile = New File_Trace_Listener("File")
        Trace.Listeners.Add(LogFile)
        Bus.LoadConfig()
        ' The check runs again after LoadClients, so any LoadException set by that point also
        ' stops the start.
        If Settings.LoadException Is Nothing Then Settings.Clients = Bus.LoadClients()
        If Settings.LoadException IsNot Nothing Then
            Settings.RadiusLog.WriteEntry("The server stopped: its configuration could not be loaded." & Tools.GetAllErrorMessages(Settings.LoadException), EventLogEntryType.Error)
            ' Throwing from OnStart makes the service fail to start instead of running without a
            ' configuration.
            Throw New InvalidOperationException("The configuration could not be loaded.", Settings.LoadException)
        End If
        If Settings.Log_Errors_In_DB Then Trace.Listeners.Add(New DB_Trace_Listener("DB"))
        Dictionary.Load()
        ProxyInfo.Load()
        Security.LoadCertCache()

        ' Each listener gets its own background thread, so OnStart can return and the threads do
        ' not keep the process alive.
        For Each Listen As ThreadStart In {New ThreadStart(AddressOf Auth.StartListening), New ThreadStart(AddressOf Acc.StartListening)}
            Dim Listening As New Thread(Listen)
            Listening.IsBackground = True
            Listening.Start()
        Next
        ' The maintenance period is at least 60 seconds. For example, an Acct_Interim_Interval of
        ' 30 gives 60 s, and one of 300 gives 300 s.
        Dim Interval As TimeSpan = TimeSpan.FromSeconds(Math.Max(60, Settings.Acct_Interim_Interval))
        Maintenance = New Timer(AddressOf Bus.ScheduledMaintenance, Nothing, Interval, Interval)
        If Settings.Enable_Notifications Then
            ' This is the wait until the next Notif_Start_Time. For example, a 02:00 start at
            ' 14:30 gives -12:30, which becomes 11:30 after a day is added. After that the timer
            ' repeats daily.
            Dim Due As TimeSpan = Date.Parse(Settings.Notif_Start_Time).TimeOfDay - Now.TimeOfDay
            If Due < TimeSpan.Zero Then Due += TimeSpan.FromDays(1)
            Notifications = New Timer(AddressOf Bus.NotifyByEmail, Nothing, Due, TimeSpan.FromDays(1))
        End If
    End Sub

    Protected Overrides Sub OnStop()
        Auth.StopListening()
        Acc.StopListening()
        Maintenance.Dispose()
        ' Notifications is only created when notifications are enabled, while Maintenance always
        ' exists after a successful start.
        If Notifications IsNot Nothing Then Notifications.Dispose()
        ' Flushed and closed: the log file is free for the next start.
        Trace.Close()
    End Sub

    ''' <summary>
    ''' The commands of CallaVel's buttons.
    ''' </summary>
    Protected Overrides Sub OnCustomCommand(ByVal command As Integer)
        ' Any other command number is ignored.
        Select Case command
            Case 130 : Bus.LoadConfig()
            Case 131 : Settings.Clients = Bus.LoadClients()
            Case 132 : ProxyInfo.Load()
            Case 133 : Dictionary.Load()
            Case 134 : LogFile.DeleteCurrentFile()
            ' Nothing stands in for the state argument that the timer callbacks receive.
            Case 135 : Bus.NotifyByEmail(Nothing)
            Case 136 : Bus.ScheduledMaintenance(Nothing)
            Case 145
                Trace.WriteLine(vbCrLf & Now & " : Test command received.")
                Trace.Flush()
        End Select
    End Sub

End Class
