' Stand-in for the Windows Service Control Manager, which Mono lacks on Linux: it installs a service
' executable by what its installers say, and hosts the service as the SCM would: in an AppDomain of
' its own with the executable's folder and .exe.config, OnStart, OnStop and OnCustomCommand called by
' reflection (a new AppDomain each start: Mono aborts unloading one whose sockets were in use, so a
' stopped one stays loaded), and the performance counter categories of its installers created in
' this process. It answers the ServiceController and PerformanceCounter of stubs/ServiceControl/Client
' on a loopback port, a line a request: STATUS, START, STOP, COMMAND n, COUNTER category|counter.
Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.Net
Imports System.Net.Sockets
Imports System.ServiceProcess

Namespace ServiceControl

Public Module ServiceHost

    ''' <summary>
    ''' "install service.exe [port]" records the service that the executable's ServiceInstaller names;
    ''' "run name" hosts it and starts it.
    ''' </summary>
    Public Sub Main(ByVal Args() As String)
        If Args.Length > 1 AndAlso Args(0) = "install" Then
            Install(IO.Path.GetFullPath(Args(1)), If(Args.Length > 2, CInt(Args(2)), 5001))
        ElseIf Args.Length > 1 AndAlso Args(0) = "run" Then
            Dim Hosted As New Host(Args(1))
            Hosted.Answer("START")
            Hosted.Listen()
        Else
            Console.WriteLine("usage: ServiceHost.exe install service.exe [port] | run name")
        End If
    End Sub

    ''' <summary>
    ''' The executable's installers, as the install tool finds them: types marked RunInstaller(True).
    ''' </summary>
    Friend Function Installers(ByVal Exe As Reflection.Assembly) As IEnumerable(Of Installer)
        Return Exe.GetTypes.Where(Function(T) GetType(Installer).IsAssignableFrom(T) AndAlso T.GetCustomAttributes(GetType(RunInstallerAttribute), False).Cast(Of RunInstallerAttribute).Any(Function(A) A.RunInstaller)) _
                  .SelectMany(Function(T) CType(Activator.CreateInstance(T), Installer).Installers.Cast(Of Installer))
    End Function

    Public Sub Install(ByVal Exe As String, ByVal Port As Integer)
        For Each Service As ServiceInstaller In Installers(Reflection.Assembly.LoadFrom(Exe)).OfType(Of ServiceInstaller)
            Dim Lines As List(Of String) = Registry.Services.Where(Function(S) S(0) <> Service.ServiceName).Select(Function(S) String.Join(vbTab, S)).ToList
            Lines.Add(Service.ServiceName & vbTab & Exe & vbTab & Port)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Registry.File))
            IO.File.WriteAllLines(Registry.File, Lines)
            Console.WriteLine("Installed " & Service.ServiceName & " (" & Exe & ") on port " & Port)
        Next
    End Sub

End Module

''' <summary>
''' One installed service and its status.
''' </summary>
Public Class Host
    Private ReadOnly Name, Exe As String
    Private ReadOnly Port As Integer
    Private Runner As Runner
    Private Listener As TcpListener
    Public Domain As AppDomain
    Public Status As String = "Stopped"

    Public Sub New(ByVal ServiceName As String)
        Dim Entry() As String = Registry.Services.Single(Function(S) S(0) = ServiceName)
        Name = Entry(0)
        Exe = Entry(1)
        Port = CInt(Entry(2))
    End Sub

    ''' <summary>
    ''' Answers requests on 127.0.0.1:port until Close, each connection on its own thread.
    ''' </summary>
    Public Sub Listen()
        Listener = New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine(Name & ": " & Status & ", listening on 127.0.0.1:" & Port)
        Do
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch ex As SocketException
                Exit Sub ' closed
            End Try
            Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                        Using Connection As TcpClient = Client, Reader As New IO.StreamReader(Connection.GetStream), Writer As New IO.StreamWriter(Connection.GetStream)
                                                            Writer.WriteLine(Answer(Reader.ReadLine()))
                                                        End Using
                                                    End Sub)
        Loop
    End Sub

    Public Sub Close()
        Listener.Stop()
    End Sub

    Public Function Answer(ByVal Request As String) As String
        Dim Parts() As String = (Request & " ").Split(New Char() {" "c}, 2)
        Try
            Select Case Parts(0)
                Case "STATUS"
                Case "START" : If Status = "Stopped" Then Start()
                Case "STOP" : If Status = "Running" Then [Stop]()
                Case "COMMAND" : Runner.Run("OnCustomCommand", CInt(Parts(1)))
                Case "COUNTER" : Return If(Runner Is Nothing, 0, Runner.NextValue(Parts(1).Trim)).ToString(Globalization.CultureInfo.InvariantCulture)
            End Select
        Catch ex As Exception
            Console.WriteLine(Name & ": " & Request & " failed: " & ex.ToString)
        End Try
        Return Status
    End Function

    Private Sub Start()
        Status = "StartPending"
        Dim Setup As New AppDomainSetup
        Setup.ApplicationBase = IO.Path.GetDirectoryName(Exe) & "/"
        Setup.ConfigurationFile = Exe & ".config"
        Domain = AppDomain.CreateDomain(Name, Nothing, Setup)
        Try
            Runner = CType(Domain.CreateInstanceFromAndUnwrap(GetType(Runner).Assembly.Location, GetType(Runner).FullName), Runner)
            Runner.Start(Exe, Name)
            Status = "Running"
        Catch
            Runner = Nothing
            Status = "Stopped"
            Throw
        End Try
    End Sub

    Private Sub [Stop]()
        Status = "StopPending"
        Try
            Runner.Run("OnStop")
        Finally
            Runner = Nothing
            Status = "Stopped"
        End Try
    End Sub
End Class

''' <summary>
''' Lives in the service's AppDomain and calls the service there.
''' </summary>
Public Class Runner
    Inherits MarshalByRefObject
    Private Service As ServiceBase
    Private ReadOnly Counters As New Hashtable

    Public Sub Start(ByVal Exe As String, ByVal Name As String)
        Dim Assembly As Reflection.Assembly = Reflection.Assembly.Load(Reflection.AssemblyName.GetAssemblyName(Exe))
        For Each Counters As PerformanceCounterInstaller In Installers(Assembly).OfType(Of PerformanceCounterInstaller)
            If Not PerformanceCounterCategory.Exists(Counters.CategoryName) Then PerformanceCounterCategory.Create(Counters.CategoryName, Counters.CategoryHelp, Counters.CategoryType, Counters.Counters)
        Next
        Service = Assembly.GetTypes.Where(Function(T) GetType(ServiceBase).IsAssignableFrom(T)).Select(Function(T) CType(Activator.CreateInstance(T), ServiceBase)).Single(Function(S) S.ServiceName = Name)
        Run("OnStart", New Object() {New String() {}})
    End Sub

    Public Sub Run(ByVal Method As String, ByVal ParamArray Args() As Object)
        Try
            GetType(ServiceBase).GetMethod(Method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Service, Args)
        Catch ex As Reflection.TargetInvocationException
            Throw ex.InnerException
        End Try
    End Sub

    ''' <summary>
    ''' The counter's next value, read as CallaVel reads it; "category|counter". Each counter is kept, so
    ''' that a rate is taken between two reads.
    ''' </summary>
    Public Function NextValue(ByVal CategoryCounter As String) As Single
        If Not Counters.Contains(CategoryCounter) Then Counters(CategoryCounter) = New PerformanceCounter(CategoryCounter.Split("|"c)(0), CategoryCounter.Split("|"c)(1))
        Return CType(Counters(CategoryCounter), PerformanceCounter).NextValue
    End Function
End Class

End Namespace
