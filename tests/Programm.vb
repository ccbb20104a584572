''' <summary>
''' Runs the program as a user starts it, in the test's own program folder: ini file and database
''' are written fresh before each start.
''' </summary>
Friend Module Programm

    Friend ReadOnly Verzeichnis As String = Class_h.programm_verzeichnis()
    Friend ReadOnly Ini As String = Verzeichnis & "AppLockerLog.ini"
    Friend ReadOnly Datenbank As String = Verzeichnis & "AppLockerLog.mdb"
    Friend ReadOnly LogDatei As String = Verzeichnis & "AppLockerLog.log"
    Friend ReadOnly Samples As String = Verzeichnis & "samples/"

    ''' <summary>
    ''' Texts of the message boxes closed by the program's run, as "caption: text".
    ''' </summary>
    Friend ReadOnly Meldungen As New List(Of String)

    ''' <summary>
    ''' The red line's text while the last message box was open.
    ''' </summary>
    Friend Fehlerzeile As String

    ''' <summary>
    ''' Writes the ini from "key=value" lines (Nothing: no ini), makes an empty database from the
    ''' shipped schema and resets the state that one run leaves behind.
    ''' </summary>
    Friend Sub Vorbereiten(ParamArray xini() As String)
        IO.File.Delete(Ini)
        If Not xini Is Nothing Then
            IO.File.WriteAllLines(Ini, xini)
        End If
        IO.File.Delete(Datenbank)
        Sql(IO.File.ReadAllText(Verzeichnis & "AppLockerLog.sql"))
        If IO.Directory.Exists(Verzeichnis & "logs") Then
            IO.Directory.Delete(Verzeichnis & "logs", True)
        End If
        Allgemein.f = New start
        Allgemein.vstart_abbruch = False
        Allgemein.vtimer_import_start_seconds = 10
        Allgemein.vImport_Directory = ""
        Allgemein.objexcel = Nothing
        Class_h.error_description = ""
        Meldungen.Clear()
    End Sub

    ''' <summary>
    ''' Runs SQL on the database by hand, outside the program.
    ''' </summary>
    Friend Sub Sql(ByVal xsql As String)
        Using xdb As New Mono.Data.Sqlite.SqliteConnection("Data Source=" & Datenbank)
            xdb.Open()
            Using xbefehl As New Mono.Data.Sqlite.SqliteCommand(xsql, xdb)
                xbefehl.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Friend Function Events() As DataTable
        Return class_h_db.db_to_dt("select * from Events order by TimeCreated", True, "")
    End Function

    ''' <summary>
    ''' Starts the program through Allgemein.main; xbedienen runs once the window is shown, as the
    ''' user's hand, and then closes it. Message boxes are answered with OK.
    ''' </summary>
    Friend Sub Starten(Optional ByVal xbedienen As Action = Nothing)
        Dim xfehler As Exception = Nothing
        Dim xtimer As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler xtimer.Tick, AddressOf Dialoge_schliessen
        If Not xbedienen Is Nothing Then
            AddHandler Allgemein.f.Shown,
                Sub()
                    Try
                        xbedienen()
                    Catch ex As Exception
                        xfehler = ex
                    End Try
                    Allgemein.f.Close()
                End Sub
        End If
        Allgemein.main()
        xtimer.Dispose()
        If Not xfehler Is Nothing Then
            Throw New Exception(xfehler.Message, xfehler)
        End If
    End Sub

    Private Sub Dialoge_schliessen(sender As Object, e As EventArgs)
        For Each xform As Form In Application.OpenForms
            If xform.Modal Then
                Dim xtext = xform.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Meldungen.Add(xform.Text & ": " & If(xtext Is Nothing, "", xtext.GetValue(xform)))
                Fehlerzeile = Allgemein.f.status_fehler.Text
                xform.DialogResult = DialogResult.OK
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Places the sample logs of xsamples where the program looks for the logs of computer xname,
    ''' its share \\xname\c$, and runs xaktion; the share is removed afterwards.
    ''' </summary>
    Friend Sub Mit_Computer(ByVal xname As String, ByVal xsamples As String, ByVal xaktion As Action)
        Dim xlogs As String = "/" & xname & "/c$/windows/System32/Winevt/Logs/"
        IO.Directory.CreateDirectory(xlogs)
        Try
            For Each xdatei In IO.Directory.GetFiles(Samples & xsamples)
                IO.File.Copy(xdatei, xlogs & IO.Path.GetFileName(xdatei), True)
            Next
            xaktion()
        Finally
            IO.Directory.Delete("/" & xname, True)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the countdown as the user does, with "Abbrechen".
    ''' </summary>
    Friend Sub Abbrechen()
        Allgemein.f.btn_cancel.PerformClick()
    End Sub

End Module
