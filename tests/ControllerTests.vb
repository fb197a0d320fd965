Imports System.Windows.Forms
Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' The service-control stand-in hosting the DrariTor build beside the tests, installed on port
''' 18190 in place of whatever the user had installed.
''' </summary>
Public Class HostFixture
    Implements IDisposable
    ''' <summary>
    ''' The host this fixture starts. Every ControllerTests test reaches it through the fixture, so
    ''' a test finds the service stopped or started as the previous test left it.
    ''' </summary>
    Public ReadOnly Host As ServiceControl.Host
    ''' <summary>
    ''' The services file this fixture and NoServiceOrAnotherComputerIsShown both rewrite. Emptying
    ''' it makes the form report Not Installed.
    ''' </summary>
    Private ReadOnly Registry As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceControl", "services")
    ''' <summary>
    ''' Stays Nothing when no services file existed before the fixture ran. Dispose then deletes the
    ''' file instead of writing it back.
    ''' </summary>
    Private ReadOnly Saved As String

    Public Sub New()
        ' The file is read before Install adds its entry, so Dispose can put back exactly what was
        ' there before.
        If IO.File.Exists(Registry) Then Saved = IO.File.ReadAllText(Registry)
        RegisterNas()
        ' ServiceDomain.Folder is the tests' own folder, where the build put DrariTor.exe. It is
        ' installed here on port 18190.
        ServiceControl.ServiceHost.Install(IO.Path.Combine(ServiceDomain.Folder, "DrariTor.exe"), 18190)
        Host = New ServiceControl.Host("DrariTor")
        ' Listen runs on a thread of its own so the constructor can carry on. As a background
        ' thread it cannot keep the test process alive.
        Dim Listening As New Threading.Thread(AddressOf Host.Listen)
        Listening.IsBackground = True
        Listening.Start()
        Host.Answer("START")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' STOP goes out while the listening thread still runs, before Close.
        Host.Answer("STOP")
        Host.Close()
        ' Leaves the services file as it was before the fixture: rewritten with the saved text, or
        ' removed if there was none.
        If Saved Is Nothing Then IO.File.Delete(Registry) Else IO.File.WriteAllText(Registry, Saved)
    End Sub
End Class

