' Stand-in for the Windows Service Control Manager's database of installed services, shared by the
' host of stubs/ServiceControl/Host and the ServiceController of stubs/ServiceControl/Client.
Namespace ServiceControl

''' <summary>
''' The services installed into the Service Control Manager stand-in: one a line in a file of the
''' user's application data, name, executable and the host's loopback port, tab-separated.
''' </summary>
Friend Class Registry
    Public Shared ReadOnly File As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ServiceControl", "services")

    Public Shared Function Services() As String()()
        If Not IO.File.Exists(File) Then Return New String()() {}
        Return IO.File.ReadAllLines(File).Where(Function(Line) Line <> "").Select(Function(Line) Line.Split(ControlChars.Tab)).ToArray
    End Function
End Class

End Namespace
