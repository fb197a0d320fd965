' Wraps the service's SQL Server reads and writes behind one class that reads a connection string
' once in its constructor. Each method then opens its own connection, runs one command and closes
' the connection in a Finally block. Load methods fill the shared Settings, the client collection
' and the attribute and surcharge dictionaries. GetLoginInfo supplies login data, and
' SetConnectedInfo, SetInterim, SetDisconnect and SetStop record each stage of a session, while
' other methods handle balances, notifications, error and packet logging, and housekeeping. An
' exception raised inside a method's Try is logged through Settings.RadiusLog, and the method
' returns what it had built so far or its type's default. Values reach the database either as
' command parameters or as text joined into the command.
Imports System.Data.SqlClient
Imports Melretro.RADIUS.Common
Imports System.Configuration
Imports System.Collections.Specialized
Imports System.Data

''' <summary>
'''This class performs all database access
''' </summary>
''' <remarks>  </remarks>

Public Class DataAccess

    ''' <summary>
    ''' Connection string read once from the application settings; every method builds a fresh
    ''' SqlConnection from it, so one instance serves all calls without holding a connection open
    ''' between them.
    ''' </summary>
    Private strConn As String
    Sub New()
        Dim ar As New AppSettingsReader
        ' AppSettingsReader raises an exception when the ConnectionString key is absent, so a
        ' missing entry fails construction rather than the first query.
        strConn = ar.GetValue("ConnectionString", GetType(String)).ToString
        ar = Nothing
    End Sub

    ''' <summary>
    ''' Load the client info collection that contains all access devices information
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadClients() As ClientsCollection

        Dim cnn As New SqlConnection(strConn)
        ' Columns are read by name, so the Clients table must expose IP, Secret and IncomingPort.
        Dim Cmd As New SqlCommand("SELECT IP,Secret,IncomingPort FROM Clients", cnn)

        ' The collection is created before the Try, so the caller always gets an object; if a row
        ' fails midway it holds only the rows read before the failure.
        LoadClients = New ClientsCollection
        Try

            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            Do While reader.Read
                ' The key is the raw IP column value, while the ClientInfo gets the IP, secret and
                ' port after conversion through Conv.
                LoadClients.Add(reader("IP"), New ClientInfo(Conv.ConvStr(reader("IP")), Conv.ConvStr(reader("Secret")), Conv.ConvInt(reader("IncomingPort"))))
            Loop

        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in LoadClients: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
            ' Besides logging, the exception is kept in Settings.LoadException where other code
            ' can see that loading failed; LoadConfig writes the same field, so whichever of the
            ' two fails last is the one kept.
            Settings.LoadException = ex
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    '''Retrieves information that relates to a specific user.
    ''' </summary>
    ''' <param name="Info"></param>
    ''' <remarks></remarks>
    Public Sub GetLoginInfo(ByRef Info As LoginInfo)

        ' The VoIP flag is placed straight into the command text as 1 or 0, while the login and
        ' dialed number go as parameters.
        Dim sQuery As String = "GetLoginInfo @LoginID," & IIf(Info.VoIP, 1, 0) & ",@DialedNumber"
        Dim cnn As New SqlConnection(strConn)
        Dim Cmd As New SqlCommand(sQuery, cnn)
        ' If(..., "") sends an empty string when the property is Nothing, so each parameter always
        ' carries a value.
        Cmd.Parameters.AddWithValue("@LoginID", If(Info.LoginID, ""))
        Cmd.Parameters.AddWithValue("@DialedNumber", If(Info.DialedNumber, ""))
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            ' Only the first row is read; no row means an unknown login, reported by blanking
            ' Info.LoginID further down.
            If reader.Read Then
                'Service has been deleted, return, the user will be denied
                If reader("CustomerID") Is DBNull.Value Then
                    Info.LoginID = ""
                    ' The connection is closed before Exit Sub; Finally still runs afterward and
                    ' skips its own Close because the state is already Closed.
                    If Not cnn.State = ConnectionState.Closed Then cnn.Close()
                    Exit Sub
                End If
                ' Each CInt, CStr, CBool, CDec and CDate throws on a DBNull column, and the
                ' exception is caught below, so Info keeps the fields copied before the failing
                ' one. For example, a null MaxConn leaves CustomerID, Password and Disable set but
                ' MaxConn and everything after it unchanged.
                Info.CustomerID = CInt(reader("CustomerID"))
                Info.Password = CStr(reader("Password"))
                Info.Disable = CBool(reader("Disable"))
                Info.MaxConn = CInt(reader("MaxConn"))
                Info.EndDate = CDate(reader("EndDate"))
                Info.Connections = CInt(reader("Connections"))
                Info.Balance = CDec(reader("Balance"))
                Info.ServiceID = CInt(reader("ServiceID"))
                'Service has been deleted, return, the user will be denied
                If Info.ServiceID = 0 Then
                    ' On a zero ServiceID the customer fields above are already set, LoginID stays
                    ' as given, and the service fields from EAPType onward keep their prior
                    ' values.
                    If Not cnn.State = ConnectionState.Closed Then cnn.Close()
                    Exit Sub
                End If
                Info.EAPType = CInt(reader("EAPType"))
                Info.BillingModel = CInt(reader("BillingModel"))
                Info.StartTime = CStr(reader("StartTime"))
                Info.EndTime = CStr(reader("EndTime"))
                Info.MinuteFee = CDec(reader("MinuteFee"))
                Info.MinTime = CInt(reader("MinTime"))
                Info.MinTime2 = CInt(reader("MinTime2"))
                Info.KByteFee = CDec(reader("KByteFee"))
                Info.MinuteFee2 = CDec(reader("MinuteFee2"))
                Info.ServiceDisable = CBool(reader("ServiceDisable"))
                Info.IP = CStr(reader("IP"))
                Info.EnableSurcharges = CBool(reader("EnableSurcharges"))
            Else
                ' A blank LoginID is how both the no-row case and the null-CustomerID case tell
                ' the caller the login was not found.
                Info.LoginID = ""
            End If

        Catch ex As Exception
            ' The failure is only logged; the caller learns of it solely from the state Info was
            ' left in.
            Settings.RadiusLog.WriteEntry("Error in GetLoginInfo: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            Cmd.Dispose()
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Inserts a connection entry
    ''' </summary>
    ''' <param name="Info">Accounting Entry related to the new connection. It contains connection start time</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetConnectedInfo(ByVal Info As AccountingData) As Integer
        Dim cnn As New SqlConnection(strConn)
        ' The start time goes into the text as a quoted yyyyMMdd HH:mm:ss.fff literal, a form SQL
        ' Server reads the same way under any language or date-format setting; a start of
        ' 2:07:09.25 PM gives the time part 14:07:09.250.
        Dim Cmd As New SqlCommand("SetConnectedInfo @LoginID,@NasIP,@NasPort,@IP,@AcctSessionId,'" & Info.StartTime.ToString("yyyyMMdd HH:mm:ss.fff") & "'", cnn)
        Cmd.Parameters.AddWithValue("@LoginID", If(Info.LoginID, ""))
        Cmd.Parameters.AddWithValue("@NasIP", If(Info.NasIP, ""))
        Cmd.Parameters.AddWithValue("@NasPort", If(Info.NasPort, ""))
        Cmd.Parameters.AddWithValue("@IP", If(Info.IP, ""))
        Cmd.Parameters.AddWithValue("@AcctSessionId", If(Info.AcctSessionId, ""))
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            ' ExecuteNonQuery returns the row count the procedure reports; after a logged
            ' exception control falls past the Try and the function returns 0, the Integer
            ' default.
            Return Cmd.ExecuteNonQuery
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in SetConnectedInfo: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts or Updates a connection accounting entry. If BySeconds = True then TotalTime is the total time of the connection in seconds 
    ''' otherwise it is the total time in minutes. If the method updated the entry then returnValue  = Info.BySeconds
    ''' </summary>
    ''' <param name="Info">Accounting Entry Related to the connection to write to DataBase</param>
    ''' <returns>If this value <> 1 then a new record has been inseted into Accounting table. See remarks</returns>
    ''' <remarks></remarks>
    Public Function SetInterim(ByVal Info As AccountingData) As Integer

        Dim cnn As New SqlConnection(strConn)
        ' TotalTime, OutOctets and InOctets are placed in the text as quoted strings in that
        ' order, so output octets come before input octets. CInt(Info.BySeconds) * -1 turns True,
        ' which VB converts to -1, into 1, and turns False into 0.
        Dim Cmd As New SqlCommand("SetInterim @LoginID,@NasIP,@NasPort,@AcctSessionId,'" & _
        Info.TotalTime & "','" & Info.OutOctets & "','" & Info.InOctets & "','" & Info.StartTime.ToString("yyyyMMdd HH:mm:ss.fff") & "'," & CInt(Info.BySeconds) * -1, cnn)
        Cmd.Parameters.AddWithValue("@LoginID", If(Info.LoginID, ""))
        Cmd.Parameters.AddWithValue("@NasIP", If(Info.NasIP, ""))
        Cmd.Parameters.AddWithValue("@NasPort", If(Info.NasPort, ""))
        Cmd.Parameters.AddWithValue("@AcctSessionId", If(Info.AcctSessionId, ""))
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            ' As in SetConnectedInfo, a logged exception makes the function return 0.
            Return Cmd.ExecuteNonQuery
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in SetInterim: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try

    End Function
    ''' <summary>
    ''' Marks a connection as disconnected. This happens when there is no interim packets received in a given period of time.
    ''' </summary>
    ''' <param name="Info">Accounting Entry Related to the connection to write to DataBase</param>
    ''' <returns>If this value <> 1 then no record has been modified in the Accounting table.</returns>
    ''' <remarks></remarks>
    Public Function SetDisconnect(ByVal Info As AccountingData) As Integer

        Dim cnn As New SqlConnection(strConn)
        ' Unlike SetInterim, TotalTime is appended unquoted as a number, and no octet counts or
        ' BySeconds flag are sent.
        Dim Cmd As New SqlCommand("SetDisconnect @LoginID,@NasIP,@NasPort,@AcctSessionId,'" & Info.StartTime.ToString("yyyyMMdd HH:mm:ss.fff") & "'," & Info.TotalTime, cnn)
        Cmd.Parameters.AddWithValue("@LoginID", If(Info.LoginID, ""))
        Cmd.Parameters.AddWithValue("@NasIP", If(Info.NasIP, ""))
        Cmd.Parameters.AddWithValue("@NasPort", If(Info.NasPort, ""))
        Cmd.Parameters.AddWithValue("@AcctSessionId", If(Info.AcctSessionId, ""))
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            Return Cmd.ExecuteNonQuery
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in SetDisconnect: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try

    End Function

    ''' <summary>
    ''' Called when a connection is stopped, usually happens when the Access devices sends a stop packet or 
    ''' when the user requests disconnection.
    ''' </summary>
    ''' <param name="Info">AccountingData object</param>
    ''' <remarks></remarks>
    Public Sub SetStop(ByRef Info As AccountingData)

        Dim cnn As New SqlConnection(strConn)
        ' VoIP becomes 1 or 0 through the same CInt(...) * -1 conversion as BySeconds.
        ' TerminationCause, TotalTime and both octet counts are written unquoted, and only the
        ' string fields go as parameters.
        Dim Cmd As New SqlCommand("SetStop @LoginID," & CInt(Info.VoIP) * -1 & ",@DialedNumber,@CallingStationID,@IP,@AcctSessionId," & Info.TerminationCause & "," & Info.TotalTime & "," & _
                Info.OutOctets & "," & Info.InOctets & ",'" & Info.StartTime.ToString("yyyyMMdd HH:mm:ss.fff") & "'," & CInt(Info.BySeconds) * -1, cnn)
        Cmd.Parameters.AddWithValue("@LoginID", If(Info.LoginID, ""))
        Cmd.Parameters.AddWithValue("@DialedNumber", If(Info.DialedNumber, ""))
        Cmd.Parameters.AddWithValue("@CallingStationID", If(Info.CallingStationID, ""))
        Cmd.Parameters.AddWithValue("@IP", If(Info.IP, ""))
        Cmd.Parameters.AddWithValue("@AcctSessionId", If(Info.AcctSessionId, ""))
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            'Update the user's credit and send information back to caller 
            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            'just in case the user was deleted amidst all the fun. :-) (unlikely ....)
            If reader.Read Then
                ' A null CustomerID leaves Info exactly as the caller passed it, as does a call
                ' that returns no row.
                If reader("CustomerID") Is DBNull.Value Then
                    If Not cnn.State = ConnectionState.Closed Then cnn.Close()
                    Exit Sub
                End If
                ' Info is ByRef, so these billing values from the procedure reach the caller; a
                ' DBNull in any column throws, is logged, and leaves the fields after it
                ' unchanged.
                Info.CustomerID = CInt(reader("CustomerID"))
                Info.ServiceID = CInt(reader("ServiceID"))
                Info.Bandwidth = CInt(reader("Bandwidth"))
                Info.KByteFee = CDec(reader("KByteFee"))
                Info.Seconds1 = CInt(reader("Seconds1"))
                Info.Seconds2 = CInt(reader("Seconds2"))
                Info.MinuteFee1 = CDec(reader("MinuteFee1"))
                Info.MinuteFee2 = CDec(reader("MinuteFee2"))
                Info.EnableSurcharges = CBool(reader("EnableSurcharges"))
            End If
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in SetStop: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Updates the user's credit in the database.
    ''' </summary>
    ''' <param name="CustomerID"></param>
    ''' <param name="UsageAmount"></param>
    ''' <remarks></remarks>
    Public Sub UpdateBalance(ByVal CustomerID As Integer, ByVal UsageAmount As Decimal)
        Dim cnn As New SqlConnection(strConn)
        ' Unlike most methods here, this one sets CommandType to StoredProcedure and binds typed
        ' parameters, Int for the customer and Money for the amount, so the decimal needs no text
        ' formatting.
        Dim Cmd As New SqlCommand("DecreaseBalance", cnn)
        Cmd.CommandType = Data.CommandType.StoredProcedure
        Cmd.Parameters.Add("@CustomerID", SqlDbType.Int).Value = CustomerID
        Cmd.Parameters.Add("@UsageAmount", SqlDbType.Money).Value = UsageAmount

        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in UpdateBalance: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Loads custom attributes
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadCustomAttribs(ByVal ServiceID As Long, ByVal CustomerID As Long) As HybridDictionary

        Dim cnn As New SqlConnection(strConn)
        ' A row matches when either its ServiceID or its CustomerID matches, so one result can mix
        ' service-wide and customer-specific attributes, ordered by OrderId; both IDs are written
        ' into the text as numbers.
        Dim cmd As New SqlCommand("SELECT * FROM CustomAttribs WHERE ServiceID=" & ServiceID & " OR CustomerID=" & CustomerID & " ORDER BY OrderId", cnn)
        Dim reader As SqlDataReader
        ' Created before the Try, so an empty dictionary comes back when nothing matches or the
        ' query fails.
        LoadCustomAttribs = New HybridDictionary
        Dim Count As Integer
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            reader = cmd.ExecuteReader()
            Do While reader.Read
                ' Count starts at 0 and is raised before each Add, so the keys run 1, 2, 3 and so
                ' on in OrderId order.
                Count += 1
                ' Enum.Parse turns the EvaluateType text into an EvaluationType, accepting a
                ' member name or its number written as text; an unknown value throws, ends the
                ' loop and leaves only the earlier rows in the dictionary.
                Dim Attrib As New CustomAttrib(CStr(reader("AttribName")), CStr(reader("AttribValue")), CStr(reader("EvaluateAttribName")), CInt([Enum].Parse(GetType(EvaluationType), CStr(reader("EvaluateType")))), CStr(reader("EvaluateValue")))
                LoadCustomAttribs.Add(Count, Attrib)
            Loop
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in LoadCustomAttribs: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads surcharges
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function LoadSurcharges(ByVal ServiceID As Long) As HybridDictionary

        Dim cnn As New SqlConnection(strConn)
        ' Same shape as LoadCustomAttribs but filtered on ServiceID alone; keys again run from 1
        ' in OrderId order.
        Dim cmd As New SqlCommand("SELECT * FROM Surcharges WHERE ServiceID=" & ServiceID & " ORDER BY OrderId", cnn)
        Dim reader As SqlDataReader
        LoadSurcharges = New HybridDictionary
        Dim Count As Integer
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            reader = cmd.ExecuteReader()
            Do While reader.Read
                Count += 1
                ' SurchargeType is passed as a plain integer while EvaluateType goes through
                ' Enum.Parse; a DBNull in any column throws and stops loading at that row.
                Dim Surcharge As New Surcharge(CDec(reader("Surcharge")), CInt(reader("SurchargeType")), CStr(reader("EvaluateAttribName")), CInt([Enum].Parse(GetType(EvaluationType), CStr(reader("EvaluateType")))), CStr(reader("EvaluateValue")))
                LoadSurcharges.Add(Count, Surcharge)
            Loop
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in LoadSurcharges: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally

            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Write the attribs included in a Radius packet. Works in debug mode only.
    ''' </summary>
    ''' <param name="LogData">PacketData object</param>
    ''' <remarks></remarks>
    Public Sub WritePacketLog(ByVal LogData As PacketData)

        Dim cnn As New SqlConnection(strConn)
        ' Builds one INSERT whose columns are Date, PacketType and TargetIP plus one column per
        ' attribute key, so PacketLog needs a column named after every attribute that can appear.
        Dim Str As String = "INSERT INTO PacketLog ([Date],PacketType,TargetIP"
        Dim key As String
        Dim Index As Integer
        For Each key In LogData.Attribs.Keys
            ' Each key is wrapped in brackets with any ] inside doubled, which is how SQL Server
            ' escapes a bracketed identifier; a key a]b becomes [a]]b].
            Str &= ",[" & Replace(key, "]", "]]") & "]"
        Next
        ' The timestamp, packet type name and target IP are written as quoted literals; the
        ' attribute values follow as parameters.
        Str &= ") VALUES ('" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "','" & LogData.PacketTypeName & "','" & LogData.TargetIP & "'"

        For Each key In LogData.Attribs.Keys
            ' Index starts at 0, so two attributes give the placeholders @Attrib0 and @Attrib1.
            Str &= ",@Attrib" & Index
            Index += 1
        Next
        Str &= ")"
        Dim Cmd As New SqlCommand(Str, cnn)
        ' Index is reset so the parameter names match the placeholders. All three loops walk
        ' Attribs.Keys and rely on the same order each time, pairing the first key's column with
        ' @Attrib0, the second with @Attrib1, and so on.
        Index = 0
        For Each key In LogData.Attribs.Keys
            ' Appending "" turns a Nothing from CStr into an empty string, so every placeholder
            ' gets a value.
            Cmd.Parameters.AddWithValue("@Attrib" & Index, CStr(LogData.Attribs(key)) & "")
            Index += 1
        Next
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in WritePacketLog: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Loads settings from database
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadConfig()

        Dim cnn As New SqlConnection(strConn)
        ' Only the first row of Settings is read; with no row, every Settings value keeps what it
        ' held before the call.
        Dim Cmd As New SqlCommand("Select TOP 1 * from Settings", cnn)

        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            If reader.Read Then

                ' Fields are copied one by one; a DBNull or an unconvertible value throws, so
                ' fields above the failing one are updated and those below are not.
                Settings.ServerIP = CStr(reader("ServerIP"))
                Settings.Auth_Port = CInt(reader("Auth_Port"))
                Settings.Acc_Port = CInt(reader("Acc_Port"))
                Settings.DisconnectMessage = CBool(reader("Enable_Disconnect_Message"))
                Settings.EnableProxy = CBool(reader("Enable_Proxy"))
                Settings.EnableVoIP = CBool(reader("Enable_VoIP"))
                Settings.AllowPAP = CBool(reader("Allow_PAP"))
                Settings.AllowCHAP = CBool(reader("Allow_CHAP"))
                Settings.AllowMSCHAP = CBool(reader("Allow_MSCHAP"))
                Settings.AllowMSCHAP2 = CBool(reader("Allow_MSCHAP2"))
                Settings.AllowEAP_MD5 = CBool(reader("Allow_EAP_MD5"))
                Settings.AllowEAP_TLS = CBool(reader("Allow_EAP_TLS"))
                Settings.AllowEAP_MSCHAP_V2 = CBool(reader("Allow_EAP_MSCHAP_V2"))
                Settings.AllowDIGEST_DRAFT = CBool(reader("Allow_DIGEST_DRAFT"))
                Settings.Enable_MPPE = CBool(reader("Enable_MPPE"))
                Settings.MPPE_Policy = CByte(reader("MPPE_Policy"))
                Settings.MPPE_40 = CBool(reader("MPPE_40"))
                Settings.MPPE_128 = CBool(reader("MPPE_128"))
                Settings.Enable_Notifications = CBool(reader("Enable_Notifications"))
                Settings.SMTP_Server = CStr(reader("SMTP_Server"))
                Settings.Notif_Start_Time = CStr(reader("Notif_Start_Time"))
                Settings.Notif_Days_Befor = CInt(reader("Notif_Days_Befor"))
                Settings.Notif_Credit_Lessthan = CDec(reader("Notif_Credit_Lessthan"))
                Settings.LoadCustomAttributes = CBool(reader("Load_Custom_Attributes"))
                Settings.BySeconds = CBool(reader("By_Seconds"))
                ' Log_Mode holds a TraceLevel member name or number as text; Enum.Parse converts
                ' it, and CInt stores the level as an integer.
                Settings.LogMode.Level = CInt([Enum].Parse(GetType(System.Diagnostics.TraceLevel), CStr(reader("Log_Mode"))))
                Settings.Log_Errors_In_DB = CBool(reader("Log_Errors_In_DB"))
                Settings.Acct_Interim_Interval = CInt(reader("Acct_Interim_Interval"))
                Settings.VoIP_Disconnect_Causes_Charged = CStr(reader("VoIP_Disconnect_Causes_Charged"))
                Settings.VoIP_Check_Password = CBool(reader("VoIP_Check_Password"))
                Settings.VoIP_Call_Origin = CStr(reader("VoIP_Call_Origin"))
                Settings.VoIP_Call_Type = CStr(reader("VoIP_Call_Type"))
            End If

        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in LoadConfig: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
            Settings.LoadException = ex
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes radius communication error to database
    ''' </summary>
    ''' <param name="Message">Error message</param>
    ''' <param name="ErrorID">ErrorID</param>
    ''' <returns>New record ID</returns>
    ''' <remarks></remarks>
    Public Function WriteError(ByVal Message As String, Optional ByVal ErrorID As Long = 0) As Long

        'remove carriage returns
        Message = Replace(Message, vbCrLf, "")
        'message is 100 char
        If Message.Length > 100 Then Message = Left(Message, 97) & "..."

        ' By this point every CR-LF pair has been removed and the message cut to 100 characters: a
        ' 150-character message keeps its first 97 characters plus "...", exactly 100, which fits
        ' the VarChar(100) parameter.
        Dim cnn As New SqlConnection(strConn)
        Dim Cmd As New SqlCommand("WriteLogEntry", cnn)
        Cmd.CommandType = Data.CommandType.StoredProcedure
        Cmd.Parameters.Add("@Message", SqlDbType.VarChar, 100)
        Cmd.Parameters("@Message").Value = Message
        ' ErrorID is 0 when the caller omits it, and it is bound as an Int even though the
        ' argument is a Long.
        Cmd.Parameters.Add("@ErrorID", SqlDbType.Int)
        Cmd.Parameters("@ErrorID").Value = ErrorID
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            ' ExecuteScalar returns the first column of the first row the procedure produces,
            ' taken here as the new record ID; after a logged exception the function returns 0.
            Return CLng(Cmd.ExecuteScalar)
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in WriteError: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Retrieves emails of users to notify
    ''' </summary>
    ''' <returns>ArrayList containing Emails</returns>
    ''' <remarks></remarks>
    Public Function GetEmailsToNotify(ByVal Type As Integer) As ArrayList

        Dim sQuery As String
        ' Type 1 selects low-balance customers and Type 2 selects customers near their end date.
        ' Both require an enabled, undeleted customer with a non-empty email, no email sent yet,
        ' and an EndDate still in the future.
        Select Case Type
            Case 1
                ' The threshold Settings.Notif_Credit_Lessthan is written into the text, and only
                ' services with BillingModel 1 qualify.
                sQuery = "select Email from Customers AS C LEFT JOIN Services AS S ON S.ID = C.ServiceID  " & _
                "where C.Disable=0 AND C.Deleted=0 AND C.Email_Sent=0 AND S.BillingModel=1 AND  Email<>'' AND C.EndDate>getdate() AND C.Balance<" & Settings.Notif_Credit_Lessthan
            Case 2
                ' Only services with a positive Duration qualify; with Notif_Days_Befor set to 5,
                ' a customer is chosen when EndDate falls between now and five days from now.
                sQuery = "select Email from Customers AS C LEFT JOIN Services AS S ON S.ID = C.ServiceID  " & _
                "where C.Disable=0 AND C.Deleted=0 AND C.Email_Sent=0 AND S.Duration>0 AND  Email<>'' AND C.EndDate>getdate() AND C.EndDate< dateadd(d," & _
                Settings.Notif_Days_Befor & ",getdate())"
        End Select

        Dim cnn As New SqlConnection(strConn)
        ' Any Type other than 1 or 2 leaves sQuery as Nothing; running it throws inside the Try,
        ' so the call logs an error and returns an empty list.
        Dim Cmd As New SqlCommand(sQuery, cnn)
        GetEmailsToNotify = New ArrayList

        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            Do While reader.Read
                GetEmailsToNotify.Add(reader("Email"))
            Loop

        Catch ex As Exception
            ' Failures here are logged under the label GetLowBalanceEmails, the text to search for
            ' in the log.
            Settings.RadiusLog.WriteEntry("Error in GetLowBalanceEmails: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function


    ''' <summary>
    ''' Notifications have been sent, update Customer table
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub MarkEmailsSent(ByVal Emails As ArrayList)

        ' An empty list returns at once, since the IN clause below needs at least one item.
        If Emails.Count = 0 Then Exit Sub
        Dim Names(Emails.Count - 1) As String
        For i As Integer = 0 To Emails.Count - 1
            Names(i) = "@Email" & i
        Next
        ' One placeholder per email, so three emails give IN (@Email0,@Email1,@Email2). Each
        ' matching customer gets Email_Sent = 1, which keeps it out of later GetEmailsToNotify
        ' results because both of its queries require Email_Sent = 0.
        Dim sQuery As String = "UPDATE Customers Set Email_Sent=1 WHERE Email IN (" & Join(Names, ",") & ")"
        Dim cnn As New SqlConnection(strConn)
        Dim Cmd As New SqlCommand(sQuery, cnn)
        For i As Integer = 0 To Emails.Count - 1
            Cmd.Parameters.AddWithValue(Names(i), Emails(i))
        Next
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in MarkEmailsSent: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Checks for disconnected users
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CheckForDisconnectedUsers() As Collection

        Dim cnn As New SqlConnection(strConn)
        ' The procedure name is sent as plain command text with the default CommandType; SQL
        ' Server runs a procedure named alone as the first statement of a batch.
        Dim Cmd As New SqlCommand("DisconnectedUsers", cnn)
        Dim Info As AccountingData
        ' The result is a VB Collection, indexed from 1, holding one AccountingData per row.
        CheckForDisconnectedUsers = New Collection
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            Do While reader.Read
                'add accounting record to usage collection
                Info = New AccountingData(reader("LoginID"), reader("NasIP"), reader("NasPort"), reader("IP"), reader("AcctSessionID"), reader("LastUpdated"))
                ' BySeconds comes from the global setting rather than from the row, so the
                ' TotalTime read from the Minutes column below is interpreted according to that
                ' flag.
                Info.BySeconds = Settings.BySeconds
                Info.TotalTime = CInt(reader("Minutes"))
                ' Upload fills InOctets and Download fills OutOctets.
                Info.InOctets = CLng(reader("Upload"))
                Info.OutOctets = CLng(reader("Download"))
                ' Every row gets the same fixed termination cause, 3.
                Info.TerminationCause = 3
                CheckForDisconnectedUsers.Add(Info)

            Loop
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in CheckForDisconnectedUsers: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs maintenance on tables
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RunMaintenance()

        Dim cnn As New SqlConnection(strConn)
        ' Sends the Maintenance procedure name as command text and ignores any result; a failure
        ' is only logged.
        Dim Cmd As New SqlCommand("Maintenance", cnn)
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()
            Cmd.ExecuteNonQuery()
        Catch ex As Exception
            Settings.RadiusLog.WriteEntry("Error in RunMaintenance: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Used like a keep a liv utility
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetConnectedUsersToCheck() As Collection

        Dim cnn As New SqlConnection(strConn)
        ' Read like DisconnectedUsers above, but each column passes through Conv, and the rows
        ' become ConnectedInfo objects in a 1-based Collection.
        Dim Cmd As New SqlCommand("ConnectedUsersToCheck", cnn)
        Dim Info As ConnectedInfo
        GetConnectedUsersToCheck = New Collection
        Try
            If cnn.State <> ConnectionState.Open Then cnn.Open()

            Dim reader As SqlDataReader = Cmd.ExecuteReader()
            Do While reader.Read
                Info = New ConnectedInfo

                Info.LoginID = Conv.ConvStr(reader("LoginID"))
                Info.IP = Conv.ConvStr(reader("IP"))
                Info.NasIP = Conv.ConvStr(reader("NasIP"))
                Info.NASPort = Conv.ConvStr(reader("NasPort"))
                Info.AcctSessionId = Conv.ConvStr(reader("AcctSessionID"))
                Info.StartTime = Conv.ConvDate(reader("StartTime"))
                Info.Balance = Conv.ConvDec(reader("Balance"))
                Info.ServiceStart = Conv.ConvStr(reader("ServiceStart"))
                Info.ServiceEnd = Conv.ConvStr(reader("ServiceEnd"))
                Info.MinuteFee = Conv.ConvDec(reader("MinuteFee"))
                Info.MinuteFee2 = Conv.ConvDec(reader("MinuteFee2"))
                Info.KByteFee = Conv.ConvDec(reader("KbyteFee"))
                Info.ExpirationDate = Conv.ConvDate(reader("ExpirationDate"))
                Info.BillingModel = Conv.ConvInt(reader("BillingModel"))
                GetConnectedUsersToCheck.Add(Info)

            Loop

        Catch ex As Exception
            ' Failures here are logged under the label GetConnectedPrePaidUsers.
            Settings.RadiusLog.WriteEntry("Error in GetConnectedPrePaidUsers: " & Tools.GetAllErrorMessages(ex), EventLogEntryType.Error)
        Finally
            If Not cnn.State = ConnectionState.Closed Then cnn.Close()
        End Try
    End Function
End Class