''' <summary>
''' CallaVel's form under Xvfb, against the hosted service.
''' </summary>
Public Class ControllerTests
    Implements IClassFixture(Of HostFixture), IDisposable
    Private ReadOnly Host As ServiceControl.Host
    ''' <summary>
    ''' xUnit builds a new ControllerTests for every test, so each test gets its own form, which
    ''' Dispose releases.
    ''' </summary>
    Private ReadOnly Form As New CallaVel.frmMain

    Public Sub New(ByVal Fixture As HostFixture)
        Host = Fixture.Host
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub

    ''' <summary>
    ''' The test's own call behind the expiry check, in the service's AppDomain.
    ''' </summary>
    Public Shared Sub SetExpiry()
        ' This is Shared so that Host.Domain.DoCallBack can run it inside the service's AppDomain.
        ' Each AppDomain holds its own statics, so setting ExpDate in the tests' domain would not
        ' reach the service's copy.
        DrariTor.RadiusRequest.ExpDate = Date.MaxValue
    End Sub

    ''' <summary>
    ''' The control's text once it shows Expected, or after five seconds of the form's events.
    ''' </summary>
    Private Function Shown(ByVal Name As String, Optional ByVal Expected As String = Nothing) As String
        ' Fifty rounds of one DoEvents and a 100 ms sleep make the five seconds. With Expected
        ' Nothing, the loop leaves after the first DoEvents.
        For i As Integer = 1 To 50
            ' The form lives on the test thread, so its handlers and timers run only while this
            ' pumps messages.
            Application.DoEvents()
            If Expected Is Nothing OrElse Form.Controls.Find(Name, True)(0).Text = Expected Then Exit For
            Threading.Thread.Sleep(100)
        Next
        ' The text is returned even when Expected never showed, so the caller's Assert.Equal
        ' reports what the control really held. Find searches nested containers, and a name with
        ' no match throws on the (0) index.
        Return Form.Controls.Find(Name, True)(0).Text
    End Function

    Private Sub Click(ByVal Name As String)
        ' PerformClick runs the button's Click handlers on this thread before it returns.
        CType(Form.Controls.Find(Name, True)(0), Button).PerformClick()
    End Sub

    <Fact>
    Public Sub ConnectsAndStopsAndStartsTheService()
        Form.Show()
        Assert.Equal("Running", Shown("txtStatus", "Running"))
        ' The form shows "." as the computer name while it is connected to the local machine.
        Assert.Equal(".", Shown("txtComputerName"))
        Click("butStop")
        Assert.Equal("Stopped", Shown("txtStatus", "Stopped"))
        Click("butStart")
        Assert.Equal("Running", Shown("txtStatus", "Running"))
    End Sub

    <Fact>
    Public Sub ACommandButtonReachesTheService()
        NewCustomer("ctl-stale", "secret", "0.6")
        ' Adds a connection last updated a day ago. The count is read straight after the click,
        ' with no wait.
        Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionID, StartTime, LastUpdated) VALUES (@p0, '127.0.0.1', 'c-1', NOW() - INTERVAL 1 DAY, NOW() - INTERVAL 1 DAY)", "ctl-stale")
        Form.Show()
        Shown("txtStatus", "Running")
        Click("btnMaintenance")
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "ctl-stale")))
    End Sub

    <Fact>
    Public Sub StatisticsShowTheServiceCounters()
        ' Lifts the expiry check in the service's domain so that the request below is answered.
        Host.Domain.DoCallBack(AddressOf SetExpiry)
        Form.Show()
        Shown("txtStatus", "Running")
        ' Read only once the status is Running, so Before is the service's own count before this
        ' request.
        Dim Before As Integer = CInt(Shown("lblAccountingRequest"))
        ' Sends an Accounting-On (Acct-Status-Type 7) to the accounting port from Settings. Code 5
        ' is Accounting-Response.
        Assert.Equal(5, ServiceTests.Ask(CInt(Sql("SELECT Acc_Port FROM Settings")), PacketType.AccountingRequest, "User-Name", "ctl-x", "Acct-Status-Type", 7)(0))
        ' Polls until the label shows exactly one more than Before. The label holds text, so
        ' Before + 1 is compared as a string.
        Assert.Equal((Before + 1).ToString, Shown("lblAccountingRequest", (Before + 1).ToString))
        Assert.NotEqual("0", Shown("lblTotalRequests"))
    End Sub

    ''' <summary>
    ''' Another program holds the accounting port (exclusively, as Mono's sockets share it otherwise):
    ''' the service neither dies nor spins, and binds after a pause once the port is free.
    ''' </summary>
    <Fact>
    Public Sub AServiceWhosePortIsTakenWaitsForIt()
        Dim Port As Integer = CInt(Sql("SELECT Acc_Port FROM Settings"))
        ' Stops the service so its listener releases the accounting port before Holder binds it.
        Host.Answer("STOP")
        Threading.Thread.Sleep(1000) ' the stopped listener lets its socket go
        ' Holder keeps the service's accounting port on loopback for the whole Using block.
        Using Holder As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp) With {.ExclusiveAddressUse = True}
            Holder.Bind(New Net.IPEndPoint(Net.IPAddress.Loopback, Port))
            Host.Answer("START")
            ' The expiry is lifted in Host.Domain so the service answers as soon as it manages to
            ' bind.
            Host.Domain.DoCallBack(AddressOf SetExpiry)
            ' TotalProcessorTime counts the whole process, the service's domain included. More
            ' than one second of CPU during a two-second sleep means the service is looping on its
            ' failed bind.
            Dim Busy As TimeSpan = Process.GetCurrentProcess().TotalProcessorTime
            Threading.Thread.Sleep(2000)
            Assert.InRange((Process.GetCurrentProcess().TotalProcessorTime - Busy).TotalSeconds, 0, 1)
        End Using
        Dim Reply() As Byte = Nothing
        ' Each Ask waits up to three seconds, so the three tries give the service up to about nine
        ' seconds after the Using block frees the port.
        For i As Integer = 1 To 3
            Reply = ServiceTests.Ask(Port, PacketType.AccountingRequest, "User-Name", "ctl-x", "Acct-Status-Type", 7)
            If Reply IsNot Nothing Then Exit For
        Next
        ' Code 5, Accounting-Response, once the service holds the port.
        Assert.Equal(5, Reply(0))
    End Sub

    <Fact>
    Public Sub NoServiceOrAnotherComputerIsShown()
        ' A message box is closed as soon as it opens.
        Dim Closer As New Timer With {.Interval = 200, .Enabled = True}
        ' A Windows Forms timer ticks only while messages are pumped, so it fires during Shown's
        ' DoEvents. Each tick closes every open form except the one under test, such as a message
        ' box the form raises.
        AddHandler Closer.Tick, Sub() Application.OpenForms.Cast(Of Form).Where(Function(F) F IsNot Form).ToList.ForEach(Sub(F) F.Close())
        Dim Registry As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceControl", "services")
        Dim Installed As String = IO.File.ReadAllText(Registry)
        ' An empty services file leaves the form with no installed service to find.
        IO.File.WriteAllText(Registry, "")
        Try
            Form.Show()
            Assert.Equal("Not Installed", Shown("txtStatus", "Not Installed"))
        Finally
            ' The file is restored in Finally so a failed assertion cannot leave the fixture's
            ' service unregistered for later tests.
            IO.File.WriteAllText(Registry, Installed)
        End Try
        ' NewMachineName is private, so reflection sets it to point the form at another computer
        ' before ConnectToService runs.
        GetType(CallaVel.frmMain).GetField("NewMachineName", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(Form, "elsewhere")
        Form.ConnectToService()
        ' With no Expected, Shown pumps events once and reads the status as ConnectToService left
        ' it.
        Assert.Equal("Not Connected", Shown("txtStatus"))
        Assert.Equal("elsewhere", Shown("txtComputerName"))
        Closer.Dispose()
    End Sub

End Class
