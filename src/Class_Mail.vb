' Builds an HTML report of a run and sends it by SMTP. mail_erstellen checks that a mail server is
' configured and derives the importance flag from the message table. It then passes the result of
' mail_body to send_mail. mail_body reads the shared tables dt_dateien and dt_Mail_messages, so
' they must be filled before it runs. send_mail takes the server, sender, To list and SMTP login
' from global settings, splits semicolon lists into recipients, and logs any send failure and
' shows it as a status.
Imports System.Net.Mail
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Windows.Forms.ListView
Public Class Class_Mail

    ''' <summary>
    ''' Sends the report of the run as HTML to the recipients of the ini, marked important when a
    ''' message of the run is an error. Without a mail server in the ini no mail is sent.
    ''' </summary>
    Sub mail_erstellen()
        If vMail_server = "" Then
            Exit Sub
        End If
        ' A single message row whose error column is True makes the whole mail important, which
        ' sets High priority and the subject suffix ": Fehler" in send_mail.
        Dim ximportance As Boolean = dt_Mail_messages.Select("error = True").Length > 0
        send_mail(vMail_from, vMail_To, vMail_CC, "", vMail_subject, True, mail_body(), ximportance)
    End Sub

    ''' <summary>
    ''' Concatenates an inline stylesheet, a file section, a message section and a footer, in that
    ''' order.
    ''' </summary>
    Public Function mail_body() As String

        Dim xbody As String = "<html><head><title>UniflowImport</title>"
        xbody &= "<style type='text/css'>"
        xbody &= "h1 { font-family:Verdana; font-size:10pt; font-weight:bold; color:navy; } "
        xbody &= "h2 { font-family:Verdana; font-size:10pt; font-weight:bold; color:red; } "
        xbody &= "h3 { font-family:Verdana; font-size:7pt; font-weight:bold; color:navy; } "
        xbody &= "h4 { font-family:Verdana; font-size:7pt; font-weight:bold; color:red; } "
        xbody &= "h5 { font-family:Verdana; font-size:7pt; font-weight:normal; color:navy; } "
        xbody &= "span.OK { font-family:Verdana; font-size:7pt; font-weight:normal; color:navy; } "
        xbody &= "span.error { font-family:Verdana; font-size:7pt; font-weight:normal; color:red; } "
        xbody &= "span.OK_f { font-family:Verdana; font-size:7pt; font-weight:bold; color:navy; } "
        xbody &= "span.error_f { font-family:Verdana; font-size:7pt; font-weight:bold; color:red; } "

        xbody &= "</style></head><body style=""font-family:Verdana; font-size:8pt; font-weight:normal; color:black; &"">"

        Dim xvora As String

        'Dateien
        If dt_dateien.Rows.Count > 0 Then
            ' The heading switches between singular and plural by row count.
            If dt_dateien.Rows.Count = 1 Then
                xbody &= "<h1>Datei</h1>"
            Else
                xbody &= "<h1>Dateien</h1>"
            End If

            For i = 0 To dt_dateien.Rows.Count - 1
                ' A non-null error value marks the file as failed: it is shown in red with the
                ' error text in place of the line and page counts.
                If Not IsDBNull(dt_dateien.Rows(i)("error")) Then
                    xvora = "<span class =""error"">"
                Else
                    xvora = "<span class =""OK"">"
                End If

                xbody &= xvora

                xbody &= dt_dateien.Rows(i)("Dateiname") & ": "

                If Not IsDBNull(dt_dateien.Rows(i)("error")) Then
                    xbody &= dt_dateien.Rows(i)("error")
                Else
                    xbody &= dt_dateien.Rows(i)("Zeilen") & " Zeilen / "
                    xbody &= class_h_db.nz(dt_dateien, i, "Anz_A4", 0) & " sw / "
                    xbody &= class_h_db.nz(dt_dateien, i, "Anz_A4_farbe", 0) & " Farbe"
                End If


                xbody &= "</span><br>"
            Next
        End If

        'Meldungen


        Dim dv_Meldung As New DataView

        ' If reading the messages fails, the error is logged and the mail is still built with
        ' whatever was appended so far.
        Try
            With dv_Meldung
                .Table = dt_Mail_messages
            End With

            If dv_Meldung.Count > 0 Then

                xbody &= "<h1>Meldungen</h1>"

                For i = 0 To dv_Meldung.Count - 1
                    ' Each message gets the red or navy span from its own error flag, independent
                    ' of the file rows.
                    If dv_Meldung(i)("error") = True Then
                        xvora = "<span class =""error"">"
                    Else
                        xvora = "<span class =""OK"">"
                    End If
                    xbody &= xvora
                    xbody &= dv_Meldung(i)("message")
                    xbody &= "</span><br>"
                Next
            End If

        Catch ex As Exception
            Class_h_log.write_log(True, vlog_file, vlog_table, True, "Mail", "mail_body()", Err.Description)
        End Try

        xbody &= "</br>"
        ' The footer identifies the program version, the computer name and the program directory,
        ' so a report can be traced to the installation that sent it.
        xbody &= "<h5>Version " & vversion & ", gestartet von " & Class_h_environment.computer() & " - " & Class_h.programm_verzeichnis() & " </h5><br>"

        xbody &= "</body></html>"


        Return xbody

    End Function

    ''' <summary>
    ''' Returns True only after Send completes. On any exception the result stays Nothing, which
    ''' reads as False for a Boolean.
    ''' </summary>
    Public Function send_mail(ByVal xfrom As String, ByVal xto As String, ByVal xcc As String, ByVal xbcc As String, ByVal xsubject As String, ByVal xhtml As Boolean, ByVal xbody As String, ByVal ximportance As Boolean) As Boolean
        send_mail = Nothing

        ' Used only in the Catch block to show the failure in the status display.
        Dim xclass As New Class_ApplockerLog
        Try

            Dim myMail As SmtpClient = New Net.Mail.SmtpClient
            Dim myMailMessage As MailMessage = New MailMessage
            Dim xusername As String = ""
            Dim xpwd As String = ""
            Dim xserver As String = vMail_server
            ' Port 25 is fixed here and not read from settings.
            Dim xport As Integer = 25

            ' Sender and To list are overwritten from the global settings, while CC and BCC still
            ' come from the arguments.
            xfrom = vMail_from
            'TO
            xto = vMail_To

            Dim xto_str As String = xto
            Dim xkomma As Integer = 0
            ' A semicolon list is split piece by piece. For example, "a@x; b@x;" adds "a@x",
            ' leaves " b@x;", then adds "b@x" and leaves "". The empty tail is skipped because of
            ' the Trim check.
            If xto <> "" Then
                xkomma = InStr(xto, ";")
                If xkomma = 0 Then
                    myMailMessage.To.Add(Trim(xto))
                Else
                    xto = Strings.Left(xto, xkomma - 1)
                    myMailMessage.To.Add(Trim(xto))
                    xto_str = Mid(xto_str, xkomma + 1)
                    Do
                        xkomma = InStr(xto_str, ";")
                        If xkomma = 0 Then
                            ' xkomma is 0 here, so Mid from position 1 takes the whole remaining
                            ' text as the last address.
                            xto = Mid(xto_str, xkomma + 1)
                            If Trim(xto) <> "" Then
                                myMailMessage.To.Add(Trim(xto))
                            End If
                            Exit Do
                        Else
                            xto = Strings.Left(xto_str, xkomma - 1)
                            myMailMessage.To.Add(Trim(xto))
                            xto_str = Mid(xto_str, xkomma + 1)
                        End If

                    Loop

                End If
            End If

            'CC
            Dim xcc_str As String = xcc
            ' CC is split the same way as the To list.
            xkomma = 0
            If xcc <> "" Then
                xkomma = InStr(xcc, ";")
                If xkomma = 0 Then
                    myMailMessage.CC.Add(Trim(xcc))
                Else
                    xcc = Strings.Left(xcc, xkomma - 1)
                    myMailMessage.CC.Add(Trim(xcc))
                    xcc_str = Mid(xcc_str, xkomma + 1)
                    Do
                        xkomma = InStr(xcc_str, ";")
                        If xkomma = 0 Then
                            xcc = Mid(xcc_str, xkomma + 1)
                            If Trim(xcc) <> "" Then
                                myMailMessage.CC.Add(Trim(xcc))
                            End If
                            Exit Do
                        Else
                            xcc = Strings.Left(xcc_str, xkomma - 1)
                            myMailMessage.CC.Add(Trim(xcc))
                            xcc_str = Mid(xcc_str, xkomma + 1)
                        End If

                    Loop
                End If
            End If

            myMail.Host = xserver
            myMail.Port = xport
            xusername = vMail_SMTP_user
            xpwd = vMail_SMTP_pwd
            ' Credentials are set only when both user and password are present. Otherwise the
            ' client keeps its default credential behaviour.
            If xusername <> "" And xpwd <> "" Then
                Dim cred As System.Net.NetworkCredential = New System.Net.NetworkCredential(xusername, xpwd)
                myMail.UseDefaultCredentials = False
                myMail.Credentials = cred
            End If

            myMailMessage.From = New MailAddress(xfrom)

            'BCC
            If xbcc <> "" Then
                ' BCC is added as one string, without semicolon splitting.
                myMailMessage.Bcc.Add(xbcc)
            End If

            ' Importance maps to High and everything else to Low, so a successful run never goes
            ' out with normal priority.
            If ximportance = True Then
                myMailMessage.Priority = MailPriority.High
            Else
                myMailMessage.Priority = MailPriority.Low
            End If


            ' The suffix lets recipients tell a failed run from a successful one by the subject
            ' alone.
            If ximportance = True Then
                xsubject = xsubject & ": Fehler"
            Else
                xsubject = xsubject & ": OK"
            End If
            myMailMessage.Subject = xsubject

            myMailMessage.IsBodyHtml = xhtml
            myMailMessage.Body = xbody

            myMail.Send(myMailMessage)
            send_mail = True
        Catch ex As Exception
            ' The same text goes to the log and to the status display.
            Dim xmeld As String = "Fehler beim Senden des Mails (" & Err.Description & ")."
            Class_h_log.write_log(True, vlog_file, vlog_table, True, "Mail", "send_mail()", xmeld)
            xclass.status_fehler_show(xmeld, True)
        End Try

    End Function

End Class
