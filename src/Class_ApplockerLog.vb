' Imports AppLocker event-log records from .evtx files into the Events database table and shows
' them in a grid on the main form. Start_Import runs the steps in order. First a list of log files
' is built in the shared dt_dateien table, either by copying the AppLocker logs from chosen
' computers, by taking one file, or by scanning a folder. Then start_import_03_log opens each file
' with an XPath-filtered EventLogReader, and start_import_05_log_to_DB writes the events that are
' newer than the per-machine time returned by get_last_entry. events_recordsource finally refills
' the filter combo boxes and the grid from the database. Problems are written with write_log,
' shown in the form's status labels and collected with Mail_messages_add; beenden is reached when
' a step fails, and it calls Class_Mail.mail_erstellen and enables the end timer. The module-level
' tables dt_dateien, dt_events and dt_Mail_messages and the error_description slot are shared
' between these methods, so the order of calls matters.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.Sql
Imports System.Data.Common

Imports System.IO
Imports Microsoft.VisualBasic

Imports System.Diagnostics.EventLog
Imports System.Diagnostics.Eventing.Reader


Public Class Class_ApplockerLog

    ''' <summary>
    ''' Writes text to the main form's Status label, red for errors and navy otherwise.
    ''' Application.DoEvents lets the label repaint while the import runs synchronously on the UI
    ''' thread; without it the text would only appear after the long work finishes.
    ''' </summary>
    Sub status_show(xtext As String, xerror As Boolean)

        If xerror = True Then
            Allgemein.f.Status.ForeColor = Color.Red
        Else
            Allgemein.f.Status.ForeColor = Color.Navy
        End If
        Allgemein.f.Status.Text = xtext
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Converts seconds to the milliseconds that the timer Interval expects (for example 5 becomes
    ''' 5000) and starts Timer_status_ausblenden. What happens when it fires is left to that timer's
    ''' handler on the form.
    ''' </summary>
    Sub status_ausblenden(xsekunden As Integer)
        Allgemein.f.Timer_status_ausblenden.Interval = xsekunden * 1000
        Allgemein.f.Timer_status_ausblenden.Enabled = True
    End Sub

    ''' <summary>
    ''' Uses the same colour rule and repaint as status_show, but writes to the separate
    ''' status_fehler label, which carries error text and per-file progress.
    ''' </summary>
    Sub status_fehler_show(xtext As String, xerror As Boolean)
        If xerror = True Then
            Allgemein.f.status_fehler.ForeColor = Color.Red
        Else
            Allgemein.f.status_fehler.ForeColor = Color.Navy
        End If
        Allgemein.f.status_fehler.Text = xtext
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Runs the import pipeline in a fixed order: database check, building the file list in
    ''' dt_dateien, reading the logs into the database, then refreshing the grid. xmanuell separates
    ''' a user-started run from an automatic one. When reading the logs reports failure, an
    ''' automatic run ends through beenden, while a manual run still refreshes the grid and confirms
    ''' with a message box.
    ''' </summary>
    Sub Start_Import(xmanuell As Boolean)

        ' Both labels and the shared message and file tables are cleared first, so nothing from an
        ' earlier run leaks into this run's messages or file list.
        status_show("", False)
        status_fehler_show("", False)
        Allgemein.dt_Mail_messages.Clear()
        Allgemein.dt_dateien.Clear()

        status_show("Datenbank Zugriff prüfen ...", False)
        ' A failing step ends the run through beenden right away, so the later steps never run on
        ' a missing or partial setup.
        If start_import_01_prüfen_db(xmanuell) = False Then
            beenden()
            Exit Sub
        End If

        status_show("Dateien ermitteln ...", False)
        If start_import_02_dateien() = False Then
            beenden()
            Exit Sub
        End If

        status_show("Log einlesen ...", False)
        If start_import_03_log() = False Then
            If xmanuell = False Then
                beenden()
                Exit Sub
            Else
                ' Passing False makes events_recordsource also rebuild both filter combo boxes
                ' before it reloads the grid.
                events_recordsource(False)
                MsgBox("Fertig!", MsgBoxStyle.Information, vcaption)
                status_show("", False)
                status_fehler_show("", False)

            End If
        Else
            events_recordsource(False)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the grid from the Events table. When xcbo is False it first rebuilds the computer
    ''' and log-name combo boxes from the distinct stored values, keeping the user's current choice
    ''' where it still exists. The combo texts then act as equality filters on the grid query. A
    ''' database error is logged, shown in the error label and ends the method before the grid is
    ''' touched.
    ''' </summary>
    Sub events_recordsource(xcbo As Boolean)


        Dim xerror As String

        Dim xwhere As String = ""

        Dim xsql As String

        Dim xcbo_machinename As String
        Dim xcbo_logname As String
        '--------------------------------------
        If xcbo = False Then
            '---------------------------- cbo_Machinename
            xsql = "SELECT Machinename FROM Events WHERE Timecreated is not null GROUP BY Machinename HAVING Machinename Is Not Null  ORDER BY Machinename"
            ' The current text is remembered before Items.Clear wipes the list, so the selection
            ' can be restored afterwards.
            xcbo_machinename = ""
            If Len(f.cbo_machinename.Text) > 0 Then
                xcbo_machinename = f.cbo_machinename.Text
            End If
            ' The GROUP BY with HAVING returns each non-null machine name once, sorted, and only
            ' from rows that have a creation time.
            dt_cbo_machinename = class_h_db.db_to_dt(xsql, True, "")
            If error_description <> "" Then
                xerror = error_description
                write_log(True, vlog_file, vlog_table, True, "events_recordsource()", "db_to_dt", xerror)
                status_fehler_show(xerror, True)
                Exit Sub
            End If

            With f.cbo_machinename
                .Items.Clear()
                Dim ix As Integer
                For ix = 0 To dt_cbo_machinename.Rows.Count - 1
                    .Items.Add(dt_cbo_machinename.Rows(ix)("machinename"))

                Next
            End With

            If xcbo_machinename <> "" Then
                ' SelectedIndex is reset first. FindStringExact returns -1 when the remembered
                ' name is no longer in the list, which leaves the box without a selection instead
                ' of on a wrong entry.
                f.cbo_machinename.SelectedIndex = -1
                f.cbo_machinename.SelectedIndex = f.cbo_machinename.FindStringExact(xcbo_machinename)
            Else
                f.cbo_machinename.SelectedIndex = -1
            End If

            '---------------------------- cbo_Logname
            xsql = "Select Logname FROM Events WHERE Timecreated is not null GROUP BY Logname HAVING Logname Is Not Null ORDER BY Logname"
            xcbo_logname = ""
            If Len(f.cbo_Logname.Items.Count) > 0 Then
                xcbo_logname = f.cbo_Logname.Text
            End If
            ' Uses the same distinct, sorted, non-null pattern as the machine-name query, applied
            ' to log names.
            dt_cbo_logname = class_h_db.db_to_dt(xsql, True, "")
            If error_description <> "" Then
                xerror = error_description
                write_log(True, vlog_file, vlog_table, True, "events_recordsource()", "db_to_dt", xerror)
                status_fehler_show(xerror, True)
                Exit Sub
            End If

            With f.cbo_Logname
                .Items.Clear()
                Dim ix As Integer
                For ix = 0 To dt_cbo_logname.Rows.Count - 1
                    .Items.Add(dt_cbo_logname.Rows(ix)("Logname"))

                Next
            End With

            If xcbo_logname <> "" Then
                f.cbo_Logname.SelectedIndex = -1
                ' As with the machine box, a log name that has disappeared from the table ends up
                ' unselected.
                f.cbo_Logname.SelectedIndex = f.cbo_Logname.FindStringExact(xcbo_logname)
            Else
                f.cbo_Logname.SelectedIndex = -1
            End If
        End If
        '-------------------------------------------

        xsql = "Select top " & vEvents_show & " * from Events "

        ' Each non-empty combo text adds an equality condition followed by " AND ". Single quotes
        ' are doubled so a name containing an apostrophe stays inside the SQL literal. The row
        ' limit comes from vEvents_show, and the newest rows come first.
        If f.cbo_machinename.Text <> "" Then
            xwhere = xwhere & "machinename ='" & Replace(f.cbo_machinename.Text, "'", "''") & "' AND "
        End If
        If f.cbo_Logname.Text <> "" Then
            xwhere = xwhere & "logname ='" & Replace(f.cbo_Logname.Text, "'", "''") & "' AND "
        End If
        ' The creation-time condition is always appended, so xwhere is never empty at the check
        ' below.
        xwhere = xwhere & " Timecreated is not null AND "

        If xwhere <> "" Then
            ' Left with Len minus 4 cuts the trailing "AND " (four characters). Example: with only
            ' machine PC1 chosen, xwhere is "machinename ='PC1' AND  Timecreated is not null AND
            ' ", which is cut to end at "Timecreated is not null ". The statement then reads "...
            ' WHERE machinename ='PC1' AND  Timecreated is not null  order by timecreated DESC".
            xwhere = " WHERE " & Left(xwhere, Len(xwhere) - 4)
        End If
        xsql = xsql & xwhere & " order by timecreated DESC"

        dt_events = class_h_db.db_to_dt(xsql, True, "")
        If error_description <> "" Then
            xerror = error_description
            write_log(True, vlog_file, vlog_table, True, "events_recordsource()", "db_to_dt", xerror)
            status_fehler_show(xerror, True)
            Exit Sub
        End If

        Dim ix1 As Integer

        For ix1 = 0 To dt_events.Rows.Count - 1
            ' The shortening is done in the DataTable only, for display: the AppLocker log prefix
            ' is removed from log names and a fixed domain suffix from machine names. Nothing here
            ' writes these values back, and the combo boxes and filters keep working with the full
            ' stored names.
            dt_events.Rows(ix1)("Logname") = Replace(dt_events.Rows(ix1)("Logname"), "Microsoft-Windows-AppLocker/", "")
            dt_events.Rows(ix1)("machinename") = Replace(dt_events.Rows(ix1)("machinename"), ".edu.intern", "")
        Next

        Try
            With f.DataGridView1
                ' Binding the modified table makes the grid show the shortened names. A binding
                ' error is logged and also stops the column formatting below.
                .DataSource = dt_events
            End With
        Catch ex As Exception
            xerror = Err.Description
            write_log(True, vlog_file, vlog_table, True, "events_recordsource()", "db_to_dt", xerror)
            status_fehler_show(xerror, True)
            Exit Sub
        End Try
        Try
            ' The integer row count is converted implicitly to the label text; any failure here is
            ' ignored.
            f.anz_lbl.Text = dt_events.Rows.Count
        Catch ex As Exception
            Exit Try

        End Try


        ' Columns are addressed by name. If one named column is absent, its With block works on
        ' Nothing and throws. The catch then silently skips every remaining setting, and the grid
        ' still shows the data with default formatting for the rest.
        Try
            With f.DataGridView1
                .MultiSelect = True
                .SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
                .ReadOnly = True
                .AllowDrop = False
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .ColumnHeadersVisible = True
                .AllowUserToResizeRows = False
                .BorderStyle = BorderStyle.None
                .GridColor = Color.LightSteelBlue
                .BackgroundColor = Color.White
                .DefaultCellStyle.Font = New Font("Verdana", 10, FontStyle.Regular, GraphicsUnit.Pixel)

                .ColumnHeadersDefaultCellStyle.Font = New Font("Verdana", 8, FontStyle.Regular, GraphicsUnit.Pixel)
                ' ID is hidden, so the width and header text set here only matter if the column is
                ' made visible again.
                With f.DataGridView1.Columns("ID")
                    .Visible = False
                    .Width = 320
                    .ReadOnly = True
                    .ToolTipText = "Anzahl"
                    .HeaderText = "Anzahl"

                End With
                With f.DataGridView1.Columns("Timecreated")
                    .Width = 115
                    .ReadOnly = True

                End With
                With f.DataGridView1.Columns("machinename")
                    .Width = 90
                    .ReadOnly = True
                    .ToolTipText = "Computer"
                    .HeaderText = "Computer"

                End With

                With f.DataGridView1.Columns("Targetuser")
                    .Width = 50
                    .ReadOnly = True
                    .ToolTipText = "User"
                    .HeaderText = "User"
                End With
                With f.DataGridView1.Columns("Logname")
                    .Width = 90
                    .ReadOnly = True
                    .ToolTipText = "Logname"
                    .HeaderText = "Logname"

                End With
                With f.DataGridView1.Columns("Leveldisplayname")
                    .Width = 60
                    .ReadOnly = True
                    .ToolTipText = "Level"
                    .HeaderText = "Level"

                End With
                With f.DataGridView1.Columns("EventID")
                    .Width = 40
                    .ReadOnly = True

                End With
                ' RuleName, Filehash and PolicyName are filled by the import but are hidden in the
                ' grid.
                With f.DataGridView1.Columns("RuleName")
                    .Visible = False
                    .ReadOnly = True

                End With
                With f.DataGridView1.Columns("TargetProcessID")
                    .Width = 40
                    .ReadOnly = True
                    .ToolTipText = "Process"
                    .HeaderText = "Process"

                End With
                With f.DataGridView1.Columns("Filepath")
                    .Width = 550
                    .ReadOnly = True

                End With
                With f.DataGridView1.Columns("Filehash")
                    .Visible = False
                    .ReadOnly = True

                End With
                With f.DataGridView1.Columns("PolicyName")
                    .Visible = False
                    .ReadOnly = True
                End With

                With f.DataGridView1.Columns("Fqbn")
                    .Width = 130
                    .ReadOnly = True

                End With
            End With
        Catch ex As Exception

            Exit Try
        End Try

    End Sub
    Function start_import_01_prüfen_db(xmanuell As Boolean) As Boolean

        start_import_01_prüfen_db = True
        Exit Function
    End Function

    ''' <summary>
    ''' Builds dt_dateien, the list of .evtx paths that start_import_03_log will read, from
    ''' whichever source option is checked on the form: copies of the AppLocker logs from one or
    ''' more computers, one chosen file, or every .evtx file in a chosen folder. It returns False
    ''' only through the early exits. With several computers, access and copy problems are collected
    ''' into one summary message instead, and the function still returns True.
    ''' </summary>
    Function start_import_02_dateien() As Boolean

        start_import_02_dateien = False

        Dim xdatei As String = ""
        Dim xerror As String = ""
        Dim xcomputer As String
        Dim xcomputers As String

        status_fehler_show("", True)

        dt_dateien.Clear()

        If f.rb_computer.Checked = True Then
            If Len(f.Computer.Text) = 0 Then

                xerror = "Es wurde kein Computer gewählt."
                status_fehler_show(xerror, True)
                Exit Function

            End If
            '------------------------------------
            xcomputers = ""
            ' A trailing ";" is appended when missing, so the split always ends in an empty
            ' element. The loop stops one short of UBound to skip that element, and xanz equals
            ' the number of computers. Example: "PC1;PC2" becomes "PC1;PC2;" and splits into
            ' "PC1", "PC2" and "", so UBound and xanz are 2 and the loop visits indexes 0 and 1.
            xcomputers = f.Computer.Text
            If Right(xcomputers, 1) <> ";" Then
                xcomputers = xcomputers & ";"
            End If
            Dim vcomputer() As String = Split(xcomputers, ";")
            Dim xfile_orig As String = ""
            Dim xlogfile As String = ""
            Dim xanz As Integer = UBound(vcomputer)
            Dim xcomputer_error As String = ""
            Dim ix As Integer
            Dim Ix2 As Integer
            For ix = 0 To UBound(vcomputer) - 1
                xcomputer = vcomputer(ix)
                ' Four AppLocker log files are fetched per computer, in this order. Only access
                ' and copy failures on the first two (EXE and DLL, MSI and Script) mark a computer
                ' in the multi-computer summary, so missing packaged-app logs alone do not.
                For Ix2 = 1 To 4
                    Select Case Ix2
                        Case 1
                            xlogfile = "Microsoft-Windows-AppLocker%4EXE and DLL.evtx"
                        Case 2
                            xlogfile = "Microsoft-Windows-AppLocker%4MSI and Script.evtx"
                        Case 3
                            xlogfile = "Microsoft-Windows-AppLocker%4Packaged app-Deployment.evtx"
                        Case 4
                            xlogfile = "Microsoft-Windows-AppLocker%4Packaged app-Execution.evtx"
                    End Select


                    status_fehler_show(xcomputer & " - " & xlogfile, False)

                    ' For the local machine, compared without regard to case, the file is read
                    ' straight from the system folder. Any other computer is reached through its
                    ' administrative c$ share, which needs administrator rights on that machine.
                    If LCase(class_h_environment.computer()) = LCase(xcomputer) Then
                        xfile_orig = class_h_environment.specialfolder_system32() & "\Winevt\Logs\" & xlogfile
                    Else
                        xfile_orig = "\\" & xcomputer & "\c$\windows\System32\Winevt\Logs\" & xlogfile
                    End If
                    '-------------------------------------
                    '----------- Existiert die Datei?
                    Dim xexists As Boolean = False
                    xexists = class_h_file.exists(xfile_orig)

                    If xexists = False Then
                        ' A missing log on the local computer is not treated as an access error; a
                        ' row is still added to dt_dateien and no error is shown.
                        If LCase(class_h_environment.computer()) = LCase(xcomputer) Then
                            'nur Info
                            Try
                                Dim xrow = dt_dateien.NewRow
                                xrow("Dateiname") = xdatei
                                xrow("Computer") = xcomputer
                                dt_dateien.Rows.Add(xrow)

                            Catch ex As Exception
                                xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                                write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                                ' With a single computer (xanz = 1) the error is shown directly
                                ' and the function stops. With several, the computer name is
                                ' appended once to xcomputer_error, with InStr preventing repeats,
                                ' and is reported in the summary after the loop.
                                If xanz = 1 Then
                                    status_fehler_show(xerror, True)
                                    Exit Function
                                Else
                                    If InStr(xcomputer_error, xcomputer) = 0 Then
                                        xcomputer_error = xcomputer_error & " / " & xcomputer
                                    End If

                                End If
                            End Try
                        Else
                            ' On another computer, a missing or unreachable file is shown
                            ' immediately when only one computer was given, but the loop carries
                            ' on with the next log file.
                            xerror = "Auf die Datei '" & xfile_orig & "' konnte nicht zugegriffen werden."
                            write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                            If xanz = 1 Then
                                status_fehler_show(xerror, True)
                            Else
                                If Ix2 <= 2 Then
                                    If InStr(xcomputer_error, xcomputer) = 0 Then
                                        xcomputer_error = xcomputer_error & " / " & xcomputer
                                    End If
                                End If

                            End If

                        End If

                    Else

                        ' The local copy name joins vImport_Directory, the computer and the
                        ' original log name. For example, PC1 and the EXE and DLL log give
                        ' vImport_Directory followed by "PC1_Microsoft-Windows-AppLocker%4EXE and
                        ' DLL.evtx". Logs of different computers therefore do not collide, and a
                        ' repeated import replaces the previous copy for the same computer.
                        xdatei = vImport_Directory & xcomputer & "_" & xlogfile

                        'Verzeichnis überprüfen
                        Dim xdirectory As String = class_h_file.directory_get(xdatei)
                        ' The destination folder is checked first, so a missing import folder is
                        ' reported as such and not only as a copy failure.
                        If class_h_directory.exists(xdirectory) = False Then
                            xerror = "Auf das Zielverzeichnis '" & xdirectory & " kann nicht zugegriffen werden."
                            write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                            If xanz = 1 Then
                                status_fehler_show(xerror, True)
                            Else
                                If Ix2 <= 2 Then
                                    If InStr(xcomputer_error, xcomputer) = 0 Then
                                        xcomputer_error = xcomputer_error & " / " & xcomputer
                                    End If

                                End If


                            End If



                        End If

                        ' Copying goes through the late-bound COM Scripting.FileSystemObject; the
                        ' third argument True overwrites an existing destination file.
                        Dim xobject As Object = CreateObject("Scripting.FileSystemObject")

                        Try
                            xobject.CopyFile(xfile_orig, xdatei, True)

                        Catch ex As Exception
                            xerror = "Die Datei '" & xfile_orig & "' konnte nicht nach '" & xdatei & "' kopiert werden (" & Err.Description & ")."
                            write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                            If xanz = 1 Then

                            Else
                                If Ix2 <= 2 Then

                                    If InStr(xcomputer_error, xcomputer) = 0 Then
                                        xcomputer_error = xcomputer_error & " / " & xcomputer
                                    End If

                                End If


                            End If
                        End Try

                        Try
                            ' Each file gets one row that keeps the source computer next to the
                            ' local path.
                            Dim xrow = dt_dateien.NewRow
                            xrow("Dateiname") = xdatei
                            xrow("Computer") = xcomputer

                            dt_dateien.Rows.Add(xrow)
                        Catch ex As Exception
                            xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                            write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                            If xanz = 1 Then
                                status_fehler_show(xerror, True)
                                Exit Function
                            Else
                                If InStr(xcomputer_error, xcomputer) = 0 Then
                                    xcomputer_error = xcomputer_error & " / " & xcomputer
                                End If

                            End If


                        End Try

                    End If

                Next
            Next
            Try
                ' The summary is only built for several computers, because single-computer errors
                ' were already shown. xcomputer_error starts with " / ", so Mid from position 4
                ' drops that leading separator. Splitting on " / " yields an empty first element,
                ' which makes UBound the count of names. Example: " / PC1 / PC2" splits into "",
                ' "PC1" and "PC2", so xlen is 2 and the message reads "Auf 2 Computer 'PC1 / PC2'
                ' ...".
                If xanz > 1 Then
                    If xcomputer_error <> "" Then
                        Dim xlen As Integer = UBound(Split(xcomputer_error, " / "))

                        xcomputer_error = Mid(xcomputer_error, 4)

                        If xlen = 1 Then
                            xerror = "Auf den Computer '" & xcomputer_error & "' konnte nicht zugegriffen werden (Log-Datei für Details)."

                        Else
                            xerror = "Auf " & xlen & " Computer '" & xcomputer_error & "' konnte nicht zugegriffen werden (Log-Datei für Details)."

                        End If
                        status_fehler_show(xerror, True)

                    End If

                End If

            Catch ex As Exception
                xerror = "Zusammenfassung:" & Err.Description
                write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer", xerror)
                status_fehler_show(xerror, True)
            End Try

        End If

        '-----------------------------------------
        If f.rb_datei.Checked = True Then

            ' The single chosen file is read in place, not copied, and its row is attributed to
            ' the computer running the program.
            If Len(f.datei.Text) = 0 Then
                xerror = "Es wurde keine Datei gewählt."
                status_fehler_show(xerror, True)
                Exit Function
            End If
            xdatei = f.datei.Text

            If class_h_file.exists(xdatei) = False Then
                xerror = "Die Datei '" & xdatei & "' wurde nicht gefunden."
                status_fehler_show(xerror, True)
                Exit Function
            End If
            Try
                Dim xrow = dt_dateien.NewRow
                xrow("Dateiname") = xdatei
                xrow("Computer") = class_h_environment.computer()

                dt_dateien.Rows.Add(xrow)
            Catch ex As Exception
                xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Datei", xerror)
                status_fehler_show(xerror, True)
                Exit Function
            End Try

        End If
        '-----------------------------------------
        If f.rb_verzeichnis.Checked = True Then

            ' Only the top level of the folder is scanned. A file is taken when the extension
            ' helper returns exactly ".evtx", and each such row is attributed to the local
            ' computer.
            If Len(f.Verzeichnis.Text) = 0 Then
                xerror = "Es wurde kein Verzeichnis gewählt."
                status_fehler_show(xerror, True)
                Exit Function
            End If

            Dim xdirectory As String = f.Verzeichnis.Text

            If class_h_directory.exists(xdirectory) = False Then
                xerror = "Auf das Verzeichnis '" & xdirectory & " konnte nicht zugegriffen werden (" & error_description & ")."
                status_fehler_show(xerror, True)
                Exit Function
            End If

            Try
                Dim Filenames() As String = System.IO.Directory.GetFiles(xdirectory)
                For Each xdatei In Filenames
                    If class_h_file.extension_get(xdatei) = ".evtx" Then
                        Dim xrow = dt_dateien.NewRow
                        xrow("Dateiname") = xdatei
                        xrow("Computer") = class_h_environment.computer()

                        dt_dateien.Rows.Add(xrow)

                    End If

                Next
            Catch ex As Exception
                ' Any exception during the scan stops this branch with False; rows already added
                ' stay in dt_dateien.
                xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Verzeichnis", xerror)
                status_fehler_show(xerror, True)
                Exit Function
            End Try
        End If

        start_import_02_dateien = True

    End Function

    ''' <summary>
    ''' Fills dt_dateien without user input, from vImport_Directory or, when that is empty, from the
    ''' local event-log folder. A directory ending in "winevt\Logs" is treated as the live log
    ''' folder: only the EXE and DLL and the MSI and Script AppLocker logs are taken from it, and
    ''' each must exist. Any other directory contributes every .evtx file. Rows added here carry no
    ''' Computer value.
    ''' </summary>
    Function start_import_02_dateien_automatisch() As Boolean

        start_import_02_dateien_automatisch = False

        Dim xdatei As String = ""
        Dim xerror As String = ""
        Dim xDirectory As String = class_h_environment.specialfolder_system32() & "winevt\Logs"

        If vImport_Directory <> "" Then
            xDirectory = vImport_Directory
        End If
        dt_dateien.Clear()

        If Right(xDirectory, Len("winevt\Logs")) = "winevt\Logs" Then
            xdatei = xDirectory & "\Microsoft-Windows-AppLocker%4EXE and DLL.evtx"
            If class_h_file.exists(xdatei) = False Then
                xerror = "Auf die Datei '" & xdatei & " konnte nicht zugegriffen werden (" & error_description & ")."
                status_fehler_show(xerror, True)
                Exit Function
            Else

                Try
                    Dim xrow = dt_dateien.NewRow
                    xrow("Dateiname") = xdatei
                    dt_dateien.Rows.Add(xrow)
                Catch ex As Exception
                    xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                    write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer (manuell)", xerror)
                    status_fehler_show(xerror, True)
                    Exit Function
                End Try
            End If
            xdatei = xDirectory & "\Microsoft-Windows-AppLocker%4MSI and Script.evtx"
            If class_h_file.exists(xdatei) = False Then
                xerror = "Auf die Datei '" & xdatei & " konnte nicht zugegriffen werden (" & error_description & ")."
                status_fehler_show(xerror, True)
                Exit Function
            Else
                Try
                    Dim xrow = dt_dateien.NewRow
                    xrow("Dateiname") = xdatei
                    dt_dateien.Rows.Add(xrow)
                Catch ex As Exception
                    xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                    write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer (manuell)", xerror)
                    status_fehler_show(xerror, True)
                    Exit Function
                End Try
            End If

        Else

            If class_h_directory.exists(xDirectory) = False Then
                xerror = "Auf das Verzeichnis '" & xDirectory & " konnte nicht zugegriffen werden (" & error_description & ")."
                status_fehler_show(xerror, True)
                Exit Function

            End If
            Try
                Dim Filenames() As String = System.IO.Directory.GetFiles(xDirectory)
                For Each xdatei In Filenames
                    If class_h_file.extension_get(xdatei) = ".evtx" Then
                        Dim xrow = dt_dateien.NewRow
                        xrow("Dateiname") = xdatei
                        dt_dateien.Rows.Add(xrow)
                    End If

                Next
            Catch ex As Exception
                xerror = "Die Datei '" & xdatei & "' konnte nicht hinzugefügt werden (" & Err.Description & ")."
                write_log(True, vlog_file, vlog_table, True, "start_import_02_dateien()", "Computer (manuell)", xerror)
                status_fehler_show(xerror, True)
                Exit Function
            End Try

        End If

        start_import_02_dateien_automatisch = True

    End Function

    ''' <summary>
    ''' Reads every file listed in dt_dateien through an EventLogReader and hands each reader to
    ''' start_import_05_log_to_DB. A file that cannot be opened or read gets its message written to
    ''' the row's "error" column, the log, the error label and the mail list, and the loop moves on
    ''' to the next file. Only a failure outside the per-file block ends the loop.
    ''' </summary>
    Function start_import_03_log() As Boolean

        Dim xquery_each As EventLogQuery

        Dim xdatei As String = ""

        If Trim(vQuery_XPath) = "" Then
            vQuery_XPath = "*[System/EventID=8003 or System/EventID=8004]"
        End If

        Try
            ' From here on the XPath filter for every file selects records whose System Level is
            ' below 4. In the Windows event levels these are 0 to 3, which covers critical, error
            ' and warning records and leaves out informational ones.
            vQuery_XPath = "*[System[(Level < 4)]]"
            For ix As Integer = 0 To dt_dateien.Rows.Count - 1
                xdatei = dt_dateien.Rows(ix)("Dateiname")
                Dim logReader As EventLogReader

                If Trim(vQuery_XPath) = "" Then
                    ' PathType.FilePath makes the query open the string as an .evtx file path
                    ' instead of a channel name on a machine.
                    xquery_each = New EventLogQuery(xdatei, PathType.FilePath)

                Else
                    xquery_each = New EventLogQuery(xdatei, PathType.FilePath, vQuery_XPath)
                End If
                Try

                    logReader = New EventLogReader(xquery_each)
                    start_import_05_log_to_DB(logReader)
                    ' Dispose releases the reader's hold on the log file once its events have been
                    ' processed.
                    logReader.Dispose()
                Catch ex As Exception
                    ' dt_dateien must have an "error" column. This write sits inside the per-file
                    ' catch, so if it throws, the outer catch ends the whole loop.
                    dt_dateien.Rows(ix)("error") = Err.Description
                    write_log(True, vlog_file, vlog_table, True, "start_import_03_log()", "Dateien prüfen", xdatei & ": " & Err.Description)
                    status_fehler_show(xdatei & ": " & Err.Description, True)
                    Mail_messages_add(True, Err.Description, "01_Prüfen")

                End Try
            Next
        Catch ex As Exception
            write_log(True, vlog_file, vlog_table, True, "start_import_03_log()", "Dateien prüfen", xdatei & ": " & Err.Description)
            status_fehler_show(xdatei & ": " & Err.Description, True)
            Mail_messages_add(True, Err.Description, "01_Prüfen")
            Exit Try

        End Try


    End Function


    ''' <summary>
    ''' Returns the time after which events for this machine and log count as new: the newest stored
    ''' TimeCreated for that pair plus one second. When nothing is stored, the fixed early start
    ''' value plus one second is returned, and on an exception the start value itself. Example: if
    ''' the newest stored row is at 10:00:00, the result is 10:00:01, so an event at 10:00:02 is
    ''' imported and one at 10:00:00 is not.
    ''' </summary>
    Function get_last_entry(xmachinename As String, xlogname As String) As Date

        Dim xerror As String = ""
        get_last_entry = #1/1/1980 00:00:00#

        Try
            get_last_entry = #1/1/1980 00:00:00#
            Dim xdt As DataTable = class_h_db.db_to_dt("select top 1 TimeCreated from events where machinename = '" & Replace(xmachinename, "'", "''") & "' AND " & _
            "Logname = '" & Replace(xlogname, "'", "''") & "'" & _
            " ORDER BY TimeCreated DESC", True, "")

            If xdt.Rows.Count > 0 Then
                get_last_entry = CDate(xdt.Rows(0)("Timecreated"))
            End If
            get_last_entry = get_last_entry.AddSeconds(1)

        Catch ex As Exception
            xerror = Err.Description
            write_log(True, vlog_file, vlog_table, True, "get_last_entry()", "machinename: '" & xmachinename & "' Logname: '" & xlogname, xerror)
            status_fehler_show(xerror, True)
            get_last_entry = #1/1/1980 00:00:00#
            Exit Try
        End Try


    End Function


    ''' <summary>
    ''' Walks one reader event by event and writes each event newer than the stored watermark into
    ''' the Events table. The watermark from get_last_entry is refreshed only when the machine name
    ''' changes between consecutive events, so a change of log name alone reuses the previous one.
    ''' Each qualifying event is copied field by field into a fresh row and saved under an ID from
    ''' get_next_id. The first database error ends the function with False and leaves the rest of
    ''' the reader unread; start_import_03_log does not look at the result.
    ''' </summary>
    Function start_import_05_log_to_DB(ByVal logReader As EventLogReader) As Boolean

        start_import_05_log_to_DB = False

        Dim xerror As String
        Dim xdt_events_row As DataRow

        Dim xix As Integer

        Dim xevent As EventRecord
        Dim xid As Long

        Try

            '-------------------------------------------------
            status_show("Log einlesen", False)
            ' error_description is the shared error slot checked after each database call below.
            ' Clearing it here keeps an earlier failure from stopping this run at the first check.
            error_description = ""

            xix = 1
            Dim xmachine As String = ""
            Dim xlast_machine As String = ""
            Dim xlogname_new As String = ""
            Dim xlast_timecreated As Date = #1/1/1980 00:00:00#

            xevent = logReader.ReadEvent()
            Do Until xevent Is Nothing

                'last entry schon ermittelt?
                Try

                    xmachine = xevent.MachineName
                    xlogname_new = xevent.LogName

                    If xmachine <> xlast_machine Then
                        xlast_timecreated = get_last_entry(xmachine, xlogname_new)
                        xlast_machine = xmachine
                    End If
                    If error_description <> "" Then
                        xerror = error_description
                        write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "LastEntry", xerror)
                        status_fehler_show(xerror, True)
                        Exit Function
                    End If

                Catch ex As Exception
                    xerror = Err.Description
                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "db_to_dt", xerror)
                    status_fehler_show(xerror, True)
                    Exit Function
                End Try

                '-------------------------------------------------

                dt_events = class_h_db.db_to_dt("select * from events where ID=-1", True, "")

                ' The reload just above uses ID=-1 to fetch the table's columns as a table to
                ' fill, so rows from earlier events are not carried into the next save.
                If error_description <> "" Then
                    xerror = error_description
                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "db_to_dt", xerror)
                    status_fehler_show(xerror, True)
                    Exit Function
                End If

                ' The progress count starts at 1 and counts every event read, including the ones
                ' that are skipped.
                status_show("Log einlesen " & xmachine & " / " & xlogname_new & " (" & xix & ")...", False)

                xix = xix + 1

                xid = xevent.Id

                ' Only events newer than the watermark are stored; older ones are still read and
                ' counted but written nowhere.
                If xevent.TimeCreated.Value > xlast_timecreated Then

                    ' Events whose formatted description contains either marker string are skipped
                    ' entirely. FormatDescription is evaluated separately for each check and again
                    ' for the Description field.
                    If InStr(xevent.FormatDescription(), "__PSSCRIPTPOLICYTEST_") = 0 Then
                        If InStr(xevent.FormatDescription(), "srpapi.dll:") = 0 Then
                            xdt_events_row = dt_events.NewRow

                            Dim xfieldname As String = ""

                            xfieldname = "TimeCreated"
                            ' Each field is set in its own Try, so a property that cannot be read
                            ' leaves that column empty while the rest of the row is still saved.
                            ' The error goes to the log, the error label and the mail list under
                            ' "01_Prüfen".
                            Try
                                xdt_events_row(xfieldname) = xevent.TimeCreated.Value
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try

                            xfieldname = "Machinename"
                            Try
                                xdt_events_row(xfieldname) = xevent.MachineName
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try

                            xfieldname = "TargetUser"
                            ' A failure here is ignored silently and leaves TargetUser empty.
                            Try
                                xdt_events_row(xfieldname) = xevent.Properties(7).Value.ToString()
                            Catch ex As Exception
                            End Try

                            xfieldname = "Logname"
                            Try
                                xdt_events_row(xfieldname) = xevent.LogName
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try

                            xfieldname = "LevelDisplayname"
                            Try
                                xdt_events_row(xfieldname) = xevent.LevelDisplayName
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try

                            xfieldname = "EventID"
                            Try
                                xdt_events_row(xfieldname) = xevent.Id
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try

                            xfieldname = "Description"
                            Try
                                xdt_events_row(xfieldname) = Left(xevent.FormatDescription, 255)
                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                status_fehler_show(xerror, True)
                                Mail_messages_add(True, xerror, "01_Prüfen")
                            End Try


                            ' Detail fields are read only for event IDs above 8001. Indexes 1, 4, 8
                            ' and 10 are used only when Count is at least two above the index;
                            ' indexes 12 and 14 need Count only one above.
                            If xid > 8001 Then
                                xfieldname = "PolicyName"
                                Try
                                    ' Unlike the other detail fields, a failure while reading
                                    ' PolicyName is dropped without a log entry or message.
                                    If xevent.Properties.Count > 2 Then
                                        xdt_events_row(xfieldname) = Left(xevent.Properties(1).Value.ToString(), 255)
                                    End If
                                Catch ex As Exception
                                End Try

                                xfieldname = "RuleName"
                                Try
                                    If xevent.Properties.Count > 5 Then
                                        xdt_events_row(xfieldname) = Left(xevent.Properties(4).Value.ToString(), 255)
                                    End If
                                Catch ex As Exception
                                    xerror = Err.Description
                                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                    status_fehler_show(xerror, True)
                                    Mail_messages_add(True, xerror, "01_Prüfen")
                                End Try

                                xfieldname = "TargetProcessId"
                                Try

                                    If xevent.Properties.Count > 9 Then
                                        xdt_events_row(xfieldname) = xevent.Properties(8).Value.ToString()
                                    End If
                                Catch ex As Exception
                                    xerror = Err.Description
                                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                    status_fehler_show(xerror, True)
                                    Mail_messages_add(True, xerror, "01_Prüfen")
                                End Try

                                xfieldname = "FilePath"
                                Try
                                    If xevent.Properties.Count > 11 Then
                                        xdt_events_row(xfieldname) = xevent.Properties(10).Value.ToString()
                                    End If
                                Catch ex As Exception
                                    xerror = Err.Description
                                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                    status_fehler_show(xerror, True)
                                    Mail_messages_add(True, xerror, "01_Prüfen")
                                End Try

                                xfieldname = "FileHash"
                                Try
                                    If xevent.Properties.Count > 12 Then
                                        ' For the two packaged-app logs, the value at index 12 is
                                        ' stored as Fqbn text, and xfieldname is switched first so
                                        ' that a failure is reported under Fqbn. In the other
                                        ' AppLocker logs, index 12 is taken as a byte array that
                                        ' Bytes_To_String turns into text for FileHash. A value
                                        ' that cannot be assigned to a Byte array throws and is
                                        ' reported under FileHash.
                                        If xlogname_new = "Microsoft-Windows-AppLocker/Packaged app-Execution" _
                                            Or xlogname_new = "Microsoft-Windows-AppLocker/Packaged app-Deployment" Then
                                            xfieldname = "Fqbn"
                                            xdt_events_row(xfieldname) = xevent.Properties(12).Value.ToString()
                                        Else
                                            Dim xby_array() As Byte = xevent.Properties(12).Value
                                            xdt_events_row(xfieldname) = Bytes_To_String(xby_array)
                                        End If

                                    End If
                                Catch ex As Exception
                                    xerror = Err.Description
                                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                    status_fehler_show(xerror, True)
                                    Mail_messages_add(True, xerror, "01_Prüfen")
                                End Try


                                ' The packaged-app logs already filled Fqbn from index 12, so
                                ' index 14 is read only for the other logs.
                                If xlogname_new = "Microsoft-Windows-AppLocker/Packaged app-Execution" _
                                                Or xlogname_new = "Microsoft-Windows-AppLocker/Packaged app-Deployment" Then

                                Else
                                    xfieldname = "Fqbn"
                                    Try
                                        If xevent.Properties.Count > 14 Then
                                            xdt_events_row(xfieldname) = xevent.Properties(14).Value.ToString()
                                        End If
                                    Catch ex As Exception
                                        xerror = Err.Description
                                        write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "Feld " & xfieldname, xerror)
                                        status_fehler_show(xerror, True)
                                        Mail_messages_add(True, xerror, "01_Prüfen")
                                    End Try
                                End If

                            End If

                            '------------------------------------------
                            '2. DB, Tabelle Events
                            '------------------------------------------

                            Dim xnew_id As Long = get_next_id("events")
                            ' Saving is keyed on the new ID. First a row holding only that ID is
                            ' inserted with db_execute. Then the filled DataRow receives the same
                            ' ID, is added to dt_events, and dt_to_db is called with the table,
                            ' the table name and "ID" as the key column.
                            Dim xsql_ins As String = "INSERT INTO events (ID) VALUES (" & xnew_id & ")"

                            db_execute(xsql_ins, False)
                            dt_to_db(dt_events, "events", "ID")

                            ' If either step leaves error_description set, the function ends with
                            ' False, and the remaining events of this reader are not imported in
                            ' this run.
                            If error_description <> "" Then
                                xerror = error_description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "events get_next_ID", xerror)
                                status_fehler_show(xerror, True)
                                Exit Function
                            End If

                            Try
                                xdt_events_row("ID") = xnew_id
                                dt_events.Rows.Add(xdt_events_row)
                                dt_to_db(dt_events, "events", "ID")
                                If error_description <> "" Then
                                    xerror = error_description
                                    write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "dt_to_db", xerror)
                                    status_fehler_show(xerror, True)
                                    Exit Function
                                End If

                            Catch ex As Exception
                                xerror = Err.Description
                                write_log(True, vlog_file, vlog_table, True, "start_import_05_log_to_DB()", "dt_to_db", xerror)
                                status_fehler_show(xerror, True)
                                Exit Function
                            End Try
                        End If
                    End If
                End If
                xevent = logReader.ReadEvent

            Loop

            '------------------------------------------------------
            start_import_05_log_to_DB = True
        Catch ex As Exception
            'not exit function

            start_import_05_log_to_DB = False
            ' Reaching this catch ends the reading of this reader with False. Nothing is logged or
            ' shown, and start_import_03_log goes on with its next file.
            Exit Try

        End Try
    End Function

    ''' <summary>
    ''' Deletes old files in vImport_Directory whose names start with "Druck_" and end in ".xls",
    ''' judged by the date embedded in the name. The cutoff is today minus vDelete_after_days,
    ''' encoded as year*10000 + month*100 + day, so calendar order equals numeric order and the
    ''' check is a plain number comparison. Each deletion is recorded as a non-error mail message. A
    ''' failure on one file is reported and the loop continues; only a failure outside the per-file
    ''' block returns False.
    ''' </summary>
    Function start_import_20_delete_files() As Boolean

        start_import_20_delete_files = False

        Dim xerror As String = ""
        Dim xdate_before As Date
        Dim xdate_filter As Double

        Try

            xdate_before = DateAdd(DateInterval.Day, vDelete_after_days * -1, Today)

            xdate_filter = Year(xdate_before) * 10000
            ' Format with "MM" and "dd" returns two-digit text that VB converts implicitly to a
            ' number in the arithmetic; for example, "03" * 100 adds 300.
            xdate_filter = xdate_filter + Format(xdate_before, "MM") * 100
            xdate_filter = xdate_filter + Format(xdate_before, "dd")

            Dim Filenames() As String = System.IO.Directory.GetFiles(vImport_Directory)
            For Each xdatei In Filenames
                Dim xfile As String = class_h_file.filename_get(xdatei)

                ' Files without the "Druck_" prefix jump straight to naechste_file, the label at
                ' the end of the loop body, so they are neither parsed nor deleted.
                If Left(xfile, 6) = "Druck_" Then
                Else
                    GoTo naechste_file
                End If

                Try
                    If Right(xfile, 4) = ".xls" Then
                        ' The ten characters after the prefix are read as a date with underscores
                        ' between its parts: "Druck_YYYY_MM_DD..." gives "YYYY_MM_DD", which
                        ' becomes the number YYYYMMDD. If those characters are not digits and
                        ' underscores, CDbl throws, and the catch below reports the problem for
                        ' that file only.
                        Dim xfiledate_long As Double = CDbl(Replace(Mid(xfile, 7, 10), "_", ""))

                        ' Only files dated strictly before the cutoff are deleted; a file dated
                        ' exactly on the cutoff day is kept.
                        If xdate_filter > xfiledate_long Then
                            File.Delete(xdatei)
                            Mail_messages_add(False, "Alte Importdatei '" & xfile & "' gelöscht.", "00_Allgemein")
                        End If

                    End If

                Catch ex As Exception
                    xerror = "Beim Löschen der alten Importdatei '" & xfile & "' ist ein Fehler aufgetreten (" & Err.Description & ")."
                    write_log(True, vlog_file, vlog_table, True, "start_import_20_delete_files()", "File delete", xerror)
                    status_fehler_show(xerror, True)
                    Mail_messages_add(True, xerror, "00_Allgemein")
                End Try

naechste_file:
            Next

        Catch ex As Exception
            xerror = "Beim Löschen der alten Importdateien (vor " & Format(xdate_before, "dd.MM.yyyy") & ") ist ein Fehler aufgetreten (" & Err.Description & ")."
            write_log(True, vlog_file, vlog_table, True, "start_import_20_delete_files()", "File delete", xerror)
            status_fehler_show(xerror, True)
            Mail_messages_add(True, xerror, "00_Allgemein")
            Exit Function
        End Try

        start_import_20_delete_files = True

    End Function

    Function start_import_10_write_DB(xmanuell As Boolean) As Boolean

        Exit Function

    End Function
    ''' <summary>
    ''' Appends one entry to dt_Mail_messages, which Start_Import clears at the start of every run.
    ''' xerror flags an error, and xtyp is a group label, such as "01_Prüfen" for reading problems
    ''' or "00_Allgemein" for file cleanup. Any failure to add the row is swallowed, so reporting
    ''' can never interrupt an import.
    ''' </summary>
    Sub Mail_messages_add(xerror As Boolean, xmessage As String, xtyp As String)
        Try
            Dim xrow As DataRow = dt_Mail_messages.NewRow
            xrow("error") = xerror
            xrow("message") = xmessage
            xrow("typ") = xtyp
            dt_Mail_messages.Rows.Add(xrow)
        Catch ex As Exception
            'do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Ends a run: mail_erstellen is called on a new Class_Mail instance, a closing "Ende" entry is
    ''' written to the log, and Timer_ende is enabled. What follows is left to that timer's handler
    ''' on the form.
    ''' </summary>
    Sub beenden()

        Dim xClass_Mail As New Class_Mail
        xClass_Mail.mail_erstellen()
        write_log(False, vlog_file, vlog_table, False, "Beenden()", "Ende", "")
        f.Timer_ende.Enabled = True

    End Sub
End Class
