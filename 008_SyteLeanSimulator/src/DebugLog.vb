Imports System.IO

''' <summary>
''' The lines a run logs, kept in memory for the window and appended to a log file beside the
''' export.
''' </summary>
Public Class DebugLog
    Private ReadOnly _lines As New List(Of String)
    Private ReadOnly _path As String

    Public Sub New(Optional path As String = "PullItemSimulation.log")
        _path = IO.Path.GetFullPath(path)
    End Sub

    Public ReadOnly Property Lines As String()
        Get
            SyncLock _lines
                Return _lines.ToArray()
            End SyncLock
        End Get
    End Property

    Public Sub Add(line As String)
        SyncLock _lines
            _lines.Add(line)
            File.AppendAllText(_path, Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & line & Environment.NewLine)
        End SyncLock
    End Sub
End Class
