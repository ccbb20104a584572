''' <summary>
''' Checks the report mail sent after an automatic import, using a minimal SMTP server on the
''' loopback address. Empfangen listens on port 25 while the run executes and records the envelope
''' sender and recipients. It passes the message data to Lesen, which splits headers from body and
''' decodes the body. The shared ini sends from one address to seven To and two CC addresses with an
''' empty subject. The tests compare subject, importance and report text for a clean and a failing
''' import; the last test has no listener, so sending fails.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' What one SMTP session on 127.0.0.1:25 received: sender, recipients, headers and body.
    ''' </summary>
    Private Class Mail
        ''' <summary>
        ''' Address from MAIL FROM, without the angle brackets.
        ''' </summary>
        Public Absender As String
        ''' <summary>
        ''' Addresses from each RCPT TO, in the order they were sent.
        ''' </summary>
        Public ReadOnly Empfaenger As New List(Of String)
        ''' <summary>
        ''' Header names are matched without regard to case, and a repeated header keeps its last
        ''' value.
        ''' </summary>
        Public ReadOnly Kopf As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Text As String
    End Class

    ''' <summary>
    ''' Answers one SMTP session on port 25 while xaktion runs, and returns the mail it received.
    ''' </summary>
    Private Function Empfangen(ByVal xaktion As Action) As Mail
        ' The listener starts before the action, so the program's first connection to localhost
        ' port 25 finds it.
        Dim xserver As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 25)
        xserver.Start()
        Dim xmail As Mail = Nothing
        Dim xsitzung As New Threading.Thread(
            Sub()
                ' Only one client is accepted; the session ends at QUIT.
                Using xclient = xserver.AcceptTcpClient(), xstrom = xclient.GetStream()
                    Dim xleser As New IO.StreamReader(xstrom, Text.Encoding.ASCII)
                    Dim xschreiber As New IO.StreamWriter(xstrom, Text.Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                    Dim xneu As New Mail
                    xschreiber.WriteLine("220 localhost")
                    Do
                        Dim xzeile As String = xleser.ReadLine()
                        ' Commands are told apart by their first four characters, upper-cased, so
                        ' EHLO, HELO, RSET and the like fall through to a plain 250 reply.
                        Dim xbefehl As String = UCase(Left(xzeile, 4))
                        If xbefehl = "MAIL" Then
                            ' Takes the text after the first < and trims a trailing >, so <x>
                            ' gives x.
                            xneu.Absender = Mid(xzeile, InStr(xzeile, "<") + 1).TrimEnd(">"c)
                        ElseIf xbefehl = "RCPT" Then
                            xneu.Empfaenger.Add(Mid(xzeile, InStr(xzeile, "<") + 1).TrimEnd(">"c))
                        ElseIf xbefehl = "DATA" Then
                            xschreiber.WriteLine("354 weiter")
                            Dim xdaten As New Text.StringBuilder
                            xzeile = xleser.ReadLine()
                            ' Message lines are collected until the line holding a single dot,
                            ' which ends the data.
                            Do Until xzeile = "."
                                xdaten.Append(xzeile & vbCrLf)
                                xzeile = xleser.ReadLine()
                            Loop
                            ' xmail is set only here, so it stays Nothing until a message has been
                            ' completely read.
                            Lesen(xdaten.ToString(), xneu)
                            xmail = xneu
                        ElseIf xbefehl = "QUIT" Then
                            xschreiber.WriteLine("221 tschuess")
                            Exit Do
                        End If
                        ' Every command except QUIT gets 250. For DATA that reply comes only after
                        ' the message has been read, which accepts the mail.
                        If xbefehl <> "DATA" Or Not xmail Is Nothing Then
                            xschreiber.WriteLine("250 ok")
                        End If
                    Loop
                End Using
            End Sub) With {.IsBackground = True}
        xsitzung.Start()
        Try
            xaktion()
            ' The action runs on the calling thread, and the wait for the session is capped at ten
            ' seconds. Because the thread is a background thread, it does not keep the process
            ' alive.
            xsitzung.Join(10000)
        Finally
            ' Stopping the listener in Finally frees port 25 for the next test even when the
            ' action throws.
            xserver.Stop()
        End Try
        ' Nothing when no message arrived.
        Return xmail
    End Function

    ''' <summary>
    ''' Headers of the message and its body, decoded from base64 or quoted-printable.
    ''' </summary>
    Private Sub Lesen(ByVal xdaten As String, ByVal xmail As Mail)
        ' Headers end at the first blank line; the limit of 2 keeps any later blank lines inside
        ' the body.
        Dim xteile() As String = xdaten.Split({vbCrLf & vbCrLf}, 2, StringSplitOptions.None)
        ' Folded header lines, continued with a leading space or tab, are joined into one line
        ' before splitting.
        For Each xzeile In xteile(0).Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ").Split({vbCrLf}, StringSplitOptions.None)
            If InStr(xzeile, ":") > 0 Then
                ' Splits at the first colon, so Subject: AppLockerLog: OK keeps the value
                ' AppLockerLog: OK.
                xmail.Kopf(Left(xzeile, InStr(xzeile, ":") - 1)) = Trim(Mid(xzeile, InStr(xzeile, ":") + 1))
            End If
        Next
        Dim xkodierung As String = ""
        ' Without this header the body is kept as sent.
        xmail.Kopf.TryGetValue("Content-Transfer-Encoding", xkodierung)
        Dim xtext As String = xteile(1)
        If LCase(xkodierung) = "base64" Then
            xtext = Text.Encoding.UTF8.GetString(Convert.FromBase64String(xtext))
        ElseIf LCase(xkodierung) = "quoted-printable" Then
            ' Soft line breaks (= at a line end) are removed first. Then each run of consecutive
            ' =XX escapes is decoded as one UTF-8 byte sequence, so =C3=A4 becomes two bytes
            ' forming one character. Only upper-case hex digits match.
            xtext = Text.RegularExpressions.Regex.Replace(xtext.Replace("=" & vbCrLf, ""), "(=[0-9A-F]{2})+",
                Function(m) Text.Encoding.UTF8.GetString(m.Value.Split({"="c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) Convert.ToByte(h, 16)).ToArray()))
        End If
        xmail.Text = xtext
    End Sub

    ''' <summary>
    ''' An empty Mail_subject leaves the subject at the program's default name, which appears as the
    ''' prefix of the Subject asserted below.
    ''' </summary>
    Private ReadOnly xini() As String = {"Computer=pc02", "Mail_server=localhost", "Mail_from=applockerlog@example.org",
                                         "Mail_To=it@example.org; chef@example.org; a3@example.org; a4@example.org; a5@example.org; a6@example.org; a7@example.org",
                                         "Mail_CC=kopie@example.org; kopie2@example.org", "Mail_subject="}

    <Fact>
    Public Sub Automatischer_Import_sendet_den_Bericht_OK_an_To_und_CC()
        Vorbereiten(xini)
        Allgemein.vtimer_import_start_seconds = 1

        ' Empfangen wraps the whole run, so the listener is up before the countdown starts the
        ' import.
        Dim xmail As Mail = Empfangen(Sub() Mit_Computer("pc02", "pc02", Sub() Starten()))

        Assert.Equal("applockerlog@example.org", xmail.Absender)
        ' To addresses come first, then CC, each list split at its semicolons.
        Assert.Equal({"it@example.org", "chef@example.org", "a3@example.org", "a4@example.org", "a5@example.org", "a6@example.org", "a7@example.org",
                      "kopie@example.org", "kopie2@example.org"}, xmail.Empfaenger)
        Assert.Equal("AppLockerLog: OK", xmail.Kopf("Subject"))
        ' Compared in lower case, so the value's capitalization does not matter.
        Assert.Equal("low", LCase(xmail.Kopf("Importance")))
        Assert.StartsWith("text/html", xmail.Kopf("Content-Type"))
        Assert.Contains("<h1>Dateien</h1>", xmail.Text)
        ' The file list shows each copied log with the path as the program builds it, with a
        ' backslash after logs.
        Assert.Contains("<span class =""OK"">" & Verzeichnis & "logs\pc02_Microsoft-Windows-AppLocker%4Packaged app-Execution.evtx: ", xmail.Text)
        Assert.DoesNotContain("class =""error""", xmail.Text)
        Assert.Contains("<h5>Version 0.08, gestartet von " & Class_h_environment.computer() & " - ", xmail.Text)
    End Sub

    <Fact>
    Public Sub Fehlerhafte_Datei_gibt_Bericht_Fehler_mit_der_Meldung_in_Rot()
        Vorbereiten(xini)
        Allgemein.vtimer_import_start_seconds = 1

        Dim xmail As Mail = Empfangen(Sub() Mit_Computer("pc02", "pc02",
            Sub()
                ' A text file in place of a log makes one file of the import fail.
                IO.File.WriteAllText("/pc02/c$/windows/System32/Winevt/Logs/Microsoft-Windows-AppLocker%4Packaged app-Deployment.evtx", "kein Log")
                Starten()
            End Sub))

        Assert.Equal("AppLockerLog: Fehler", xmail.Kopf("Subject"))
        Assert.Equal("high", LCase(xmail.Kopf("Importance")))
        Dim xdatei As String = Verzeichnis & "logs\pc02_Microsoft-Windows-AppLocker%4Packaged app-Deployment.evtx"
        ' The error appears twice: next to the file in the file list and again under Meldungen.
        Assert.Contains("<span class =""error"">" & xdatei & ": '" & xdatei & "' ist keine Ereignisprotokolldatei.</span>", xmail.Text)
        Assert.Contains("<h1>Meldungen</h1><span class =""error"">'" & xdatei & "' ist keine Ereignisprotokolldatei.</span>", xmail.Text)
        ' The remaining logs still yield all five events.
        Assert.Equal(5, Events().Rows.Count)
    End Sub

    <Fact>
    Public Sub Misslungener_Versand_steht_in_der_roten_Zeile_und_im_Log()
        Vorbereiten(xini)
        Allgemein.vtimer_import_start_seconds = 1
        Dim f As start = Allgemein.f

        ' No Empfangen here: nothing listens on port 25, so sending fails.
        Mit_Computer("pc02", "pc02", Sub() Starten())

        Assert.StartsWith("Fehler beim Senden des Mails (", f.status_fehler.Text)
        Assert.Equal(Drawing.Color.Red, f.status_fehler.ForeColor)
        ' The same text is written to the log file.
        Assert.Contains(f.status_fehler.Text, IO.File.ReadAllText(LogDatei))
        Assert.Equal(5, Events().Rows.Count)
    End Sub

End Class
