Imports System.Net
Imports System.Net.Sockets
Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' Runs the DrariTor service as its host does: in an AppDomain of its own whose base is the service's
''' folder, with the service's .exe.config, OnStart, OnCustomCommand and OnStop called by reflection.
''' </summary>
Public Class ServiceDomain
    Inherits MarshalByRefObject
    ''' <summary>
    ''' Create builds this object inside the service's AppDomain, so the service and its statics
    ''' live there. The tests hold only a proxy, which MarshalByRefObject provides.
    ''' </summary>
    Private ReadOnly Service As New DrariTor.DrariTorService

    ''' <summary>
    ''' The tests' own folder, which holds the service as its build put it there.
    ''' </summary>
    Public Shared ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)

    Public Shared Function Create() As ServiceDomain
        Dim Setup As New AppDomainSetup
        ' The slash trimmed off in Folder is added back, since the config path below is built on
        ' it.
        Setup.ApplicationBase = Folder & "/"
        Setup.ConfigurationFile = Setup.ApplicationBase & "DrariTor.exe.config"
        ' The service's own .exe.config becomes this domain's configuration file, so the service
        ' reads its settings as it would when installed.
        Dim Domain As AppDomain = AppDomain.CreateDomain("DrariTor", Nothing, Setup)
        ' Constructs a ServiceDomain inside the new domain and returns a proxy to it. Every later
        ' call on that proxy runs in the service's domain.
        Return CType(Domain.CreateInstanceAndUnwrap(GetType(ServiceDomain).Assembly.FullName, GetType(ServiceDomain).FullName), ServiceDomain)
    End Function

    ''' <summary>
    ''' The expiry check of RadiusRequest: only a test sets it.
    ''' </summary>
    Public Sub SetExpiry(ByVal ExpDate As Date)
        ' Runs in the service's domain, where ExpDate's static lives. MaxValue lets requests
        ' through; TheExpiryCheckDropsEveryRequestUntilSet shows MinValue leaving one unanswered.
        DrariTor.RadiusRequest.ExpDate = ExpDate
    End Sub

    Public Sub Run(ByVal Method As String, ByVal ParamArray Args() As Object)
        ' OnStart, OnStop and OnCustomCommand are protected members of ServiceBase. Invoking the
        ' base MethodInfo still reaches DrariTorService's overrides, because Invoke dispatches
        ' virtual methods virtually. Args must match the method's parameters exactly.
        GetType(System.ServiceProcess.ServiceBase).GetMethod(Method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Service, Args)
    End Sub
End Class

''' <summary>
''' The service started once against the test database, listening on 127.0.0.1:18121 and 18131.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable
    Public ReadOnly Service As ServiceDomain

    Public Sub New()
        Sql("UPDATE Settings SET Auth_Port = 18121, Acc_Port = 18131, Enable_Disconnect_Message = 1, Enable_Proxy = 1, SMTP_Server = @p0", "127.0.0.1")
        RegisterNas()
        Service = ServiceDomain.Create()
        ' Set before OnStart so the expiry check drops nothing from the first request on.
        Service.SetExpiry(Date.MaxValue)
        ' The empty String() is wrapped in an Object(). Passed bare, it would be taken as the
        ' whole argument list and OnStart would get no argument.
        Service.Run("OnStart", New Object() {New String() {}})
        ' Gives the started service half a second before the first test sends anything.
        Threading.Thread.Sleep(500)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' OnStop runs once, after every test of the class.
        Service.Run("OnStop")
    End Sub
End Class

