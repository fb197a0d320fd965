Imports Melretro.RADIUS.Common

''' <summary>
''' Implements IBusiness as the RADIUS policy layer. It authorizes requests against account, period
''' and credit rules, records accounting starts, interims and stops through DataAccess, and charges
''' usage to balances. It also sends Disconnect-Requests to NAS clients, runs scheduled maintenance
''' and sends email notifications. The packet-handling entry points do nothing unless bit 1 of
''' Settings.BusLayerCode is set.
''' </summary>
Public Class Business
    Implements IBusiness

    ''' <summary>
    ''' H.323 attribute values come back from the packet as "name=value" text, so comparisons below
    ''' prefix these names plus "=" to the configured value.
    ''' </summary>
    Private Const h323_call_origin As String = "h323-call-origin"
    Private Const h323_call_type As String = "h323-call-type"
    Private Const h323_conf_id As String = "h323-conf-id"

    ''' <summary>
    ''' Each Business instance has its own DataAccess, and every read and write of accounts,
    ''' sessions and logs goes through it.
    ''' </summary>
    Private DAL As New DataAccess
    ''' <summary>
    ''' Shared by all instances and changed only under the class-wide SyncLock in
    ''' SendDisconnectMessage, which cycles it through the identifiers 0 to 254.
    ''' </summary>
    Private Shared PacketID As Integer

#Region "IBusiness Members"

    ''' <summary>
    ''' Returns 1 to accept. Policy denials return False, which converts to 0, and a failed password
    ''' check returns the checker's own code unchanged. When bit 1 of BusLayerCode is clear, the
    ''' function ends without a Return and yields 0. Checks run in a fixed order: user, service,
    ''' password, disabled, expiry, service disabled, connection count, period fee, then credit.
    ''' Reply attributes are added only after every check has passed.
    ''' </summary>
    Public Function Authenticate(ByVal Packet As RadiusPacket) As Integer Implements IBusiness.Authenticate
        ' Bitwise And gives a nonzero Integer for an enabled flag, which VB treats as True. Bits
        ' 1, 2, 4, 8 and 16 of PacketLog select access, start, stop, other accounting and
        ' forwarded packets.
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 1 Then LogPacket(Packet, "")

            Dim Login As New LoginInfo
            Dim MinimumCharge As Decimal
            Dim PerCall As Decimal
            Dim TimeNow, PeriodStart As TimeSpan

            ' Only LoginID, plus the dialed number for VoIP, is filled in before GetLoginInfo.
            ' That call completes the same object.
            Login.LoginID = CType(Packet.GetAttribValue(Settings.UserNameAttribute, 0), String)
            If Settings.EnableVoIP Then
                Login.VoIP = Settings.EnableVoIP
                Login.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id", 0), String)
            End If
            DAL.GetLoginInfo(Login)

            ' If the looked-up LoginID no longer equals the packet's user name, the user is
            ' treated as unknown. VB string comparison treats Nothing and "" as equal here.
            If Login.LoginID <> CType(Packet.GetAttribValue(Settings.UserNameAttribute, 0), String) Then
                'Log invalid attempt
                Packet.SetAttrib("Reply-Message", "Invalid User", True)
                Return False
            End If
            If Login.ServiceID = 0 Then
                Packet.SetAttrib("Reply-Message", "No Service Assigned", True)
                Return False
            End If
            ' With VoIP on and password checking off, the jump skips only the password step. All
            ' account-state, period and credit checks below still run.
            If Settings.EnableVoIP AndAlso Settings.VoIP_Check_Password = False Then GoTo IP_CHECK

            Dim oSecurity As New Security
            Dim AuthResult As Integer

            AuthResult = oSecurity.CheckPassword(Packet, Login.LoginID, Login.Password, CType(Login.EAPType, EAPTypes))

            If AuthResult <> 1 Then
                'Failed Authentication...
                Return AuthResult
            End If

