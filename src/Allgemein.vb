' Holds the program-wide settings, shared tables and main form, and runs startup as a chain of
' steps. main sets defaults, then start_01 reads the INI file next to the executable and checks
' the database. start_05 builds the columns of the in-memory tables, and start_10 prepares and
' shows the form. Each step returns a Boolean, and the first False ends the application. The form
' and tables live at module level, so they must not be used before start_05 and start_10 have set
' them up.
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Math
Module Allgemein

    Public vverzeichnis_programm As String

    Public vversion As String = ""
    Public vcaption As String
    Public voffset_schatten As Integer
    Public vlog_eventlog As Boolean
    Public vlog_file As Boolean
    Public vlog_table As Boolean
    Public vlog_file_name As String

    Public xtext_fehler As String = ""

    Public vcopy As Boolean = False
    Public dt_dateien As New DataTable
    Public dt_events As New DataTable
    Public dt_log As DataTable
    Public dt_cbo_machinename As New DataTable
    Public dt_cbo_logname As New DataTable
    Public dt_Mail_messages As New DataTable


    ''' <summary>
    ''' cl_al here is a Class_Allgemein. start_01 and start_10 each declare a local cl_al of type
    ''' Class_ApplockerLog that hides this field inside those methods.
    ''' </summary>
    Public cl_al As New Class_Allgemein
    Public cl_h As New Class_h

    Public vini_datei As String

    Public v_db_server As String
    Public v_db_name As String
    Public v_db_table As String
    Public v_db_user As String = ""
    Public v_db_pwd As String = ""
    Public v_db_typ As Integer

    ''' <summary>
    ''' Only the INI key credentials_crypt = 1 turns vcredentials_crypt on. The mode, key, IV and
    ''' field names keep these defaults because nothing here reads them from the INI.
    ''' </summary>
    Public vcredentials_crypt As Boolean = False
    Public vcredentials_crypt_unicode As Boolean = False
    Public vcredentials_crypt_mode As Integer = 1
    Public vcredentials_crypt_key As String = "CRYPT_KEY_PLACEHOLDER"
    Public vcredentials_crypt_iv As String = "CRYPT_IV_PLACEHOLDER"
    Public vcredentials_crypt_field_user As String = "SQL_User"
    Public vcredentials_crypt_field_pwd As String = "SQL_pwd"

    Public vstart_abbruch As Boolean = False

    Public vImport_Directory As String = ""
    Public vDelete_after_days As Integer = 8
    Public vEvents_show As Integer = 1000
    Public vQuery_XPath As String = ""
    Public vcomputer_list As String = ""
    Public vexcel_use As Boolean
    Public objexcel As Object
    Public vMail_server As String = ""
    Public vMail_SMTP_user As String = ""
    Public vMail_SMTP_pwd As String = ""
    Public vMail_from As String = ""
    Public vMail_To As String = ""
    Public vMail_CC As String
    Public vMail_subject As String = "AppLockerLog"

    Public vtimer_import_start_seconds As Integer = 10

    ''' <summary>
    ''' The main form is created when the module is first used, so start_01 can already fill its
    ''' text boxes before start_10 shows it.
    ''' </summary>
    Public f As New start
    Public dt As DataTable

    Function start_01() As Boolean

        ' Local instance that hides the module-level cl_al; its status_show reports a missing INI
        ' file.
        Dim cl_al As New Class_ApplockerLog

        Dim verzeichnis_programm As String = cl_h.programm_verzeichnis()
        Dim vstatus As String = ""
        vverzeichnis_programm = verzeichnis_programm

        ' This log call runs before the INI is read, so it uses the logging flags set in main.
        Class_h_log.write_log(False, vlog_file, vlog_table, False, "Start_01", "Start", "Version=" & vversion)

        ' The INI path is the program directory plus the program file name plus ".ini".
        vini_datei = verzeichnis_programm & cl_h.programm_datei & ".ini"
        If Not class_h_file.exists(vini_datei) Then
            vverzeichnis_programm = verzeichnis_programm
            vstatus = "Datei '" & vini_datei & " nicht vorhanden"
            Class_h_log.write_log(True, vlog_file, vlog_table, True, "Start_01", "Start", "Datei '" & vini_datei & " nicht vorhanden")
            ' A missing INI does not stop startup here. vstart_abbruch later makes start_10 start
            ' the cancel timer instead of the import timer.
            cl_al.status_show(vstatus, True)
            vstart_abbruch = True
        Else
            'Einstellungen einlesen
            Dim inhalt As String = cl_h.ini_einlesen(vini_datei, "Import_Directory")
            If inhalt <> "" Then
                If Left(inhalt, 2) = ".\" Then
                    If class_h_directory.get_upper_dir(System.IO.Path.GetDirectoryName(vverzeichnis_programm)) <> "" Then
                        ' Replace with start 1 and count 1 swaps only the first ".\". For example,
                        ' ".\in" becomes the program directory followed by "in", and then gets a
                        ' trailing backslash.
                        inhalt = Replace(inhalt, ".\", vverzeichnis_programm, 1, 1)
                    End If
                End If
                If Left(inhalt, 3) = "..\" Then
                    If class_h_directory.get_upper_dir(System.IO.Path.GetDirectoryName(vverzeichnis_programm)) <> "" Then
                        inhalt = Replace(inhalt, "..\", class_h_directory.get_upper_dir(System.IO.Path.GetDirectoryName(vverzeichnis_programm)), 1, 1)
                    End If
                End If
                ' Reached only when the value still begins with "..", for example a plain "..".
                ' The whole value is then replaced by the program directory.
                If Left(inhalt, 2) = ".." Then
                    If class_h_directory.get_upper_dir(System.IO.Path.GetDirectoryName(vverzeichnis_programm)) <> "" Then
                        inhalt = vverzeichnis_programm
                    End If
                End If
                If Not class_h_directory.exists(inhalt) Then
                End If
                ' Guarantees a trailing backslash so file names can be appended directly. For
                ' example, "D:\logs" becomes "D:\logs\".
                If Right(inhalt, 1) <> "\" Then
                    inhalt = inhalt + "\"
                End If
                f.datei.Text = inhalt
                f.Verzeichnis.Text = inhalt
                vImport_Directory = inhalt
            End If

            ' With no usable Import_Directory, the fallback is the "logs\" folder under the
            ' program directory, created if needed. If creation fails, the value stays empty.
            If vImport_Directory = "" Then
                vImport_Directory = vverzeichnis_programm & "logs\"
                If Not class_h_directory.exists(vImport_Directory) Then
                    If Not class_h_directory.create(vImport_Directory) Then
                        vImport_Directory = ""
                    End If
                End If
            End If

            vQuery_XPath = cl_h.ini_einlesen(vini_datei, "Query_XPath")
            vcomputer_list = cl_h.ini_einlesen(vini_datei, "Computer")
            ' A blank or whitespace-only Computer entry falls back to the local machine name.
            If Trim(vcomputer_list) <> "" Then
                f.Computer.Text = vcomputer_list
            Else
                f.Computer.Text = class_h_environment.computer
            End If
            vMail_server = cl_h.ini_einlesen(vini_datei, "Mail_server")
            vMail_SMTP_user = cl_h.ini_einlesen(vini_datei, "Mail_SMTP_user")
            vMail_SMTP_pwd = cl_h.ini_einlesen(vini_datei, "Mail_SMTP_pwd")
            vMail_from = cl_h.ini_einlesen(vini_datei, "Mail_from")
            vMail_To = cl_h.ini_einlesen(vini_datei, "Mail_To")
            vMail_CC = cl_h.ini_einlesen(vini_datei, "Mail_CC")
            Dim vMail_subject_xtemp As String = cl_h.ini_einlesen(vini_datei, "Mail_subject")
            ' An empty Mail_subject keeps the default "AppLockerLog".
            If vMail_subject_xtemp <> "" Then
                vMail_subject = vMail_subject_xtemp
            End If

            Dim v_xtemp As String = cl_h.ini_einlesen(vini_datei, "Log")
            If v_xtemp <> "" Then
                ' Only "0" turns file logging off; any other value leaves the default set in main.
                If Trim(v_xtemp) = "0" Then
                    vlog_file = False
                End If
            End If

            Dim credentials_crypt_abfrage As String = cl_h.ini_einlesen(vini_datei, "credentials_crypt")
            If credentials_crypt_abfrage <> "" Then
                If Trim(credentials_crypt_abfrage) = "1" Then
                    vcredentials_crypt = True
                End If
            End If

        End If

        ' main sets v_db_typ to 1, so by default the Access file named after the program is used.
        ' Type 2 takes server, database and credentials from the INI. Any other value skips
        ' database setup.
        Select Case v_db_typ
            Case 1
                v_db_name = verzeichnis_programm & cl_h.programm_datei & ".mdb"
                If v_db_name = "" Then
                    MsgBox("In der Datei '" & class_h_file.filename_get(vini_datei) & "' ist keine Datenbank definiert (Datenbank= ...).", MsgBoxStyle.Critical, vcaption)
                    ' Exit Function without a Return gives False, so main ends the application.
                    Exit Function
                Else
                    If Not class_h_file.exists(v_db_name) Then
                        MsgBox("Die Datei '" & v_db_name & "' wurde nicht gefunden.", MsgBoxStyle.Critical, vcaption)
                        Exit Function
                    End If
                End If

            Case 2
                v_db_server = cl_h.ini_einlesen(vini_datei, "SQL_Server")
                v_db_name = cl_h.ini_einlesen(vini_datei, "SQL_DB")
                v_db_user = cl_h.ini_einlesen(vini_datei, "SQL_User")
                v_db_pwd = cl_h.ini_einlesen(vini_datei, "SQL_pwd")
                If v_db_server = "" Then
                    MsgBox("In der Datei '" & class_h_file.filename_get(vini_datei) & "' ist kein SQL-Server definiert (SQL_Server= ...).", MsgBoxStyle.Critical, vcaption)
                    Exit Function
                Else
                    If v_db_name = "" Then
                        MsgBox("In der Datei '" & class_h_file.filename_get(vini_datei) & "' ist keine SQL-Datenbank definiert (SQL_DB=...).", MsgBoxStyle.Critical, vcaption)
                        Exit Function
                    End If
                End If
        End Select

        ' The database is opened and closed right away as a reachability test. A failure only
        ' shows a message, and startup still returns True.
        If v_db_typ > 0 Then
            If Not class_h_db.db_open Then
                MsgBox("Auf die Datenbank '" & v_db_name & "' kann nicht zugegriffen werden (" & cl_h.error_description & ").", MsgBoxStyle.Critical, vcaption)
            End If
            class_h_db.db_close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Defines the columns of dt_dateien and dt_Mail_messages; the ID columns number new rows
    ''' automatically. It must run only once, because adding a column name twice throws, and the
    ''' empty Catch would hide that. It always returns True.
    ''' </summary>
    Function start_05() As Boolean
        Dim dt_column As New DataColumn

        Try
            dt_dateien.TableName = "Dateien"
            With dt_column
                .ColumnName = "ID"
                .DataType = System.Type.GetType("System.Int32")
                .AutoIncrement = True
            End With
            dt_dateien.Columns.Add(dt_column)

            dt_column = New DataColumn
            With dt_column
                .ColumnName = "Dateiname"
                .DataType = System.Type.GetType("System.String")
            End With
            dt_dateien.Columns.Add(dt_column)

            dt_column = New DataColumn
            With dt_column
                .ColumnName = "Computer"
                .DataType = System.Type.GetType("System.String")
            End With
            dt_dateien.Columns.Add(dt_column)

            dt_column = New DataColumn
            With dt_column
                .ColumnName = "Zeilen"
                .DataType = System.Type.GetType("System.Int32")
            End With
            dt_dateien.Columns.Add(dt_column)

            dt_column = New DataColumn
            With dt_column
                .ColumnName = "error"
                .DataType = System.Type.GetType("System.String")
            End With
            dt_dateien.Columns.Add(dt_column)


            dt_Mail_messages.TableName = "Messages"
            dt_column = New DataColumn
            With dt_column
                .ColumnName = "ID"
                .DataType = System.Type.GetType("System.Int32")
                .AutoIncrement = True
            End With
            dt_Mail_messages.Columns.Add(dt_column)

            dt_column = New DataColumn
            With dt_column
                .ColumnName = "typ"
                .DataType = System.Type.GetType("System.String")
            End With
            dt_Mail_messages.Columns.Add(dt_column)
            dt_column = New DataColumn
            With dt_column
                .ColumnName = "error"
                .DataType = System.Type.GetType("System.Boolean")
            End With
            dt_Mail_messages.Columns.Add(dt_column)
            dt_column = New DataColumn
            With dt_column
                .ColumnName = "message"
                .DataType = System.Type.GetType("System.String")
            End With
            dt_Mail_messages.Columns.Add(dt_column)
        Catch ex As Exception

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Always returns True, so the chain in main always goes on to start_10.
    ''' </summary>
    Function start_08() As Boolean
        Return True
    End Function
    Sub start_10()

        ' One ToolTip component serves all the form controls listed below.
        Dim tooltip1 As New ToolTip()

        tooltip1.SetToolTip(f.Import_btn, "Import starten (manuell)")
        tooltip1.SetToolTip(f.datei, "Datei (manuell)")
        tooltip1.SetToolTip(f.datei_btn, "Datei wählen")
        tooltip1.SetToolTip(f.Verzeichnis_btn, "Verzeichnis wählen")
        tooltip1.SetToolTip(f.Label_version, "Version")
        tooltip1.SetToolTip(f.btn_cancel, "Import abbrechen")
        tooltip1.SetToolTip(f.anz_lbl, "Anzahl Events")
        tooltip1.SetToolTip(f.Button1, "Filter rücksetzen (alle anzeigen)")
        tooltip1.SetToolTip(f.Button2, "in Zwischenablage kopieren (selektierte Events)")
        tooltip1.SetToolTip(f.Button3, "in Zwischenablage kopieren (alle)")
        tooltip1.SetToolTip(f.Button4, "in Excel ausgeben (alle)")

        f.Text = vcaption
        f.Label_version.Text = vversion

        Dim cl_al As New Class_ApplockerLog
        ' Loads the event view data before the form is shown.
        cl_al.events_recordsource(False)

        ' Only one of the two timers is enabled. After a failed start the cancel button is
        ' disabled and Timer_abbruch takes over; otherwise Timer_import_start begins the automatic
        ' import.
        If vstart_abbruch Then
            f.btn_cancel.Enabled = False
            f.Timer_abbruch.Enabled = True
        Else
            f.Timer_import_start.Enabled = True
        End If

        Try
            ' Application.Run blocks until the form closes. Any exception that escapes the message
            ' loop is shown using Err.Description.
            Application.Run(f)
        Catch ex As System.Exception
            MsgBox(Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' The Windows Forms UI, clipboard and dialogs need a single-threaded apartment.
    ''' </summary>
    <STAThread>
    Public Sub main()
        ' These defaults must be set before start_01, because it reads v_db_typ and the logging
        ' flags. The log file is named after the program file without its extension and sits in
        ' the program directory.
        vversion = "0.08"
        vcaption = "AppLockerLog"

        v_db_typ = 1
        vexcel_use = True
        vlog_eventlog = False
        vlog_file = True
        vlog_table = False
        vlog_file_name = cl_h.programm_verzeichnis & class_h_file.filename_without_extension_get(cl_h.programm_datei) & ".log"

        Application.EnableVisualStyles()

        ' Each step runs only if the one before it returned True; any False ends with
        ' Application.Exit.
        If Not start_01() Then
            Application.Exit()
        Else
            If Not start_05() Then
                Application.Exit()
            Else
                If Not start_08() Then
                    Application.Exit()
                Else
                    start_10()
                End If
            End If
        End If

    End Sub

End Module
