Imports BusLayer
Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' Business.Authenticate as the server calls it, against the test database.
''' </summary>
Public Class BusinessTests

    <Fact>
    Public Sub AuthenticateChecksEachPasswordMethodAgainstTheStoredPassword()
        ' Each test makes its own Business and loads its configuration before any Authenticate
        ' call.
        Dim Bus As New Business
        Bus.LoadConfig()
        NewCustomer("User", "clientPass", "0", "C.IP", "10.5.5.5")

        Dim Accepted As RadiusPacket = SecurityTests.Pap("clientPass")
        Accepted.SetAttrib("User-Name", "User", True)
        Assert.Equal(1, Bus.Authenticate(Accepted))
        Assert.Equal("10.5.5.5", Accepted.GetAttribValue("Framed-IP-Address", 0))
        Dim Rejected As RadiusPacket = SecurityTests.Pap("wrongPass")
        Rejected.SetAttrib("User-Name", "User", True)
        Assert.Equal(0, Bus.Authenticate(Rejected))

        Dim MSCHAPv2 As RadiusPacket = New MSCHAPTests().MSCHAP2Request()
        Assert.Equal(1, Bus.Authenticate(MSCHAPv2))
        Assert.NotNull(MSCHAPv2.GetAttribValue("MS-CHAP2-Success", 0))

        ' EAP-MD5 is the customer's method: its identity round is a challenge.
        Dim Eap As RadiusPacket = Request(PacketType.AccessRequest, New Byte(15) {}, "User-Name", "User", "EAP-Message", New Byte() {2, 1, 0, 9, 1, 85, 115, 101, 114})
        Assert.Equal(2, Bus.Authenticate(Eap))
    End Sub

    <Fact>
    Public Sub ALoggedKindOfRequestLeavesItsPacketLogRow()
        Dim Bus As New Business
        Bus.LoadConfig()
        ' Settings is shared state, so the Finally block restores it; tests run one at a time
        ' under Common's CollectionBehavior.
        Settings.PacketLog = 1
        Try
            Bus.Authenticate(Request(PacketType.AccessRequest, New Byte(15) {}, "User-Name", "logged", "NAS-IP-Address", "10.9.9.9"))
        Finally
            Settings.PacketLog = 0
        End Try
        Assert.Equal("10.9.9.9", Sql("SELECT [NAS-IP-Address] FROM PacketLog WHERE [User-Name] = @p0 AND PacketType = 'AccessRequest' AND [Date] > NOW() - INTERVAL 1 MINUTE", "logged"))
    End Sub

    Private Shared Function Pap(ByVal User As String) As RadiusPacket
        Dim P As RadiusPacket = SecurityTests.Pap("pw")
        P.SetAttrib("User-Name", User, True)
        Return P
    End Function

    <Fact>
    Public Sub SessionTimeoutAndCreditFollowTheFeesOfEachPeriod()
        Dim Bus As New Business
        Bus.LoadConfig()
        Settings.EnableVoIP = True
        Try
            ' 0.0001 a minute: the balance of 10 lasts past midnight, and all of it is credit.
            NewCustomer("rated", "pw", "0.0001")
            Dim P As RadiusPacket = Pap("rated")
            Assert.Equal(1, Bus.Authenticate(P))
            Assert.Equal("h323-credit-amount=10.00", P.GetAttribValue("h323-credit-amount", 0))
        Finally
            Settings.EnableVoIP = False
        End Try

        ' Free all day long, whatever the other period costs: no time limit.
        NewCustomer("free", "pw", "0", "S.MinuteFee2", 1)
        Dim Free As RadiusPacket = Pap("free")
        Assert.Equal(1, Bus.Authenticate(Free))
        ' UInteger.MaxValue is 4294967295; both sides are converted to Long, so the attribute
        ' value's type does not matter for the comparison.
        Assert.Equal(CLng(UInteger.MaxValue), CLng(Free.GetAttribValue("Session-Timeout", 0)))
    End Sub

    <Fact>
    Public Sub VoIPAccountingWithoutACallTypeIsIgnored()
        Dim Bus As New Business
        Bus.LoadConfig()
        Settings.EnableVoIP = True
        Try
            ' Status 1 goes to AccountingStart and status 2 goes to AccountingStop; neither packet
            ' carries a call type.
            For Each Status As Integer In {1, 2}
                Dim P As RadiusPacket = Request(PacketType.AccountingRequest, New Byte(15) {}, "User-Name", "untyped", "Acct-Status-Type", Status, "Acct-Session-Id", "u-1")
                If Status = 1 Then Bus.AccountingStart(P) Else Bus.AccountingStop(P)
            Next
        Finally
            Settings.EnableVoIP = False
        End Try
        ' CLng makes the comparison independent of the integer type that the count comes back as.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Usages WHERE LoginID = @p0", "untyped")))
    End Sub

End Class