IP_CHECK:
            If Login.Disable Then
                Packet.SetAttrib("Reply-Message", "Account Disabled", True)
                Return False
            End If
            If Now > Login.EndDate Then
                Packet.SetAttrib("Reply-Message", "Account Expired", True)
                Return False
            End If
            If Login.ServiceDisable Then
                Packet.SetAttrib("Reply-Message", "Service is Disabled", True)
                Return False
            End If
            ' Service-Type 8, Authenticate-Only in RADIUS, is exempt from the connection limit and
            ' from the credit check below. With MaxConn 1 and one recorded connection, any other
            ' request is refused.
            If CType(Packet.GetAttribValue("Service-Type", 0), Integer) <> 8 AndAlso Login.Connections >= Login.MaxConn Then
                Packet.SetAttrib("Reply-Message", "Exceeding Concurrent Connections", True)
                Return False
            End If

            TimeNow = Now.TimeOfDay
            ' StartTime and EndTime are strings parsed as date-times, and only their time of day
            ' is used. A value that cannot be parsed throws here.
            PeriodStart = DateTime.Parse(Login.StartTime).TimeOfDay
            Dim PeriodEnd As TimeSpan = DateTime.Parse(Login.EndTime).TimeOfDay

            ' Period 1 means the current time lies within the inclusive window, and anything else
            ' is period 2. A window that wraps midnight, such as 22:00 to 06:00, can never satisfy
            ' the test, so it always yields period 2.
            Dim Period As Byte = 2
            If PeriodStart <= TimeNow And TimeNow <= PeriodEnd Then
                Period = 1
            End If

            ' A negative fee marks a period in which the service may not be used at all.
            Select Case Period
                Case 1 'Time in limits
                    If Login.MinuteFee < 0 Then
                        Packet.SetAttrib("Reply-Message", "Service not allowed in this Period.", True)
                        Return False
                    End If
                Case 2
                    If Login.MinuteFee2 < 0 Then
                        Packet.SetAttrib("Reply-Message", "Service not allowed in this Period.", True)
                        Return False
                    End If
            End Select

            'Check for Surcharges here (change fees) and Populate MinimumCharge var.
            If Login.EnableSurcharges Then
                ' MinuteFee, MinuteFee2 and PerCall are passed ByRef, so matching surcharges raise
                ' the fees that the minimum charge, credit and Session-Timeout calculations below
                ' use. PerCall starts at 0.
                CheckSurcharges(Packet, Login.ServiceID, Login.MinuteFee, Login.MinuteFee2, PerCall)
            End If
            ' Fees are per minute. When BySeconds is set, MinTime is counted in seconds and the
            ' fee is divided by 60. For example, a fee of 0.60 with MinTime 30 gives 0.30, plus
            ' KByteFee and PerCall.
            Dim Timing As Decimal
            If Login.BillingModel = BillingType.Usage Then
                Timing = 1
                If Settings.BySeconds Then Timing = 60
                Select Case Period
                    Case 1 : MinimumCharge = (Login.MinuteFee / Timing * Login.MinTime) + Login.KByteFee + PerCall
                    Case 2 : MinimumCharge = (Login.MinuteFee2 / Timing * Login.MinTime2) + Login.KByteFee + PerCall
                End Select

                If Login.Balance < MinimumCharge AndAlso CType(Packet.GetAttribValue("Service-Type", 0), Integer) <> 8 Then
                    'Deny user
                    Packet.SetAttrib("Reply-Message", "Insufficient Credit", True)
                    Return False
                End If
            End If

            ' The per-call surcharge is taken from the balance up front, and a negative result is
            ' floored at zero before computing time and credit replies.
            Dim Credit As Decimal = Login.Balance - PerCall
            If Credit < 0 Then Credit = 0
            ' Usage billing needs a time limit from the credit. A barred period also needs one,
            ' because AllowedSeconds counts nothing once it reaches a segment with a negative fee,
            ' so the session ends where that period begins.
            If Login.BillingModel = BillingType.Usage Or Login.MinuteFee < 0 Or Login.MinuteFee2 < 0 Then
                Packet.SetAttrib("Session-Timeout", AllowedSeconds(Credit, TimeNow, PeriodStart, PeriodEnd, Login.MinuteFee, Login.MinuteFee2), True)
            End If

            ' The interim interval is sent only when it is at least 60 seconds.
            ' ScheduledMaintenance applies the same threshold before it looks for stale sessions.
            If Settings.Acct_Interim_Interval >= 60 Then
                Packet.SetAttrib("Acct-Interim-Interval", Settings.Acct_Interim_Interval, True)
            End If

            If Settings.EnableVoIP And Login.BillingModel = BillingType.Usage Then
                Dim CalledNumber As String = CType(Packet.GetAttribValue("Called-Station-Id", 0), String)
                If CalledNumber = "" Then
                    ' With no called number, the remaining credit is reported as an amount. Its
                    ' format omits leading zeros, so a credit of 0 is sent as ".00".
                    Packet.SetAttrib(Packet.H323VendorID, 101, "h323-credit-amount=" & Credit.ToString("####.00"), True)
                ElseIf Login.MinuteFee > 0 Then
                    ' Credit divided by the per-minute fee, times 60, gives seconds. For example,
                    ' a credit of 5.00 at 0.50 per minute is sent as "h323-credit-time=600".
                    Packet.SetAttrib(Packet.H323VendorID, 102, "h323-credit-time=" & (Credit / Login.MinuteFee * 60).ToString("####"), True)
                End If
            End If

            If Login.IP <> "" Then
                Packet.SetAttrib("Framed-IP-Address", Login.IP, True)
            End If

            'Load Custom Attributes
            If Settings.LoadCustomAttributes Then
                ' Each custom attribute is added only when its stored condition holds for this
                ' packet. Names missing from the dictionary are logged and skipped instead of
                ' being sent.
                Dim Attribs As Specialized.HybridDictionary = DAL.LoadCustomAttribs(Login.ServiceID, Login.CustomerID)
                For Each Attrib As CustomAttrib In Attribs.Values
                    Dim A As Attribute = Dictionary.GetAttrib(Attrib.Name)
                    If Not A Is Nothing Then
                        Dim Res As Boolean = EvaluateAttribute(Packet, Attrib.EvalName, Attrib.EvalType, Attrib.EvalValue)

                        If Res Then
                            Packet.SetAttrib(Attrib.Name, Attrib.Value, True)
                        End If
                    Else
                        Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & " : Attribute (" & Attrib.Name & ") is not defined in Dictionary.")
                    End If
                Next
            End If

            Return 1 'Access Allowed
        End If
    End Function

    ''' <summary>
    ''' Records a new session. The user name is required, and with VoIP on only the configured call
    ''' type and origin are recorded. The values are lowercased on both sides, so the match ignores
    ''' case.
    ''' </summary>
    Public Sub AccountingStart(ByVal Packet As RadiusPacket) Implements IBusiness.AccountingStart
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 2 Then LogPacket(Packet, "")

            If Packet.GetAttribValue(Settings.UserNameAttribute, 0) Is Nothing Then
                Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & " : UserID not present in packet.")
                Exit Sub
            End If
            If Settings.EnableVoIP Then
                Dim call_type As String = LCase(CType(Packet.GetAttribValue(h323_call_type, 0), String))
                Dim call_origin As String = LCase(CType(Packet.GetAttribValue(h323_call_origin, 0), String))

                If call_type <> "h323-call-type=" & Settings.VoIP_Call_Type.ToLower Then
                    Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbCrLf & Now & " --> VoIP: Stop Packet was ignored. " & CType(Packet.GetAttribValue(h323_call_type, 0), String))
                    Exit Sub
                ElseIf call_origin <> "h323-call-origin=" & Settings.VoIP_Call_Origin.ToLower Then
                    Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbCrLf & Now & " --> VoIP: Stop Packet was ignored. " & CType(Packet.GetAttribValue(h323_call_origin, 0), String))
                    Exit Sub
                End If
            End If

            ' The session start time is taken from the server clock inside CreateAccountingInfo,
            ' not from the packet.
            Dim Info As AccountingData = CreateAccountingInfo(Packet)
            DAL.SetConnectedInfo(Info)
        End If
    End Sub

    ''' <summary>
    ''' Builds usage data for every packet, but only an Acct-Status-Type of 3, Interim-Update, is
    ''' stored or acted on. Any other status falls through without a change.
    ''' </summary>
    Public Sub AccountingOther(ByVal Packet As RadiusPacket) Implements IBusiness.AccountingOther
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 8 Then LogPacket(Packet, "")

            Dim Info As AccountingData = CreateAccountingInfo(Packet)
            AddUsageInfo(Packet, Info)

            Select Case Packet.GetAttribValue("Acct-Status-Type", 0)
                Case 3 ' "Interim-Update"
                    DAL.SetInterim(Info)
                    ' A disconnect can be sent only to a known client with a nonzero IncomingPort.
                    ' The account is then read again for its current balance, expiry and fees.
                    If Settings.DisconnectMessage Then
                        Dim client As ClientInfo = Settings.Clients.GetClient(Info.NasIP)
                        If client IsNot Nothing AndAlso client.IncomingPort Then
                            Dim Login As New LoginInfo
                            Login.LoginID = CType(Packet.GetAttribValue(Settings.UserNameAttribute, 0), String)
                            If Settings.EnableVoIP Then
                                Login.VoIP = Settings.EnableVoIP
                                Login.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id", 0), String)
                            End If
                            DAL.GetLoginInfo(Login)

                            Dim User As New ConnectedInfo
                            User.AcctSessionId = Info.AcctSessionId
                            User.IP = Info.IP
                            User.LoginID = Info.LoginID
                            User.NasIP = Info.NasIP
                            User.NASPort = Info.NasPort
                            User.StartTime = Info.StartTime

                            If Login.EndDate <= Now Then
                                SendDisconnectMessage(User, client)
                            ElseIf Login.BillingModel = BillingType.Usage Or Login.MinuteFee < 0 Or Login.MinuteFee2 < 0 Then
                                ' The session start is rebuilt from the clock, because
                                ' AddUsageInfo set StartTime to Now. For example, 600 seconds of
                                ' session time reported at 10:10:00 gives 10:00:00.
                                Info.StartTime = Now.AddSeconds(-(Info.TotalTime))
                                Dim TimeAllowed As Long = AllowedSeconds(Login.Balance, Info.StartTime.TimeOfDay _
                                                                            , DateTime.Parse(Login.StartTime).TimeOfDay _
                                                                            , DateTime.Parse(Login.EndTime).TimeOfDay, Login.MinuteFee, Login.MinuteFee2)
                                ' Disconnects when the time already used exceeds what the current
                                ' balance allows from the session start under the period fees.
                                If Info.TotalTime > TimeAllowed Then
                                    SendDisconnectMessage(User, client)
                                End If
                            End If
                        End If
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' SetDisconnect runs before the VoIP filters, so every stop for a named user is recorded. The
    ''' filters decide only whether SetStop and any charge follow.
    ''' </summary>
    Public Sub AccountingStop(ByVal Packet As RadiusPacket) Implements IBusiness.AccountingStop
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 4 Then LogPacket(Packet, "")

            If Packet.GetAttribValue(Settings.UserNameAttribute, 0) Is Nothing Then
                Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & " : UserID not present in packet.")
                Exit Sub
            End If

            Dim Info As AccountingData = CreateAccountingInfo(Packet)
            AddUsageInfo(Packet, Info)

            Info.CallingStationID = CType(Packet.GetAttribValue("Calling-Station-Id", 0), String)
            Info.DialedNumber = CType(Packet.GetAttribValue("Called-Station-Id", 0), String)

            'Set Disconnect Data
            DAL.SetDisconnect(Info)

            If Settings.EnableVoIP Then
                Dim call_type As String = LCase(CType(Packet.GetAttribValue(h323_call_type, 0), String))
                Dim call_origin As String = LCase(CType(Packet.GetAttribValue(h323_call_origin, 0), String))

                If call_type <> "h323-call-type=" & Settings.VoIP_Call_Type.ToLower Then
                    Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbCrLf & Now & " --> VoIP: Stop Packet was ignored. " & CType(Packet.GetAttribValue(h323_call_type, 0), String))
                    Exit Sub
                ElseIf call_origin <> "h323-call-origin=" & Settings.VoIP_Call_Origin.ToLower Then
                    Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbCrLf & Now & " --> VoIP: Stop Packet was ignored. " & CType(Packet.GetAttribValue(h323_call_origin, 0), String))
                    Exit Sub
                End If
                Info.VoIP = Settings.EnableVoIP
            End If
            ' The setting is a comma-separated list of charged causes. For example, "10, 1F"
            ' matches "h323-disconnect-cause=1F". A stop with no cause attribute skips this filter
            ' and is charged.
            If Settings.EnableVoIP AndAlso Settings.VoIP_Disconnect_Causes_Charged <> "" Then
                Dim Cause As String = CType(Packet.GetAttribValue("h323-disconnect-cause", 0), String)
                Dim charged As Boolean = False
                If Cause <> "" Then
                    For Each InvoicedCause As String In Settings.VoIP_Disconnect_Causes_Charged.Split(",")
                        If Cause = "h323-disconnect-cause=" & InvoicedCause.Trim Then
                            charged = True
                            Exit For
                        End If
                    Next
                    If charged = False Then
                        Trace.WriteLineIf(Settings.LogMode.TraceInfo, vbCrLf & Now & " --> VoIP: Stop Packet not logged. " & Cause)
                        Exit Sub
                    End If
                End If
            End If

            'Set Disconnect Time, Total Usage, and get User Info
            DAL.SetStop(Info)
            'If no connected time is logged, don't charge user.
            If Info.TotalTime = 0 Then Exit Sub

            'If CustomerID is 0 then exit the function 
            If Info.CustomerID = 0 Then Exit Sub

            ' Charging is skipped when every fee is zero and surcharges are off. The
            ' non-short-circuit Or still evaluates both sides.
            If Info.MinuteFee1 + Info.MinuteFee2 + Info.KByteFee > 0 _
                Or Info.EnableSurcharges = True Then

                Dim PerCall As Decimal = 0
                If Info.EnableSurcharges Then
                    CheckSurcharges(Packet, Info.ServiceID, Info.MinuteFee1, Info.MinuteFee2, PerCall)
                End If

                Dim Timing As Decimal = 1
                If Settings.BySeconds Then Timing = 60
                ' The charge is the per-call surcharge plus each period's time cost plus the data
                ' cost. For example, with BySeconds, a MinuteFee1 of 0.60 and Seconds1 of 120, the
                ' time part is 1.20. The period split and the fees come from Info after
                ' DAL.SetStop, so this must follow that call.
                Dim bal As Decimal = (PerCall) + ((Info.MinuteFee1 / Timing) * Info.Seconds1) + ((Info.MinuteFee2 / Timing) * Info.Seconds2) + (Info.KByteFee * Info.Bandwidth)
                'Update Balance
                DAL.UpdateBalance(Info.CustomerID, bal)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only identity attributes and the current time are set here. Usage figures are added
    ''' separately by AddUsageInfo.
    ''' </summary>
    Private Function CreateAccountingInfo(ByRef Packet As RadiusPacket) As AccountingData
        Dim Info As New AccountingData(CType(Packet.GetAttribValue(Settings.UserNameAttribute, 0), String) _
                                       , CType(Packet.GetAttribValue("NAS-IP-Address", 0), String) _
                                       , CType(Packet.GetAttribValue("NAS-Port", 0), String) _
                                       , CType(Packet.GetAttribValue("Framed-IP-Address", 0), String) _
                                       , CType(Packet.GetAttribValue("Acct-Session-Id", 0), String), Now)

        Return Info
    End Function

    ''' <summary>
    ''' A missing attribute converts to 0. The gigaword counters carry the overflow above 32 bits,
    ''' so the total is the octets plus gigawords times 2^32. For example, 1 gigaword and 100 octets
    ''' give 4294967396.
    ''' </summary>
    Private Sub AddUsageInfo(ByRef Packet As RadiusPacket, ByRef Info As AccountingData)
        Info.BySeconds = Settings.BySeconds
        Info.TotalTime = CType(Packet.GetAttribValue("Acct-Session-Time", 0), Integer)
        Info.InOctets = CType(Packet.GetAttribValue("Acct-Input-Octets", 0), Long)
        If Not Packet.GetAttribValue("Acct-Input-Gigawords", 0) Is Nothing Then
            Info.InOctets += CType(Packet.GetAttribValue("Acct-Input-Gigawords", 0), Long) * 4294967296
        End If
        Info.OutOctets = CType(Packet.GetAttribValue("Acct-Output-Octets", 0), Long)
        If Not Packet.GetAttribValue("Acct-Output-Gigawords", 0) Is Nothing Then
            Info.OutOctets += CType(Packet.GetAttribValue("Acct-Output-Gigawords", 0), Long) * 4294967296
        End If
        Info.TerminationCause = CType(Packet.GetAttribValue("Acct-Terminate-Cause", 0), Integer)
        ' StartTime is overwritten with Now. Callers that need the real start must rebuild it from
        ' TotalTime, as AccountingOther does.
        Info.StartTime = Now
    End Sub

    ''' <summary>
    ''' All three forwarding hooks only log, under PacketLog bit 16, with the target address added
    ''' to the log row.
    ''' </summary>
    Public Sub OnForwardRequest(ByVal Packet As RadiusPacket, ByVal TargetIP As String) Implements IBusiness.OnForwardRequest
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 16 Then LogPacket(Packet, TargetIP)
        End If
    End Sub

    Public Sub OnForwardAccounting(ByVal Packet As RadiusPacket, ByVal TargetIP As String) Implements IBusiness.OnForwardAccounting
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 16 Then LogPacket(Packet, TargetIP)
        End If
    End Sub

    Public Sub OnForwardToNAS(ByVal Packet As RadiusPacket, ByVal TargetIP As String) Implements IBusiness.OnForwardToNAS
        If Settings.BusLayerCode And &H1 Then
            If Settings.PacketLog And 16 Then LogPacket(Packet, TargetIP)
        End If
    End Sub

    Public Sub LoadConfig() Implements IBusiness.LoadConfig
        DAL.LoadConfig()
    End Sub

    Public Function LoadClients() As ClientsCollection Implements IBusiness.LoadClients
        Return DAL.LoadClients
    End Function

    Public Function WriteError(ByVal Message As String, Optional ByVal ErrorID As Long = 0) As Long Implements IBusiness.WriteError
        Return DAL.WriteError(Message, ErrorID)
    End Function

    ''' <summary>
    ''' State is unused, which fits a timer callback signature. Low-balance recipients use list 1
    ''' and service-end recipients use list 2, and a negative threshold skips that list. One message
    ''' object is reused with only To replaced per recipient. Addresses are marked sent in a single
    ''' call at the end, so an exception from Send leaves every address unmarked.
    ''' </summary>
    Public Sub NotifyByEmail(ByVal State As Object) Implements IBusiness.NotifyByEmail
        If Settings.SMTP_Server <> "" Then System.Web.Mail.SmtpMail.SmtpServer = Settings.SMTP_Server
        Dim Emails As ArrayList
        Dim ToEmail As String
        Dim SentEmails As New ArrayList
        If Settings.Notif_Credit_Lessthan >= 0 Then
            Emails = DAL.GetEmailsToNotify(1)
            Dim tMsg As System.Web.Mail.MailMessage = LoadMessage("Notify_Balance.xml")
            For Each ToEmail In Emails
                tMsg.To = ToEmail
                System.Web.Mail.SmtpMail.Send(tMsg)
                Trace.WriteLineIf(Settings.LogMode.TraceVerbose, "Email Sent to :" & ToEmail)
                SentEmails.Add(ToEmail)
            Next
        End If
        If Settings.Notif_Days_Befor >= 0 Then
            Emails = DAL.GetEmailsToNotify(2)
            Dim tMsg As System.Web.Mail.MailMessage = LoadMessage("Notify_ServiceEnd.xml")
            For Each ToEmail In Emails
                tMsg.To = ToEmail
                System.Web.Mail.SmtpMail.Send(tMsg)
                Trace.WriteLineIf(Settings.LogMode.TraceVerbose, "Email Sent to :" & ToEmail)
                SentEmails.Add(ToEmail)
            Next
        End If
        DAL.MarkEmailsSent(SentEmails) 'Make all records Notified = True in "Notify_Log"
    End Sub

    ''' <summary>
    ''' Runs three phases in order. First, stale sessions are closed and charged without surcharges,
    ''' using the same fee formula as AccountingStop. Second, users at their time or expiry limit
    ''' are sent disconnects. Third, the database maintenance runs, and the trace is flushed last.
    ''' </summary>
    Public Sub ScheduledMaintenance(ByVal State As Object) Implements IBusiness.ScheduledMaintenance
        'Check for Connected Users whose lastupdate is > twice Acct_Interim_Interval 
        'If VoIP, also check for whether that was disconnected.

        If Settings.Acct_Interim_Interval >= 60 Then
            Dim ColDisc As Collection = DAL.CheckForDisconnectedUsers
            For Each Di As AccountingData In ColDisc
                'Set Disconnect Data
                DAL.SetDisconnect(Di)
                ' SetStop must come before the charge, because the fees and usage split read below
                ' come from the same record afterwards.
                DAL.SetStop(Di)

                If Di.MinuteFee1 + Di.MinuteFee2 + Di.KByteFee > 0 Then
                    Dim Timing As Decimal = If(Settings.BySeconds, 60, 1)
                    Dim bal As Decimal = ((Di.MinuteFee1 / Timing) * Di.Seconds1) + ((Di.MinuteFee2 / Timing) * Di.Seconds2) + (Di.KByteFee * Di.Bandwidth)

                    DAL.UpdateBalance(Di.CustomerID, bal)
                End If
                Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & ": User """ & Di.LoginID & """ was removed from Connected table.")
            Next
        End If

        'Send disconnect packets if any user is at time limit.
        If Settings.DisconnectMessage Then
            Dim ColToDis As Collection = DAL.GetConnectedUsersToCheck
            For Each U As ConnectedInfo In ColToDis
                Dim Client As ClientInfo = Settings.Clients.GetClient(U.NasIP)
                If Client IsNot Nothing AndAlso Client.IncomingPort Then
                    If U.ExpirationDate <= Now Then
                        SendDisconnectMessage(U, Client)
                    ElseIf U.BillingModel = BillingType.Usage Or U.MinuteFee < 0 Or U.MinuteFee2 < 0 Then
                        Dim TimeAllowed As Long = AllowedSeconds(U.Balance, U.StartTime.TimeOfDay _
                                                                    , DateTime.Parse(U.ServiceStart).TimeOfDay _
                                                                    , DateTime.Parse(U.ServiceEnd).TimeOfDay, U.MinuteFee, U.MinuteFee2)
                        ' Elapsed seconds since the recorded session start are compared with the
                        ' seconds the balance buys from that start.
                        Dim ProposedTime As Double = Now.Subtract(U.StartTime).TotalSeconds
                        If ProposedTime > TimeAllowed Then
                            SendDisconnectMessage(U, Client)
                        End If
                    End If
                End If
            Next
        End If

        DAL.RunMaintenance()

        Trace.WriteLineIf(Settings.LogMode.TraceVerbose, vbCrLf & Now & ": Scheduled Maintenance Process Completed.")
        Trace.Flush()

    End Sub

#End Region

#Region "Private Helper Methods"

    ''' <summary>
    ''' Builds a RADIUS attribute as type byte, length byte, then value, with the length counting
    ''' the two header bytes. For example, a 4-byte value gets length 6. Values longer than 253
    ''' bytes overflow the Byte conversion.
    ''' </summary>
    Private Function AttributeBytes(ByVal Code As Integer, ByVal Value As Byte()) As Byte()
        Dim a(1) As Byte
        a(0) = CType(Code, Byte)
        a(1) = CType(Value.Length + 2, Byte)
        Return ByteUtils.MergeArrays(a, Value)
    End Function

    ''' <summary>
    ''' Reads the XML file from the application base directory and maps the root element's children
    ''' named from, subject and body, in any case. Each child of body becomes one line of text. Only
    ''' XmlException is caught and logged, and other exceptions propagate.
    ''' </summary>
    Private Function LoadMessage(ByVal FileName As String) As System.Web.Mail.MailMessage
        Dim xmlParser As New Xml.XmlDocument
        Dim node As Xml.XmlNode
        Dim fieldName As String
        Dim NodeText As Xml.XmlNode
        Try
            xmlParser.Load(AppDomain.CurrentDomain.BaseDirectory & FileName)
        Catch e As Xml.XmlException
            Settings.RadiusLog.WriteEntry(vbCrLf & "Error in LoadMessage: (" & FileName & ")" & Tools.GetAllErrorMessages(e), EventLogEntryType.Error)
        End Try

        LoadMessage = New Web.Mail.MailMessage

        With LoadMessage
            For Each node In xmlParser.DocumentElement.ChildNodes
                fieldName = node.Name.ToLower
                Select Case fieldName
                    Case "from"
                        .From = node.InnerText
                    Case "subject"
                        .Subject = node.InnerText
                    Case "body"
                        For Each NodeText In node.ChildNodes
                            .Body += NodeText.InnerText & Environment.NewLine
                        Next
                End Select
            Next
        End With
    End Function

    ''' <summary>
    ''' Returns how many seconds the balance pays for from CurrentTime. It walks segments of the
    ''' day: the rest of the window at Fee1, or at Fee2 until the window opens or until 23:59:59. It
    ''' recurses across segments, wrapping at midnight. For example, at 0.60 per minute in both
    ''' periods, a window ending 18:00:00, 17:59:00 and a balance of 1.00: 61 seconds cost 0.61,
    ''' leaving 0.39, which buys 39 more seconds, giving 100. A negative fee matches neither branch
    ''' and returns 0, which ends the sum there.
    ''' </summary>
    Private Function AllowedSeconds(ByVal Balance As Decimal, ByVal CurrentTime As TimeSpan, ByVal StartTime As TimeSpan _
                                        , ByVal EndTime As TimeSpan, ByVal Fee1 As Decimal _
                                        , ByVal Fee2 As Decimal, Optional ByVal FreeSeconds As Long = 0) As Long
        Dim FeeNow As Decimal
        Dim AllowedTime, tt As TimeSpan

        If StartTime <= CurrentTime And CurrentTime <= EndTime Then
            FeeNow = Fee1
            AllowedTime = EndTime
        Else
            FeeNow = Fee2
            If StartTime > CurrentTime Then
                AllowedTime = StartTime
            Else
                AllowedTime = New TimeSpan(23, 59, 59)
            End If
        End If

        Dim RemainingSeconds As Long
        If FeeNow > 0 Then
            FeeNow = FeeNow / 60
            tt = AllowedTime.Subtract(CurrentTime)
            ' The +1 counts the segment's final second as well. From 17:59:00 to 18:00:00 gives 61
            ' seconds.
            RemainingSeconds = tt.TotalSeconds + 1
            If RemainingSeconds * FeeNow > Balance Then
                ' Convert.ToInt64 rounds to the nearest whole second, with halves going to even. A
                ' zero balance gives 0.
                RemainingSeconds = Convert.ToInt64(Balance / FeeNow)
                Return RemainingSeconds
            Else
                Balance = Balance - (RemainingSeconds * FeeNow)
                CurrentTime = AllowedTime.Add(TimeSpan.FromSeconds(1))
                ' 23:59:59 plus one second is one whole day, so the day is removed to restart at
                ' 00:00:00 for the next segment.
                If CurrentTime.Days > 0 Then
                    CurrentTime = CurrentTime.Subtract(TimeSpan.FromDays(CurrentTime.Days))
                End If
                RemainingSeconds += AllowedSeconds(Balance, CurrentTime, StartTime, EndTime, Fee1, Fee2)
                Return RemainingSeconds
            End If
        ElseIf FeeNow = 0 Then
            ' A free period counts whole, then what the balance buys after it; a whole day free is no limit.
            RemainingSeconds = AllowedTime.Subtract(CurrentTime).TotalSeconds + 1
            ' FreeSeconds carries the free time already counted across the recursion. Once free
            ' segments cover a whole day (86400 seconds), UInteger.MaxValue is returned as no
            ' limit.
            If FreeSeconds + RemainingSeconds >= 86400 Then Return UInteger.MaxValue
            CurrentTime = AllowedTime.Add(TimeSpan.FromSeconds(1))
            If CurrentTime.Days > 0 Then CurrentTime = CurrentTime.Subtract(TimeSpan.FromDays(CurrentTime.Days))
            Return Math.Min(UInteger.MaxValue, RemainingSeconds + AllowedSeconds(Balance, CurrentTime, StartTime, EndTime, Fee1, Fee2, FreeSeconds + RemainingSeconds))
        End If
    End Function

    ''' <summary>
    ''' Every surcharge whose condition holds is applied. Cents-type values raise both per-minute
    ''' fees, and all other types add to the per-call amount. For example, two matching per-call
    ''' surcharges of 0.10 add 0.20 to PerCall.
    ''' </summary>
    Private Sub CheckSurcharges(ByVal Packet As RadiusPacket, ByRef ServiceID As Integer, ByRef Fee1 As Decimal, ByRef Fee2 As Decimal, ByRef PerCall As Decimal)
        Dim DoApply As Boolean
        Dim Surcharges As Specialized.HybridDictionary = DAL.LoadSurcharges(ServiceID)
        For Each S As Surcharge In Surcharges.Values
            DoApply = EvaluateAttribute(Packet, S.EvalName, S.EvalType, S.EvalValue)

            If DoApply Then
                If S.Type = SurchargeType.Cents Then
                    'Calculate Cents
                    Fee1 += S.Value
                    Fee2 += S.Value
                Else
                    'Calculate PerCall
                    PerCall += S.Value
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An empty attribute name always matches, and a name absent from the packet never matches.
    ''' Equality tests always compare text. Ordering tests compare as doubles when both sides are
    ''' numeric, so "9" is less than "10". An unlisted EvalType leaves the result True.
    ''' </summary>
    Private Function EvaluateAttribute(ByVal Packet As RadiusPacket, ByVal AttribName As String, ByVal EvalType As EvaluationType, ByVal Value As String) As Boolean
        Dim Result As Boolean = True

        If AttribName <> "" Then
            Dim AttrVal As String = CType(Packet.GetAttribValue(AttribName, 0), String)

            If Not IsNothing(AttrVal) Then
                Dim Left As Object = AttrVal, Right As Object = Value
                If IsNumeric(AttrVal) AndAlso IsNumeric(Value) Then Left = CDbl(AttrVal) : Right = CDbl(Value)
                Select Case EvalType
                    Case EvaluationType.EqualTo : If AttrVal = Value Then Result = True Else Result = False
                    Case EvaluationType.NotEqualTo : If AttrVal <> Value Then Result = True Else Result = False
                    Case EvaluationType.LessThan : If Left < Right Then Result = True Else Result = False
                    Case EvaluationType.LessThanOrEqual : If Left <= Right Then Result = True Else Result = False
                    Case EvaluationType.GreaterThan : If Left > Right Then Result = True Else Result = False
                    Case EvaluationType.GreaterThanOrEqual : If Left >= Right Then Result = True Else Result = False
                    Case EvaluationType.Contains : If AttrVal.IndexOf(Value) <> -1 Then Result = True Else Result = False
                    Case EvaluationType.StartsWith : If AttrVal.StartsWith(Value) Then Result = True Else Result = False
                    Case EvaluationType.EndsWith : If AttrVal.EndsWith(Value) Then Result = True Else Result = False
                End Select
            Else
                Result = False
            End If
        Else
            Result = True
        End If

        Return Result
    End Function

    ''' <summary>
    ''' One row per packet, named by its PacketType code, with the first value of each configured
    ''' log column. Absent attributes are added as whatever GetAttribValue returns for them.
    ''' </summary>
    Private Sub LogPacket(ByVal Packet As RadiusPacket, ByVal TargetIP As String)
        Dim cKey As String
        Dim CurrentPacket As PacketData = New PacketData([Enum].GetName(GetType(PacketType), Packet.Code), TargetIP)
        For Each cKey In Settings.LogColumns
            CurrentPacket.Attribs.Add(cKey, Packet.GetAttribValue(cKey, 0))
        Next

        DAL.WritePacketLog(CurrentPacket)
    End Sub

    ''' <summary>
    ''' Sends a Disconnect-Request over UDP to the NAS address at the client's IncomingPort, signed
    ''' with that client's shared secret. The session is marked disconnected only after a send that
    ''' raised no SocketException. On such a failure the session stays recorded as connected and can
    ''' be retried on a later pass.
    ''' </summary>
    Private Sub SendDisconnectMessage(ByVal User As ConnectedInfo, ByVal Client As ClientInfo)
        Dim ID As Byte
        ' The lock on the class type makes the increment and its wrap atomic across instances and
        ' timer threads. After 254 the next identifier is 0.
        SyncLock GetType(Business)
            If PacketID < 254 Then
                PacketID += 1
            Else
                PacketID = 0
            End If
            ID = CByte(PacketID)
        End SyncLock
        Dim RequestAuth(15) As Byte
        Dim DisconnectRequest As New RadiusPacket(PacketType.DisconnectRequest, ID, RequestAuth)
        DisconnectRequest.Secret = System.Text.Encoding.UTF8.GetBytes(Client.Secret)
        DisconnectRequest.SetAttrib(4, User.NasIP, True) 'NAS-IP-Address
        DisconnectRequest.SetAttrib(1, User.LoginID, True) 'User-Name
        If User.IP <> "" Then
            DisconnectRequest.SetAttrib(8, User.IP, True) 'Framed-IP-Address
        End If
        If User.AcctSessionId <> "" Then
            DisconnectRequest.SetAttrib(44, User.AcctSessionId, True) 'Acct-Session-Id
        End If
        ' NasIP must be a literal IP address, because IPAddress.Parse throws on anything else.
        Dim iep As New System.Net.IPEndPoint(Net.IPAddress.Parse(User.NasIP), Client.IncomingPort)
        Dim socket As Net.Sockets.Socket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)

        Try
            DisconnectRequest.SendPacket(socket, iep)
        Catch e As Net.Sockets.SocketException
            Trace.WriteLineIf(Settings.LogMode.TraceError, "Error sending the Disconnect-Message: " & e.Message)
            Exit Sub
        Finally
            socket.Close()
        End Try

        'Set Disconnect Time, Total Usage, and get LoginValues
        DAL.SetDisconnect(New AccountingData(User.LoginID, User.NasIP, User.NASPort, User.IP, User.AcctSessionId, User.StartTime))

        Trace.WriteLineIf(Settings.LogMode.TraceError, vbCrLf & Now & ": Disconnect-Message was sent for user """ & User.LoginID & """")
    End Sub

#End Region

End Class
