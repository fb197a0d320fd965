' Monitors and controls one named Windows service on a chosen computer, and shows request counts
' read from a set of performance counters. Loading the form or choosing a computer calls
' ConnectToService, which looks up the service and starts Timer1 only if it is found. Each timer
' tick refreshes the service status, sets which buttons are enabled and updates the counter
' labels. ShowErrorStatus stops the timer and disables the controls whenever there is no usable
' service, and the button handlers send start, stop or numbered custom commands to the stored
' controller.
Imports System.ServiceProcess

Partial Public Class frmMain

    ''' <summary>
    ''' Replaced by the controller found in ConnectToService, and every status read and command in
    ''' this form goes through it.
    ''' </summary>
    Private myService As New ServiceController
    Dim NewMachineName As String

    ''' <summary>
    ''' Each counter is read once per timer tick, and NextValue on a per-second counter needs an
    ''' earlier sample, so its first reading after creation is 0.
    ''' </summary>
    Dim Counters_Total As New PerformanceCounter("Melretro RADIUS", "Total Requests")
    Dim Counters_PerSecond As New PerformanceCounter("Melretro RADIUS", "Total Requests/Second")
    Dim Counters_Authentication As New PerformanceCounter("Melretro RADIUS", "Authentication Requests")
    Dim Counters_Accounting As New PerformanceCounter("Melretro RADIUS", "Accounting Requests")
    Dim Counters_Accepted As New PerformanceCounter("Melretro RADIUS", "Authentication Requests Accepted")
    Dim Counters_Rejected As New PerformanceCounter("Melretro RADIUS", "Authentication Requests Rejected")

    <STAThread()>
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(New frmMain)
    End Sub 'Main

    Sub New()

        InitializeComponent()

    End Sub 'New

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' "." is the local machine in ServiceController.GetServices, so the form connects locally
        ' until another computer is entered.
        NewMachineName = "."
        ConnectToService()

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Dim Status As ServiceControllerStatus

        'Refresh our info.
        myService.Refresh()

        txtComputerName.Text = myService.MachineName

        Status = myService.Status
        txtStatus.Text = Status.ToString

        ' Start-pending, stop-pending, paused and similar states disable both Start and Stop until
        ' the service settles into Running or Stopped.
        Select Case myService.Status
            Case ServiceControllerStatus.Running
                butStop.Enabled = True
                butStart.Enabled = False
                CommandsTab.Enabled = True
                txtStatus.ForeColor = Color.Green
            Case ServiceControllerStatus.Stopped
                butStart.Enabled = True
                butStop.Enabled = False
                CommandsTab.Enabled = False
                txtStatus.ForeColor = Color.Red
            Case Else
                butStart.Enabled = False
                butStop.Enabled = False
                CommandsTab.Enabled = False
                txtStatus.ForeColor = Color.Red
        End Select


        ' "#,##0" adds thousands separators with no decimals, so 12345.0 shows as "12,345", while
        ' the per-second rate keeps three decimals, so 2.5 shows as "2.500".
        lblTotalRequests.Text = Counters_Total.NextValue.ToString("#,##0")
        lblTotalPerSec.Text = Counters_PerSecond.NextValue.ToString("#,##0.000")
        lblAccessRequest.Text = Counters_Authentication.NextValue.ToString("#,##0")
        lblAccountingRequest.Text = Counters_Accounting.NextValue.ToString("#,##0")
        lblAccepted.Text = Counters_Accepted.NextValue.ToString("#,##0")
        lblRejected.Text = Counters_Rejected.NextValue.ToString("#,##0")

    End Sub

    Private Sub butChangeComputer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butChangeComputer.Click

        NewMachineName = InputBox("Enter computer Name to connect:")
        ConnectToService()

    End Sub

    Public Sub ConnectToService()


        ShowErrorStatus("Connecting ...")
        ' Lets the "Connecting ..." text paint before GetServices blocks, which can take a while
        ' on a remote computer.
        Application.DoEvents()

        Dim ServiceList() As ServiceController
        Try
            ServiceList = ServiceController.GetServices(NewMachineName)
        Catch
            MsgBox("Unable to access services on computer " & NewMachineName)
            ShowErrorStatus("Not Connected")
            Exit Sub
        End Try

        'Let's look at service and see if it is installed
        Dim Found As Boolean
        ' Only an exact, case-sensitive match on the service name selects a controller, and the
        ' first match wins.
        For Each ServiceItem As ServiceController In ServiceList
            If ServiceItem.ServiceName = "DrariTor" Then
                Me.myService = ServiceItem
                Found = True
                Exit For
            End If
        Next

        If Found = False Then
            ShowErrorStatus("Not Installed")
            Exit Sub
        End If

        ' The timer runs only after a successful lookup, so ticks never refresh a controller that
        ' failed to connect.
        Timer1.Enabled = True


    End Sub

    Public Sub ShowErrorStatus(ByVal Message As String)

        ' Stopping the timer first keeps a later tick from re-enabling buttons that this method
        ' disables.
        Timer1.Enabled = False
        txtComputerName.Text = NewMachineName
        txtStatus.ForeColor = Color.Red
        txtStatus.Text = Message
        myService.ServiceName = ""
        butStart.Enabled = False
        butStop.Enabled = False
        CommandsTab.Enabled = False

    End Sub

    Private Sub butStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStart.Click
        ' Button states come from the last tick and can be stale, so the status is checked again
        ' before starting.
        If myService.Status = ServiceControllerStatus.Stopped Then
            myService.Start()
        End If
    End Sub

    Private Sub butStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butStop.Click
        If myService.CanStop = True Then
            myService.Stop()
        End If
    End Sub

    Private Sub butReloadClients_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadClients.Click
        ' ExecuteCommand sends a custom control code, which Windows accepts only in the range 128
        ' to 255, and the service decides what each code does.
        myService.ExecuteCommand(131)
    End Sub

    Private Sub butReloadProxy_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadProxy.Click
        myService.ExecuteCommand(132)
    End Sub

    Private Sub butReloadDictionary_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadDictionary.Click
        myService.ExecuteCommand(133)
    End Sub

    Private Sub butReloadConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butReloadConfig.Click
        myService.ExecuteCommand(130)
    End Sub

    Private Sub butTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butTest.Click
        myService.ExecuteCommand(145)
    End Sub


    Private Sub butClearLogFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles butClearLogFile.Click

        Dim Result As MsgBoxResult

        ' The command is sent only after an explicit Yes, because the prompt warns that the
        ' deletion is permanent.
        Result = MsgBox("This will permanently delete RADIUS.LOG file. Continue?", MsgBoxStyle.YesNo, "Clear Log File")
        If Result = MsgBoxResult.Yes Then
            myService.ExecuteCommand(134)
        End If

    End Sub

    Private Sub ButNotifications_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButNotifications.Click
        myService.ExecuteCommand(135)
    End Sub

    Private Sub btnMaintenance_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMaintenance.Click
        myService.ExecuteCommand(136)
    End Sub

End Class
