' Trace listener that appends all trace output to a daily log file in a Log folder under the
' application base directory. Before each write, the name built from today's date is compared with
' the open file's name. When the date has changed, the writer is closed and a new one is opened,
' so each day's entries land in their own file.
Imports System.IO
Imports System.Diagnostics

Public Class File_Trace_Listener
    Inherits TraceListener

    Private _LogFolder As String
    Private _CurrentFileName As String
    Private _LogFile As StreamWriter

    Public ReadOnly Property LogFolder() As String
        Get
            Return _LogFolder
        End Get
    End Property

    Public ReadOnly Property CurrentFileName() As String
        Get
            Return _CurrentFileName
        End Get
    End Property

    Public Sub New(ByVal name As String)
        Me.Name = name
        Me._LogFolder = AppDomain.CurrentDomain.BaseDirectory & "Log"
        If Not Directory.Exists(LogFolder) Then Directory.CreateDirectory(LogFolder)
        _LogFile = GetOpenLogFile()
    End Sub

    Public Overrides Sub Write(ByVal message As String)
        CheckLatestFileName()
        _LogFile.Write(message)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        CheckLatestFileName()
        _LogFile.WriteLine(message)
    End Sub

    Public Overrides Sub Flush()
        _LogFile.Flush()
        MyBase.Flush()
    End Sub

    Public Overrides Sub Close()
        _LogFile.Flush()
        _LogFile.Close()
        MyBase.Close()
    End Sub

    Public Sub DeleteCurrentFile()
        Me.Close()
        If File.Exists(_CurrentFileName) Then
            File.Delete(_CurrentFileName)
        End If
        _LogFile = GetOpenLogFile()
    End Sub

    Private Function GetOpenLogFile() As StreamWriter
        _CurrentFileName = GetLatestFileName()
        ' The second argument opens the file in append mode, so a restart on the same day adds to
        ' the existing entries.
        Return New StreamWriter(_CurrentFileName, True)
    End Function

    Private Function GetLatestFileName() As String
        ' The name changes only when the local date changes, so the switch to a new file happens
        ' on the first write after midnight.
        Return LogFolder & "\" & Now.ToString("yyyy-MM-dd") & ".log"
    End Function

    Private Sub CheckLatestFileName()
        If _CurrentFileName <> GetLatestFileName() Then
            Close()
            _LogFile = GetOpenLogFile()
        End If
    End Sub
End Class
