''' <summary>
''' Appends time-stamped lines to the debug log next to the program. The lock keeps lines from
''' the servers' socket threads whole.
''' </summary>
Public Class clsDebug
    Public ReadOnly LogFile As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "debug.log")

    Public Sub WriteLine(ByVal sText As String)
        SyncLock Me
            IO.File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & "  " & sText & vbCrLf)
        End SyncLock
    End Sub
End Class