Public Class ServiceTests
    Implements IClassFixture(Of ServiceFixture)
    Private ReadOnly Service As ServiceDomain
    Private Shared ReadOnly Folder As String = ServiceDomain.Folder

    Public Sub New(ByVal Fixture As ServiceFixture)
        Service = Fixture.Service
    End Sub

    ''' <summary>
    ''' Sends a request from a NAS socket as the NAS builds it (a PAP password given in clear) and
    ''' returns the answer, or Nothing when none comes.
    ''' </summary>
    Friend Shared Function Ask(ByVal Port As Integer, ByVal Code As PacketType, ByVal ParamArray NameValues() As Object) As Byte()
        ' A fresh NAS socket for each request, closed once the answer arrives or the wait times
        ' out.
        Using Nas As UdpClient = NasSocket()
            Dim Auth() As Byte = SendRequest(Nas, Port, Code, NameValues)
            Return Answer(Nas, Auth)
        End Using
    End Function

    Private Shared Function NasSocket(Optional ByVal Port As Integer = 0) As UdpClient
        ' Port 0 lets the system pick a free port. A test passes a fixed one only where something
        ' must arrive at a known port.
        Dim Nas As New UdpClient(New IPEndPoint(IPAddress.Loopback, Port))
        ' After three seconds without a datagram, Receive throws a SocketException, which Answer
        ' turns into Nothing.
        Nas.Client.ReceiveTimeout = 3000
        Return Nas
    End Function

    Private Shared Function SendRequest(ByVal Nas As UdpClient, ByVal Port As Integer, ByVal Code As PacketType, ByVal NameValues() As Object) As Byte()
        Dictionary.Load()
        Dim Auth(15) As Byte
        ' A random request authenticator for each request. User-Password is encrypted under it
        ' below.
        System.Security.Cryptography.RandomNumberGenerator.Create().GetBytes(Auth)
        ' Identifier 9 on every request.
        Dim P As New RadiusPacket(Code, 9, Auth)
        P.Secret = Secret
        For i As Integer = 0 To NameValues.Length - 1 Step 2
            Dim Value As Object = NameValues(i + 1)
            ' An Integer() name is {vendor, type}, and its value is added as that vendor's
            ' attribute.
            If TypeOf NameValues(i) Is Integer() Then ' a vendor's attribute: {vendor, type}
                P.SetAttrib(NameValues(i)(0), NameValues(i)(1), Value, False)
                Continue For
            End If
            ' Only User-Password is encrypted (RFC 2865 5.2). Every other value is set as given.
            If CStr(NameValues(i)) = "User-Password" Then Value = Security.EncryptPass(Text.Encoding.ASCII.GetBytes(CStr(Value)), Secret, Auth)
            P.SetAttrib(CStr(NameValues(i)), Value, False)
        Next
        P.SendPacket(Nas.Client, New IPEndPoint(IPAddress.Loopback, Port))
        ' PacketAuth is returned rather than Auth. For an Accounting-Request the sent
        ' authenticator is computed over the packet, as PacketTests shows, and the response is
        ' signed over that.
        Return P.PacketAuth
    End Function

    ''' <summary>
    ''' The answer, once its authenticator is checked against the request's (RFC 2865, 2866).
    ''' </summary>
    Private Shared Function Answer(ByVal Nas As UdpClient, ByVal RequestAuth() As Byte) As Byte()
        Dim Reply() As Byte
        Try
            ' Nothing as the endpoint takes a datagram from any sender.
            Reply = Nas.Receive(Nothing)
        Catch ex As SocketException
            Return Nothing
        End Try
        Dim Signed() As Byte = Reply.ToArray
        ' RFC 2865 response authenticator: MD5 of the reply with the request authenticator in its
        ' place, plus the secret. A mismatch fails the test right here.
        Array.Copy(RequestAuth, 0, Signed, 4, 16)
        Assert.Equal(MD5(Signed, Secret), Reply.Skip(4).Take(16).ToArray)
        Return Reply
    End Function

    Private Shared Function Values(ByVal Reply() As Byte, ByVal Type As Integer) As String()
        ' Values are decoded as ASCII. Vendor-specific values keep their binary vendor header in
        ' front of the text.
        Return Attributes(Reply).Where(Function(a) a.Key = Type).Select(Function(a) Text.Encoding.ASCII.GetString(a.Value)).ToArray
    End Function

    <Fact>
    Public Sub AcceptsTheRightPasswordWithTheReplyAttributes()
        ' 10 a second: the balance of 10 lasts a second, well inside the service's period.
        Dim ID As Integer = NewCustomer("svc-ann", "secret", "600", "C.IP", "10.7.7.7")
        ' Filter-Id gold, set for this customer only.
        Sql("INSERT INTO CustomAttribs (CustomerID, AttribName, AttribValue) VALUES (@p0, 'Filter-Id', 'gold')", ID)
        Sql("UPDATE Settings SET Enable_VoIP = 1")
        ' 130 after the Settings change makes the running service take up Enable_VoIP. The Finally
        ' turns it back off the same way.
        Service.Run("OnCustomCommand", 130)
        Try
            Dim Reply() As Byte = Ask(18121, PacketType.AccessRequest, "User-Name", "svc-ann", "User-Password", "secret")
            Assert.Equal(2, Reply(0))
            ' Session-Timeout (27) of one second, worked out in the comment above.
            ' Framed-IP-Address (8) is the customer's IP as 4 bytes.
            Assert.Equal(New Byte() {0, 0, 0, 1}, Attributes(Reply).Single(Function(a) a.Key = 27).Value)
            Assert.Equal(New Byte() {10, 7, 7, 7}, Attributes(Reply).Single(Function(a) a.Key = 8).Value)
            ' Filter-Id (11), taken from CustomAttribs.
            Assert.Equal({"gold"}, Values(Reply, 11))
            ' Vendor-Specific (26) values start with binary vendor id and type bytes, so only the
            ' end of the text is compared. 10.00 is the balance.
            Assert.Contains(Values(Reply, 26), Function(v) v.EndsWith("h323-credit-amount=10.00"))
            ' No User-Password (2) comes back in the reply.
            Assert.Empty(Values(Reply, 2))

            ' A gateway of vendor 6618 gets its h323 replies under 6618.
            Reply = Ask(18121, PacketType.AccessRequest, "User-Name", "svc-ann", "User-Password", "secret", New Integer() {6618, 24}, "h323-conf-id=1")
            ' The first four bytes, 0, 0, 0x19 and 0xDA, are 6618 in network order, the vendor id
            ' of a Vendor-Specific attribute. Its vendor type byte follows.
            Assert.Contains(Attributes(Reply), Function(a) a.Key = 26 AndAlso a.Value.Take(5).SequenceEqual(New Byte() {0, 0, &H19, &HDA, 103}))

            Reply = Ask(18121, PacketType.AccessRequest, "User-Name", "svc-ann", "User-Password", "wrong")
            ' Code 3, Access-Reject, for the wrong password.
            Assert.Equal(3, Reply(0))

            ' A name is read as the UTF-8 it was sent in.
            NewCustomer("svc+ann", "secret", "0")
            Assert.Equal(2, Ask(18121, PacketType.AccessRequest, "User-Name", "svc+ann", "User-Password", "secret")(0))
        Finally
            Sql("UPDATE Settings SET Enable_VoIP = 0")
            Service.Run("OnCustomCommand", 130)
        End Try
    End Sub

    <Fact>
    Public Sub RejectsWithTheReasonInReplyMessage()
        NewCustomer("svc-disabled", "secret", "0.6", "C.Disable", 1)
        NewCustomer("svc-expired", "secret", "0.6", "C.EndDate", "2020-01-01")
        NewCustomer("svc-busy", "secret", "0.6", "C.MaxConn", 0)
        ' MinTime 60 at 0.6 a minute needs 0.6, more than the balance of 0.
        NewCustomer("svc-poor", "secret", "0.6", "S.MinTime", 60, "C.Balance", "0")
        ' Reply-Message (18) carries the reason for each reject: one for each customer made above,
        ' plus a login that does not exist.
        For Each Expected As String() In {New String() {"svc-nobody", "Invalid User"}, New String() {"svc-disabled", "Account Disabled"},
                                          New String() {"svc-expired", "Account Expired"}, New String() {"svc-busy", "Exceeding Concurrent Connections"},
                                          New String() {"svc-poor", "Insufficient Credit"}}
            Dim Reply() As Byte = Ask(18121, PacketType.AccessRequest, "User-Name", Expected(0), "User-Password", "secret")
            Assert.Equal(3, Reply(0))
            Assert.Equal({Expected(1)}, Values(Reply, 18))
        Next

        ' One stray byte after the header holds no attribute: the request is still answered.
        Using Nas As UdpClient = NasSocket()
            ' The length is 21: 4 header bytes, 16 of authenticator and 1 stray byte. New Byte(16)
            ' holds 17 zero bytes, the authenticator and the stray byte together.
            Nas.Send(New Byte() {1, 9, 0, 21}.Concat(New Byte(16) {}).ToArray, 21, New IPEndPoint(IPAddress.Loopback, 18121))
            ' The sent authenticator is all zero bytes, so the reply is checked against those.
            Assert.Equal(3, Answer(Nas, New Byte(15) {})(0))
        End Using
    End Sub

    <Fact>
    Public Sub ASurchargeRaisesTheFee()
        ' 0.6 a minute for the 600 seconds a login must afford: 6 of the balance of 10, or 11 with 0.5 more on numbers starting 00 or ports below 10.
        Dim ID As Integer = NewCustomer("svc-far", "secret", "0.6", "S.MinTime", 600, "S.EnableSurcharges", 1)
        Sql("INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType, EvaluateAttribName, EvaluateType, EvaluateValue) SELECT ServiceID, 0.5, 1, 'Called-Station-Id', 'StartsWith', '00' FROM Customers WHERE ID = @p0", ID)
        Sql("INSERT INTO Surcharges (ServiceID, Surcharge, SurchargeType, EvaluateAttribName, EvaluateType, EvaluateValue) SELECT ServiceID, 0.5, 1, 'NAS-Port', 'LessThan', '10' FROM Customers WHERE ID = @p0", ID)
        ' "1234" does not start with 00 and port 10 is not below 10, so neither surcharge applies
        ' and the 6 needed fits the balance.
        Assert.Equal(2, Ask(18121, PacketType.AccessRequest, "User-Name", "svc-far", "User-Password", "secret", "Called-Station-Id", "1234", "NAS-Port", 10)(0))
        Dim Reply() As Byte = Ask(18121, PacketType.AccessRequest, "User-Name", "svc-far", "User-Password", "secret", "Called-Station-Id", "0044")
        Assert.Equal({"Insufficient Credit"}, Values(Reply, 18))
        ' Port 9 is below 10, so the NAS-Port surcharge alone refuses the login.
        Assert.Equal({"Insufficient Credit"}, Values(Ask(18121, PacketType.AccessRequest, "User-Name", "svc-far", "User-Password", "secret", "NAS-Port", 9), 18))
    End Sub

    <Fact>
    Public Sub AccountingIsAnsweredAndTheStopCharged()
        Dim ID As Integer = NewCustomer("svc-acct", "secret", "0.6")
        ' Start (1), Interim-Update (3), then Stop (2), all on one session. The balance checked
        ' below shows one charge of 600 seconds.
        For Each Status As Integer In {1, 3, 2}
            Dim Reply() As Byte = Ask(18131, PacketType.AccountingRequest, "User-Name", "svc-acct", "Acct-Status-Type", Status, "NAS-IP-Address", "127.0.0.1",
                                      "Acct-Session-Id", "acct-1", "Acct-Session-Time", 600)
            Assert.Equal(5, Reply(0))
        Next
        ' Accounting-On carries no User-Name, and its response no attribute.
        Assert.Empty(Attributes(Ask(18131, PacketType.AccountingRequest, "Acct-Status-Type", 7, "NAS-IP-Address", "127.0.0.1")))
        ' Ten minutes at 0.6.
        Assert.Equal(4D, CDec(Sql("SELECT Balance FROM Customers WHERE ID = @p0", ID)))
    End Sub

    <Fact>
    Public Sub ARuleForwardsTheRequestAndRelaysTheReply()
        IO.File.WriteAllText(IO.Path.Combine(Folder, "proxy"), "User-Name @far 2 127.0.0.1 18141 127.0.0.1 18142" & vbLf)
        Service.Run("OnCustomCommand", 132)
        Try
            ' Upstream plays the remote server on port 18141.
            Using Nas As UdpClient = NasSocket(), Upstream As UdpClient = NasSocket(18141)
                Dim Auth() As Byte = SendRequest(Nas, 18121, PacketType.AccessRequest, {"User-Name", "joe@far", "User-Password", "secret"})
                Dim From As New IPEndPoint(IPAddress.Any, 0)
                Dim Forwarded() As Byte = Upstream.Receive(From)
                ' The forwarded request carries its own authenticator, and the password is
                ' re-encrypted under it, as DecryptPass shows.
                Dim ForwardedAuth() As Byte = Forwarded.Skip(4).Take(16).ToArray
                ' The service adds exactly one Proxy-State (33), which the remote server echoes
                ' back.
                Dim ProxyState() As Byte = Attributes(Forwarded).Single(Function(a) a.Key = 33).Value
                Assert.Equal("secret", Security.DecryptPass(Attributes(Forwarded).Single(Function(a) a.Key = 2).Value, Secret, ForwardedAuth))

                ' The accept takes the forwarded request's identifier and authenticator, as a
                ' server answering that request would.
                Dim Accept As New RadiusPacket(PacketType.AccessAccept, Forwarded(1), ForwardedAuth)
                Accept.Secret = Secret
                Accept.SetAttrib("Reply-Message", "from far", False)
                Accept.SetAttrib("Proxy-State", ProxyState, False)
                Accept.SendPacket(Upstream.Client, From)

                Dim Relayed() As Byte = Answer(Nas, Auth)
                Assert.Equal(2, Relayed(0))
                ' The remote server's Reply-Message reaches the NAS. The Proxy-State the service
                ' added is taken off, and no empty attribute is left behind.
                Assert.Equal({"from far"}, Values(Relayed, 18))
                Assert.Empty(Values(Relayed, 33))
                Assert.DoesNotContain(Attributes(Relayed), Function(a) a.Value.Length = 0)
            End Using
        Finally
            ' The file is emptied and reloaded in Finally, so later tests run with no proxy rule.
            IO.File.WriteAllText(IO.Path.Combine(Folder, "proxy"), "")
            Service.Run("OnCustomCommand", 132)
        End Try
    End Sub

    <Fact>
    Public Sub AnExpiredUserGetsADisconnectRequest()
        NewCustomer("svc-late", "secret", "0.6", "C.EndDate", "2020-01-01")
        ' A secret with a plus sign signs both ways as its bytes.
        Sql("UPDATE Clients SET Secret = 'testing+123'")
        ' 131 reloads the clients so the service uses the new secret. Secret changes on the test
        ' side too, for Ask and for the check below.
        Service.Run("OnCustomCommand", 131)
        Secret = Text.Encoding.ASCII.GetBytes("testing+123")
        Try
            ' The disconnect arrives on 18170. This socket is bound before the accounting request
            ' goes out.
            Using Nas As UdpClient = NasSocket(18170)
                ' An Interim-Update for an account that expired in 2020 is answered, and a
                ' Disconnect-Request follows.
                Assert.Equal(5, Ask(18131, PacketType.AccountingRequest, "User-Name", "svc-late", "Acct-Status-Type", 3, "NAS-IP-Address", "127.0.0.1", "Acct-Session-Id", "late-1")(0))
                Dim Disconnect() As Byte = Nas.Receive(Nothing)
                ' Code 40 is Disconnect-Request (RFC 5176).
                Assert.Equal(40, Disconnect(0))
                Assert.Equal({"svc-late"}, Values(Disconnect, 1))
                ' User-Name (1) and Acct-Session-Id (44) name the session to end.
                Assert.Equal({"late-1"}, Values(Disconnect, 44))
                Dim Zeroed() As Byte = Disconnect.ToArray
                Array.Clear(Zeroed, 4, 16)
                ' Signed like an Accounting-Request: MD5 over the packet with its authenticator
                ' zeroed, plus the secret.
                Assert.Equal(MD5(Zeroed, Secret), Disconnect.Skip(4).Take(16).ToArray)
            End Using
        Finally
            ' Restores the secret on the test side, in the database and in the service's loaded
            ' clients.
            Secret = Text.Encoding.ASCII.GetBytes("testing123")
            Sql("UPDATE Clients SET Secret = 'testing123'")
            Service.Run("OnCustomCommand", 131)
        End Try
    End Sub

    <Fact>
    Public Sub CommandsReloadClientsClearTheLogAndCloseStaleConnections()
        ' 131: a changed secret counts only once the clients are reloaded.
        Sql("UPDATE Clients SET Secret = 'changed'")
        Try
            ' The test side signs with the new secret while the service still holds the old one.
            Secret = Text.Encoding.ASCII.GetBytes("changed")
            ' The service does not answer a request it cannot verify, so Ask returns Nothing after
            ' its timeout.
            Assert.Null(Ask(18131, PacketType.AccountingRequest, "User-Name", "svc-x", "Acct-Status-Type", 7))
            Service.Run("OnCustomCommand", 131)
            ' After 131, both sides hold the same secret and the request is answered.
            Assert.Equal(5, Ask(18131, PacketType.AccountingRequest, "User-Name", "svc-x", "Acct-Status-Type", 7)(0))
        Finally
            Secret = Text.Encoding.ASCII.GetBytes("testing123")
            Sql("UPDATE Clients SET Secret = 'testing123'")
            Service.Run("OnCustomCommand", 131)
        End Try

        ' 134: the log file goes, and a new one takes the next lines.
        Dim Log As String = IO.Path.Combine(Folder, "Log", Now.ToString("yyyy-MM-dd") & ".log")
        ' 145 writes "Test command received" into the day's log file.
        Service.Run("OnCustomCommand", 145)
        Assert.Contains("Test command received", IO.File.ReadAllText(Log))
        Service.Run("OnCustomCommand", 134)
        ' The file is still there after 134, but empty.
        Assert.Equal("", IO.File.ReadAllText(Log))
        Service.Run("OnCustomCommand", 145)
        Assert.Contains("Test command received", IO.File.ReadAllText(Log))

        ' 136: a connection silent for a day is closed, its usage recorded and its minute charged.
        NewCustomer("svc-stale", "secret", "0.6")
        Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionID, StartTime, LastUpdated, SessionTime) VALUES (@p0, '127.0.0.1', 'stale-1', NOW() - INTERVAL 1 DAY, NOW() - INTERVAL 1 DAY, 60)", "svc-stale")
        ' An open connection of a NAS that sent no NAS-IP-Address is no client to disconnect from.
        NewCustomer("svc-nonas", "secret", "0.6")
        Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionID, StartTime, LastUpdated) VALUES (@p0, '', 'nonas-1', NOW(), NOW())", "svc-nonas")
        Service.Run("OnCustomCommand", 136)
        ' The stale session is closed and recorded as one usage. Its 60 seconds at 0.6 a minute
        ' leave 9.4 of the balance of 10.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "svc-stale")))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM Usages WHERE LoginID = @p0", "svc-stale")))
        Assert.Equal(9.4D, CDec(Sql("SELECT Balance FROM Customers WHERE LoginID = @p0", "svc-stale")))
    End Sub

    <Fact>
    Public Sub NotificationsAreMailedAndMarkedSent()
        NewCustomer("svc-mail", "secret", "0", "C.Email", "mail@test", "C.Balance", "0.5")
        ' A balance of 0.5 is under the threshold of 1. 130 makes the service read the new
        ' threshold.
        Sql("UPDATE Settings SET Notif_Credit_Lessthan = 1")
        Service.Run("OnCustomCommand", 130)
        ' Port 25 on loopback, where the fixture's SMTP_Server setting points.
        Dim Smtp As New TcpListener(IPAddress.Loopback, 25)
        Smtp.Start()
        Dim Received As New Text.StringBuilder
        Dim Server As New Threading.Thread(Sub()
                                               ' Just enough SMTP to take mail, a connection a message.
                                               Try
                                                   Do
                                                       ' One client per connection. The outer loop waits
                                                       ' for the next one until Smtp.Stop makes
                                                       ' AcceptTcpClient throw.
                                                       Using Client As TcpClient = Smtp.AcceptTcpClient(), Reader As New IO.StreamReader(Client.GetStream), Writer As New IO.StreamWriter(Client.GetStream)
                                                           Writer.AutoFlush = True
                                                           Writer.Write("220 test" & vbCrLf)
                                                           Do
                                                               Dim Line As String = Reader.ReadLine()
                                                               If Line Is Nothing Then Exit Do
                                                               ' Locked because the test thread reads Received
                                                               ' after this thread has written to it.
                                                               SyncLock Received
                                                                   Received.AppendLine(Line)
                                                               End SyncLock
                                                               If Line.ToUpper.StartsWith("DATA") Then
                                                                   Writer.Write("354 go" & vbCrLf)
                                                                   ' Reads and discards the message body up to the line
                                                                   ' holding only a dot.
                                                                   Do Until Reader.ReadLine() = "."
                                                                   Loop
                                                               End If
                                                               ' Replies 221 to QUIT and 250 to every other
                                                               ' command, including the end of DATA after its 354.
                                                               Writer.Write(If(Line.ToUpper.StartsWith("QUIT"), "221 bye", "250 ok") & vbCrLf)
                                                           Loop
                                                       End Using
                                                   Loop
                                               Catch ex As SocketException
                                                   ' stopped
                                               End Try
                                           End Sub)
        Server.IsBackground = True
        Server.Start()
        Try
            ' The mail must go out during this call, because the listener stops right after it.
            Service.Run("OnCustomCommand", 135)
        Finally
            Smtp.Stop()
        End Try
        SyncLock Received
            Assert.Matches("RCPT TO: ?<mail@test>", Received.ToString)
        End SyncLock
        ' Sending also marks the customer's Email_Sent.
        Assert.Equal(True, CBool(Sql("SELECT Email_Sent FROM Customers WHERE LoginID = @p0", "svc-mail")))
    End Sub

    <Fact>
    Public Sub TheExpiryCheckDropsEveryRequestUntilSet()
        ' With ExpDate at MinValue, the service drops the request and gives no answer.
        Service.SetExpiry(Date.MinValue)
        Try
            Assert.Null(Ask(18131, PacketType.AccountingRequest, "User-Name", "svc-x", "Acct-Status-Type", 7))
        Finally
            ' Restored in Finally because the same service runs the class's other tests.
            Service.SetExpiry(Date.MaxValue)
        End Try
    End Sub

End Class
