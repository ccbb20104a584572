''' <summary>
''' Writes log entries to the log file and the Windows event log. Logging never throws.
''' </summary>
Public Class Class_h_log

    ''' <summary>
    ''' Appends one dated line to vlog_file_name when xfile is True and writes to the Windows event
    ''' log when xeventlog is True. xtable is kept for a log table, which this program does not use.
    ''' </summary>
    Public Shared Sub write_log(ByVal xeventlog As Boolean, ByVal xfile As Boolean, ByVal xtable As Boolean, ByVal xerror As Boolean, ByVal xfunction As String, ByVal xaction As String, ByVal xtext As String)
        Dim xtyp As String = IIf(xerror, "Fehler", "Info")
        If xfile = True Then
            Try
                Dim xzeile As String = Format(Now, "dd.MM.yyyy HH:mm:ss") & vbTab & xtyp & vbTab & xfunction & vbTab & xaction & vbTab & xtext
                System.IO.File.AppendAllText(Allgemein.vlog_file_name, xzeile & vbCrLf)
            Catch ex As Exception
            End Try
        End If
        If xeventlog = True Then
            Try
                EventLog.WriteEntry(Allgemein.vcaption, xfunction & " / " & xaction & ": " & xtext, IIf(xerror, EventLogEntryType.Error, EventLogEntryType.Information))
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
