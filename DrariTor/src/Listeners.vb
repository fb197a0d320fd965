' Runs two UDP listeners for RADIUS, one on the authentication port and one on the accounting
' port, each bound to the configured server address or to the host's first resolved address.
' StartListening blocks its thread in a loop that posts one asynchronous receive at a time and
' waits on allDone. ReceiveFrom_Callback sets allDone, ends the receive and hands the datagram to
' a RadiusRequest on a new thread. StopListening sets Stopped and signals allDone, so the loop
' ends and the socket is closed. Bind and receive failures are written to the event log and
' retried on a new socket.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Diagnostics.Trace
Imports System.Security.Cryptography
Imports System.Net.Dns
Imports Melretro.RADIUS.Common
Imports Melretro.RADIUS.Common.Tools
Imports SecurityGlobal = Melretro.RADIUS.Common.Security

Class Listeners
    ''' <summary>
    ''' Carries the socket and a fresh buffer for one pending receive; the buffer is declared with
    ''' upper bound BUFFER_SIZE, so it has 2049 elements, but a receive fills at most the first
    ''' 2048.
    ''' </summary>
    Public Class StateObject
        Public workSocket As Socket = Nothing
        Public Const BUFFER_SIZE As Integer = 2048
        Public buffer(BUFFER_SIZE) As Byte
    End Class

    Public Class AuthListener
        ''' <summary>
        ''' The loop resets this before each receive; the callback or StopListening sets it, which
        ''' releases the loop's wait.
        ''' </summary>
        Public allDone As New ManualResetEvent(False)
        Public Stopped As Boolean

        Sub StartListening()
            Dim MyMD5 As New MD5CryptoServiceProvider
            SecurityGlobal.Signal = MyMD5.ComputeHash(System.Text.Encoding.ASCII.GetBytes("okgoahead"))
            MyMD5 = Nothing

            Dim ipHostInfo As IPHostEntry = Resolve(GetHostName())
            Dim localEP As IPEndPoint
            Dim listener As Socket
            Dim serverAddress As IPAddress

            ' An empty ServerIP falls back to the first address resolved for the local host name;
            ' otherwise the setting must parse as an IP address, or Parse throws before the loop
            ' starts.
            If Settings.ServerIP = "" Then
                serverAddress = ipHostInfo.AddressList(0)
            Else
                serverAddress = IPAddress.Parse(Settings.ServerIP)
            End If
            WriteLine("RADIUS will listen on " & serverAddress.ToString & " , Port " & Settings.Auth_Port.ToString)
            Flush()
            localEP = New IPEndPoint(serverAddress, Settings.Auth_Port)
            listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            Dim iep As New IPEndPoint(IPAddress.Any, Settings.Auth_Port)
            ' This endpoint only satisfies BeginReceiveFrom's signature; the callback builds its
            ' own endpoint to learn the real sender.
            Dim senderRemote As EndPoint = iep

            ' After any failure other than an interrupt, the error is logged, the socket is
            ' replaced and binding is tried again after a pause.
            While Not Stopped
                Try
                    listener.Bind(localEP)

                    While Not Stopped
                        ' Reset, post, then wait: only one receive is outstanding at a time, and
                        ' the next one is posted as soon as the callback signals.
                        allDone.Reset()
                        Dim state As StateObject = New StateObject
                        state.workSocket = listener

                        listener.BeginReceiveFrom(state.buffer, 0, StateObject.BUFFER_SIZE, SocketFlags.None, senderRemote, _
                            New AsyncCallback(AddressOf ReceiveFrom_Callback), state)

                        allDone.WaitOne()
                    End While
                Catch te As ThreadInterruptedException
                    Exit While
                Catch ex As Exception
                    Try
                        Dim Msg As String = GetAllErrorMessages(ex)
                        Msg &= vbCrLf & "LocalEndPoint = " & localEP.Address.ToString & ":" & localEP.Port.ToString
                        Settings.RadiusLog.WriteEntry(Msg, EventLogEntryType.Error)
                        ' A closed socket can't be bound again, so a new one replaces it and the
                        ' next pass of the outer loop binds that one.
                        If listener.Connected Then listener.Shutdown(SocketShutdown.Both)
                        listener.Close()
                        listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    Finally
                        ' The reset stops an earlier Set from a callback from cutting the pause
                        ' short, while StopListening's Set still ends it.
                        allDone.Reset()
                        ' Binding is tried again after a pause, which StopListening ends.
                        If Not Stopped Then allDone.WaitOne(5000)
                    End Try
                End Try
            End While

            Try
                listener.EndReceiveFrom(Nothing, senderRemote)
            Catch ex As Exception
            End Try

            listener.Close()
        End Sub

        ''' <summary>
        ''' Setting allDone first lets the listening loop post the next receive while this datagram
        ''' is still being handled.
        ''' </summary>
        Sub ReceiveFrom_Callback(ByVal ar As IAsyncResult)
            ' Signal the main thread to continue.
            allDone.Set()

            ' Get the socket that handles the client request.
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim listener As Socket = state.workSocket
            ' EndReceiveFrom fills this endpoint with the sender's address and port, and it is
            ' passed on to RadiusRequest.
            Dim iep As New IPEndPoint(IPAddress.Any, 0)
            Dim senderRemote As EndPoint = iep
            Dim read As Integer

            Try
                ' End the receive operation
                read = listener.EndReceiveFrom(ar, senderRemote)
            Catch ex As ThreadInterruptedException
                Exit Sub
            Catch ex As ObjectDisposedException
                ' StopListening closed the socket under this receive.
                Exit Sub
            Catch ex As SocketException
                ' Only this datagram is lost, because the loop has already been released to post
                ' the next receive.
                Settings.RadiusLog.WriteEntry(GetAllErrorMessages(ex), EventLogEntryType.Error)
                Exit Sub
            End Try

            'Process the Packet
            Dim procObject As New RadiusRequest(state, read, senderRemote)

            ' One new thread is started for each received datagram, so slow processing does not
            ' hold up receiving.
            Dim th As New Thread(New ThreadStart(AddressOf procObject.ProcessPacket))
            th.Start()
        End Sub
        ''' <summary>
        ''' Once Stopped is set, both While conditions fail after the wait is released, and
        ''' StartListening then closes the socket.
        ''' </summary>
        Sub StopListening()
            Stopped = True
            allDone.Set()
        End Sub
    End Class

    ''' <summary>
    ''' Works the same way as AuthListener but on Acc_Port, and it does not set Security.Signal.
    ''' </summary>
    Public Class AccListener
        Public allDone As New ManualResetEvent(False)
        Public Stopped As Boolean

        Sub StartListening()
            Dim ipHostInfo As IPHostEntry = Resolve(GetHostName())
            Dim localEP As IPEndPoint
            Dim listener As Socket
            Dim serverAddress As IPAddress

            If Settings.ServerIP = "" Then
                serverAddress = ipHostInfo.AddressList(0)
            Else
                serverAddress = IPAddress.Parse(Settings.ServerIP)
            End If
            WriteLine("Accounting will listen on " & serverAddress.ToString & " , Port " & Settings.Acc_Port.ToString)
            Flush()
            localEP = New IPEndPoint(serverAddress, Settings.Acc_Port)
            listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

            Dim iep As New IPEndPoint(IPAddress.Any, Settings.Acc_Port)
            Dim senderRemote As EndPoint = iep

            While Not Stopped
                Try
                    listener.Bind(localEP)

                    While Not Stopped
                        allDone.Reset()
                        Dim state As StateObject = New StateObject
                        state.workSocket = listener

                        listener.BeginReceiveFrom(state.buffer, 0, StateObject.BUFFER_SIZE, SocketFlags.None, senderRemote, _
                            New AsyncCallback(AddressOf ReceiveFrom_Callback), state)

                        allDone.WaitOne()
                    End While
                Catch te As ThreadInterruptedException
                    Exit While
                Catch ex As Exception
                    Try
                        Dim Msg As String = GetAllErrorMessages(ex)
                        Msg &= vbCrLf & "LocalEndPoint = " & localEP.Address.ToString & ":" & localEP.Port.ToString
                        Settings.RadiusLog.WriteEntry(Msg, EventLogEntryType.Error)
                        If listener.Connected Then listener.Shutdown(SocketShutdown.Both)
                        listener.Close()
                        listener = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                    Finally
                        allDone.Reset()
                        If Not Stopped Then allDone.WaitOne(5000)
                    End Try
                End Try
            End While

            Try
                listener.EndReceiveFrom(Nothing, senderRemote)
            Catch ex As Exception
            End Try

            listener.Close()
        End Sub

        ''' <summary>
        ''' Accounting datagrams take the same RadiusRequest path as authentication datagrams, with
        ''' the socket carried in state.
        ''' </summary>
        Sub ReceiveFrom_Callback(ByVal ar As IAsyncResult)
            ' Signal the main thread to continue.
            allDone.Set()

            ' Get the socket that handles the client request.
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim listener As Socket = state.workSocket
            Dim iep As New IPEndPoint(IPAddress.Any, 0)
            Dim senderRemote As EndPoint = iep
            Dim read As Integer

            Try
                ' End the receive operation
                read = listener.EndReceiveFrom(ar, senderRemote)
            Catch ex As ThreadInterruptedException
                Exit Sub
            Catch ex As ObjectDisposedException
                ' StopListening closed the socket under this receive.
                Exit Sub
            Catch ex As SocketException
                Settings.RadiusLog.WriteEntry(GetAllErrorMessages(ex), EventLogEntryType.Error)
                Exit Sub
            End Try

            'Process the Packet
            Dim procObject As New RadiusRequest(state, read, senderRemote)

            Dim th As New Thread(New ThreadStart(AddressOf procObject.ProcessPacket))
            th.Start()
        End Sub
        Sub StopListening()
            Stopped = True
            allDone.Set()
        End Sub
    End Class

End Class
