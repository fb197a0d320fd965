Imports System.ComponentModel
Imports System.Configuration.Install
Imports System.ServiceProcess

''' <summary>
''' RunInstaller(True) lets the installer tools find and run this class during install and
''' uninstall.
''' </summary>
<RunInstaller(True)> _
Public Class CustomEventLogInstaller
    Inherits Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        ' Call required method for Windows Forms designer support.
        Me.InitializeComponent()
        ' The source is tied to this log, so events written under "DrariTor Server" land in
        ' "DrariTor Server Events". Both names must match the ones the service writes with.
        Dim EventLogInstaller As System.Diagnostics.EventLogInstaller = New System.Diagnostics.EventLogInstaller
        'Set the Event Source.
        EventLogInstaller.Source = "DrariTor Server"
        'Set the Event Log name we will write to.
        EventLogInstaller.Log = "DrariTor Server Events"
        'Add the Event Log Installer component to the 'Installers' collection
        'of the current installer class.
        'So when the user invokes our service project's installer, 'Installers'
        'collection is also called and the registry changes done by this custom
        'Event Log Installer is committed.
        Me.Installers.Add(EventLogInstaller)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class

Public Class DB_Trace_Listener
    Inherits TraceListener

    Public Sub New(ByVal name As String)
        Me.Name = name
    End Sub

    ''' <summary>
    ''' Shared, so every DB_Trace_Listener instance and every thread uses this one chain. It
    ''' starts at 0 and is reset to 0 by WriteLine.
    ''' </summary>
    Private Shared ErrorID As Long

    ''' <summary>
    ''' Each Write stores the ID returned by WriteError and passes it into the next call, so
    ''' successive Write calls share one chained ID until WriteLine ends the chain.
    ''' </summary>
    Public Overrides Sub Write(ByVal message As String)
        ' A new Business object is created for every message, so no state is kept between
        ' calls except ErrorID.
        Dim objBusinessRules As New BusLayer.Business
        ErrorID = objBusinessRules.WriteError(message, ErrorID)
        objBusinessRules = Nothing
    End Sub

    ''' <summary>
    ''' Passes the current chained ID and ignores the return value, then clears the chain so the
    ''' next Write begins a new one.
    ''' </summary>
    Public Overrides Sub WriteLine(ByVal message As String)
        Dim objBusinessRules As New BusLayer.Business
        objBusinessRules.WriteError(message, ErrorID)
        objBusinessRules = Nothing
        ' Nothing on a Long assigns 0, the same value the field holds before the first Write.
        ErrorID = Nothing
    End Sub
End Class

<RunInstaller(True)> _
Public Class MelretroPerformanceCounterInstaller
    Inherits Installer

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Every counter must be added before the category is installed, because the category is
    ''' created together with its counters. Counter names must match the names the service uses
    ''' when updating them.
    ''' </summary>
    Public Sub New()
        ' Call required method for Windows Forms designer support.
        Me.InitializeComponent()
        'Create the installer for our performance counters.
        Dim PerfInstaller As New System.Diagnostics.PerformanceCounterInstaller
        'Specify our performance counter category.
        PerfInstaller.CategoryName = "Melretro RADIUS"

        'create and customize performance counter - Total Requests
        Dim CounterData_vcTotalRequests As New System.Diagnostics.CounterCreationData
        CounterData_vcTotalRequests.CounterName = "Total Requests"
        CounterData_vcTotalRequests.CounterHelp = "Total Number of Requests Received"
        ' NumberOfItems32 shows the raw value as set, limited to 32 bits.
        CounterData_vcTotalRequests.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems32
        PerfInstaller.Counters.Add(CounterData_vcTotalRequests)

        'create and customize performance counter - Total Requests per Second
        Dim CounterData_vcTotalRequestsPerSec As New System.Diagnostics.CounterCreationData
        CounterData_vcTotalRequestsPerSec.CounterName = "Total Requests/Second"
        CounterData_vcTotalRequestsPerSec.CounterHelp = "Number of Requests per Second"
        ' This rate type is fed a running count, and the shown per-second value is taken from
        ' the change between two samples.
        CounterData_vcTotalRequestsPerSec.CounterType = System.Diagnostics.PerformanceCounterType.RateOfCountsPerSecond64
        PerfInstaller.Counters.Add(CounterData_vcTotalRequestsPerSec)

        'create and customize performance counter - Authentication Requests
        Dim CounterData_vcAuthRequests As New System.Diagnostics.CounterCreationData
        CounterData_vcAuthRequests.CounterName = "Authentication Requests"
        CounterData_vcAuthRequests.CounterHelp = "Number of Authentication Requests Received"
        CounterData_vcAuthRequests.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems32
        PerfInstaller.Counters.Add(CounterData_vcAuthRequests)

        'create and customize performance counter - Accounting Requests
        Dim CounterData_vcACctRequests As New System.Diagnostics.CounterCreationData
        CounterData_vcACctRequests.CounterName = "Accounting Requests"
        CounterData_vcACctRequests.CounterHelp = "Number of Accounting Requests Received"
        CounterData_vcACctRequests.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems32
        PerfInstaller.Counters.Add(CounterData_vcACctRequests)

        'create and customize performance counter - Authentication Accepted
        Dim CounterData_vcAuthAccepted As New System.Diagnostics.CounterCreationData
        CounterData_vcAuthAccepted.CounterName = "Authentication Requests Accepted"
        CounterData_vcAuthAccepted.CounterHelp = "Number of Authentication Requests Accepted"
        CounterData_vcAuthAccepted.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems32
        PerfInstaller.Counters.Add(CounterData_vcAuthAccepted)


        'create and customize performance counter - Authentication Rejected
        Dim CounterData_vcAuthRejected As New System.Diagnostics.CounterCreationData
        CounterData_vcAuthRejected.CounterName = "Authentication Requests Rejected"
        CounterData_vcAuthRejected.CounterHelp = "Number of Authentication Requests Rejected"
        CounterData_vcAuthRejected.CounterType = System.Diagnostics.PerformanceCounterType.NumberOfItems32
        PerfInstaller.Counters.Add(CounterData_vcAuthRejected)

        'Add the PerformaceCounterInstaller to our overall Project Installer.
        Me.Installers.Add(PerfInstaller)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Me.components Is Nothing) Then
                Me.components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

End Class
