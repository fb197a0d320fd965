Imports BusLayer
Imports Melretro.RADIUS.Common
Imports Xunit

''' <summary>
''' DataAccess against MariaDB through the SQL Server stand-in.
''' </summary>
Public Class DataAccessTests
    ''' <summary>
    ''' xUnit builds a new DataAccessTests for each test. The database is shared, though, so the
    ''' logins made here start with dal- and queries filter on them.
    ''' </summary>
    Private ReadOnly DAL As New DataAccess

    <Fact>
    Public Sub LoadConfigFillsSettingsFromTheRow()
        ' The values after the SQL fill @p0, @p1 and @p2 in order.
        Sql("UPDATE Settings SET Auth_Port = @p0, Log_Mode = @p1, Notif_Start_Time = @p2", 18120, "Verbose", "07:30")
        Try
            ' Cleared first so the Null check below speaks only of this LoadConfig.
            Settings.LoadException = Nothing
            DAL.LoadConfig()
            Assert.Null(Settings.LoadException)
            Assert.Equal(18120, Settings.Auth_Port)
            Assert.Equal(TraceLevel.Verbose, Settings.LogMode.Level)
            Assert.Equal("07:30", Settings.Notif_Start_Time)
            ' Neither AllowMSCHAP2 nor Notif_Credit_Lessthan is set by this test. These two checks
            ' read what the Settings row already holds.
            Assert.True(Settings.AllowMSCHAP2)
            Assert.Equal(1D, Settings.Notif_Credit_Lessthan)
        Finally
            ' Puts back 1812, Error and 08:00 whether or not the asserts passed, so the service
            ' and other tests see the row unchanged.
            Sql("UPDATE Settings SET Auth_Port = @p0, Log_Mode = @p1, Notif_Start_Time = @p2", 1812, "Error", "08:00")
        End Try
    End Sub

    <Fact>
    Public Sub GetLoginInfoReadsTheCustomerAndClearsAnUnknownOrOrphanedLogin()
        NewCustomer("dal-bob", "pw", "0.5", "C.MaxConn", 2, "S.StartTime", "08:00:00", "C.IP", "10.1.1.1")
        Dim Login As New LoginInfo
        Login.LoginID = "dal-bob"
        DAL.GetLoginInfo(Login)
        Assert.Equal("dal-bob", Login.LoginID)
        Assert.Equal("pw", Login.Password)
        Assert.Equal(2, Login.MaxConn)
        ' 10 is the balance customers made by NewCustomer start with in these tests. MinuteFee
        ' comes from NewCustomer's third argument.
        Assert.Equal(10D, Login.Balance)
        Assert.Equal(0.5D, Login.MinuteFee)
        Assert.Equal("08:00:00", Login.StartTime)
        Assert.Equal("10.1.1.1", Login.IP)
        ' A service made by NewCustomer bills by usage unless a test sets S.BillingModel, as
        ' dal-ending does further down.
        Assert.Equal(BillingType.Usage, CType(Login.BillingModel, BillingType))

        Login.LoginID = "dal-nobody"
        DAL.GetLoginInfo(Login)
        ' An unknown login comes back on the same object with LoginID emptied. An empty LoginID is
        ' how a denial shows.
        Assert.Equal("", Login.LoginID)
        ' A customer whose service was deleted comes back with no CustomerID: denied the same way.
        NewCustomer("dal-orphan", "pw", "0", "C.ServiceID", 99999)
        Login.LoginID = "dal-orphan"
        DAL.GetLoginInfo(Login)
        Assert.Equal("", Login.LoginID)
    End Sub

    <Fact>
    Public Sub SetStopRatesTheSessionAndUpdateBalanceCharges()
        ' The service's period runs from 11:30 to 23:00, with 0.01 per KByte charged on top of 0.6
        ' a minute.
        Dim ID As Integer = NewCustomer("dal-carol", "pw", "0.6", "S.StartTime", "11:30:00", "S.EndTime", "23:00:00", "S.KByteFee", "0.01")
        Dim Start As New AccountingData("dal-carol", "127.0.0.1", "7", "10.9.9.9", "sess-1", New Date(2026, 1, 1, 11, 0, 0))
        ' The Start opens the single Connected row that the Stop must close.
        Assert.Equal(1, DAL.SetConnectedInfo(Start))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "dal-carol")))

        ' An hour from 11:00 to 12:00: half before the service's period, half in it.
        Dim StopInfo As New AccountingData("dal-carol", "127.0.0.1", "7", "10.9.9.9", "sess-1", New Date(2026, 1, 1, 12, 0, 0))
        StopInfo.TotalTime = 3600
        StopInfo.InOctets = 1024 * 10
        StopInfo.OutOctets = 1024 * 20
        StopInfo.BySeconds = True
        DAL.SetStop(StopInfo)
        Assert.Equal(ID, StopInfo.CustomerID)
        Assert.Equal(1800, StopInfo.Seconds1)
        Assert.Equal(1800, StopInfo.Seconds2)
        ' Bandwidth is counted in KBytes: (10 240 + 20 480) / 1024 = 30.
        Assert.Equal(30, StopInfo.Bandwidth)
        Assert.Equal(0.6D, StopInfo.MinuteFee1)
        Assert.Equal(0.01D, StopInfo.KByteFee)
        ' SetStop removes the session from Connected.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM Connected WHERE LoginID = @p0", "dal-carol")))

        DAL.UpdateBalance(ID, 1.25D)
        ' 10 − 1.25 = 8.75: the amount given is taken off the stored balance.
        Assert.Equal(8.75D, CDec(Sql("SELECT Balance FROM Customers WHERE ID = @p0", ID)))
    End Sub

    <Fact>
    Public Sub WriteErrorChainsTheIdsAndCutsLongMessages()
        Dim First As Long = DAL.WriteError("first part")
        ' The second entry is chained to the first through First's id.
        Dim Second As Long = DAL.WriteError(New String("x"c, 150), First)
        Assert.True(First > 0)
        Assert.Equal(First, CLng(Sql("SELECT PreviousID FROM ErrorLog WHERE ID = @p0", Second)))
        ' The 150 characters are cut to 97 and "..." is added, 100 characters in all.
        Assert.Equal(New String("x"c, 97) & "...", Sql("SELECT Message FROM ErrorLog WHERE ID = @p0", Second))
    End Sub

    <Fact>
    Public Sub NotificationsFindLowBalanceAndEndingCustomersUntilMarkedSent()
        ' The thresholds are set on Settings rather than in the row: a balance under 5 counts as
        ' low, and three days ahead counts as ending soon.
        Settings.Notif_Credit_Lessthan = 5
        Settings.Notif_Days_Befor = 3
        NewCustomer("dal-low", "pw", "0", "C.Email", "low@test", "C.Balance", "2")
        ' Ends tomorrow, inside the three days, under billing model 2. dal-fine has neither an end
        ' date set nor that model.
        NewCustomer("dal-ending", "pw", "0", "C.Email", "ending@test", "S.Duration", 30, "S.BillingModel", 2, "C.EndDate", Now.AddDays(1).ToString("yyyy-MM-dd HH:mm:ss"))
        NewCustomer("dal-fine", "pw", "0", "C.Email", "fine@test", "S.Duration", 30)

        ' Kind 1 lists low balances and kind 2 lists accounts about to end. Each customer should
        ' land only in its own list.
        Dim Low As ArrayList = DAL.GetEmailsToNotify(1)
        Dim Ending As ArrayList = DAL.GetEmailsToNotify(2)
        Assert.Contains("low@test", Low.ToArray)
        Assert.DoesNotContain("ending@test", Low.ToArray)
        Assert.Contains("ending@test", Ending.ToArray)
        Assert.DoesNotContain("fine@test", Ending.ToArray)

        DAL.MarkEmailsSent(New ArrayList From {"low@test"})
        ' An address marked sent is left out of later lists of the same kind.
        Assert.DoesNotContain("low@test", DAL.GetEmailsToNotify(1).ToArray)
    End Sub

    <Fact>
    Public Sub StaleConnectionsAreFoundAndOpenOnesChecked()
        NewCustomer("dal-stale", "pw", "1")
        NewCustomer("dal-open", "pw", "1", "C.EndDate", "2099-01-01")
        ' A session last updated a day ago, with 600 seconds recorded.
        Sql("INSERT INTO Connected (LoginID, NasIP, AcctSessionID, StartTime, LastUpdated, SessionTime) VALUES (@p0, '127.0.0.1', 's-old', NOW() - INTERVAL 1 DAY, NOW() - INTERVAL 1 DAY, @p1)", "dal-stale", 600)
        ' A session just opened, whose LastUpdated is fresh.
        DAL.SetConnectedInfo(New AccountingData("dal-open", "127.0.0.1", "1", "", "s-new", Now))

        ' Other tests put rows in Connected too, so only dal- logins are kept.
        Dim Stale = DAL.CheckForDisconnectedUsers.Cast(Of AccountingData).Where(Function(a) a.LoginID.StartsWith("dal-")).ToList
        Assert.Equal({"dal-stale"}, Stale.Select(Function(a) a.LoginID))
        ' The stale session's TotalTime carries the SessionTime stored with its row.
        Assert.Equal(600, Stale(0).TotalTime)

        Dim Open As ConnectedInfo = DAL.GetConnectedUsersToCheck.Cast(Of ConnectedInfo).Single(Function(c) c.LoginID = "dal-open")
        Assert.Equal(BillingType.Usage, CType(Open.BillingModel, BillingType))
        ' ExpirationDate is the customer's EndDate.
        Assert.Equal(New Date(2099, 1, 1), Open.ExpirationDate)
        Assert.Equal(10D, Open.Balance)
    End Sub

End Class
