' Stand-in for System.ServiceProcess.ServiceController and System.Diagnostics.PerformanceCounter as
' CallaVel uses them, which Mono can't serve on Linux: they ask the host of stubs/ServiceControl/Host
' that runs the installed service, on its loopback port.
Imports System.Net.Sockets

Namespace System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
    End Enum

    Public Class ServiceController
        Public ServiceName As String = ""
        Public MachineName As String = "."
        Private Port As Integer

        ''' <summary>
        ''' The installed services of this computer (".", "localhost" or its name); any other throws.
        ''' </summary>
        Public Shared Function GetServices(ByVal MachineName As String) As ServiceController()
            If Not {".", "localhost", Environment.MachineName}.Contains(MachineName, StringComparer.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Cannot open Service Control Manager on computer '" & MachineName & "'.")
            End If
            Return ServiceControl.Registry.Services.Select(Function(S) New ServiceController With {.ServiceName = S(0), .MachineName = MachineName, .Port = CInt(S(2))}).ToArray
        End Function

        ''' <summary>
        ''' Read anew each time; a service whose host doesn't answer is stopped.
        ''' </summary>
        Public ReadOnly Property Status() As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), If(Ask(Port, "STATUS"), "Stopped")), ServiceControllerStatus)
            End Get
        End Property

        Public ReadOnly Property CanStop() As Boolean
            Get
                Return Status = ServiceControllerStatus.Running
            End Get
        End Property

        Public Sub Refresh()
        End Sub

        Public Sub Start()
            Ask(Port, "START")
        End Sub

        Public Sub [Stop]()
            Ask(Port, "STOP")
        End Sub

        Public Sub ExecuteCommand(ByVal Command As Integer)
            Ask(Port, "COMMAND " & Command)
        End Sub

        ''' <summary>
        ''' The host's one-line answer, or Nothing when no host listens on the port.
        ''' </summary>
        Friend Shared Function Ask(ByVal Port As Integer, ByVal Request As String) As String
            Try
                Using Client As New TcpClient("127.0.0.1", Port), Reader As New IO.StreamReader(Client.GetStream), Writer As New IO.StreamWriter(Client.GetStream)
                    Writer.WriteLine(Request)
                    Writer.Flush()
                    Return Reader.ReadLine()
                End Using
            Catch ex As SocketException
                Return Nothing
            End Try
        End Function
    End Class

End Namespace

Namespace ServiceControl

    ''' <summary>
    ''' A counter of the services hosted here, read in the process that runs them.
    ''' </summary>
    Public Class PerformanceCounter
        Private ReadOnly Name As String

        Public Sub New(ByVal CategoryName As String, ByVal CounterName As String)
            Name = CategoryName & "|" & CounterName
        End Sub

        Public Function NextValue() As Single
            For Each Service As String() In Registry.Services
                Dim Value As String = System.ServiceProcess.ServiceController.Ask(CInt(Service(2)), "COUNTER " & Name)
                If Value IsNot Nothing Then Return Single.Parse(Value, Globalization.CultureInfo.InvariantCulture)
            Next
            Return 0
        End Function
    End Class

End Namespace
