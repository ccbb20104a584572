''' <summary>
''' Manages one shared OleDb connection and its settings. db_set or the defaults from Allgemein pick
''' a Jet file or an SQLOLEDB server, and db_open builds the connection string from them. Each
''' helper then opens, runs its SQL and closes. Because db_close restores the defaults, settings
''' given by db_set last only until the next close. The query and execute helpers log failures and
''' return a sentinel instead of throwing. The sql_ functions turn values into SQL text for
''' dt_to_db, dv_to_db and for callers building statements.
''' </summary>
Public Class class_h_db
    ''' <summary>
    ''' Read by db_open: 1 builds a Jet connection string and 2 an SQLOLEDB one. 0 makes db_open
    ''' load the defaults first, and any other value leaves the connection string empty.
    ''' </summary>
    Private Shared xdb_typ As Integer = 0
    Private Shared xdb_name As String = ""
    Private Shared xdb_user As String = ""
    Private Shared xdb_pwd As String = ""
    Private Shared xdb_server As String = ""
    ''' <summary>
    ''' A single connection shared by every helper and caller; db_set replaces it with a new,
    ''' unopened one.
    ''' </summary>
    Private Shared xdb As New OleDb.OleDbConnection

    ''' <summary>
    ''' db_close calls this after every close, which is what undoes an earlier db_set.
    ''' </summary>
    Public Shared Sub db_set_default()
        xdb_name = Allgemein.v_db_name
        xdb_typ = Allgemein.v_db_typ
        xdb_user = Allgemein.v_db_user
        xdb_pwd = Allgemein.v_db_pwd
        xdb_server = Allgemein.v_db_server
    End Sub

    Public Shared Sub db_set(ByVal db_typ As Integer, ByVal db_name As String, ByVal db_user As String, ByVal db_pwd As String, ByVal db_server As String)
        xdb_name = db_name
        xdb_typ = db_typ
        xdb_user = db_user
        xdb_pwd = db_pwd
        xdb_server = db_server

        xdb = New OleDb.OleDbConnection
    End Sub

    ''' <summary>
    ''' Creates an empty database file through the ADOX catalog with the Jet provider. Errors from
    ''' Create are not caught, so True only reports that the call returned.
    ''' </summary>
    Public Shared Function db_create_AccessDB(ByVal xfilename As String) As Boolean
        Dim CAT
        CAT = CreateObject("ADOX.Catalog")
        Call CAT.create("Provider=Microsoft.Jet.OLEDB.4.0; Data Source=" & xfilename)
        db_create_AccessDB = True
    End Function

    Public Shared Function db_open() As Boolean
        If xdb_typ = 0 Then
            db_set_default()
        End If

        Dim _ConString As String = ""

        Select Case xdb_typ
            Case 1
                _ConString = "Provider=Microsoft.Jet.OLEDB.4.0;Data source=" & xdb_name
            Case 2
                ' For type 2, an empty user selects Windows authentication (SSPI). A user without
                ' a password sends only User Id; otherwise both are sent.
                If xdb_user = "" Then
                    _ConString = "Provider=SQLOLEDB;Data Source=" & xdb_server & ";Initial Catalog=" & xdb_name & ";Integrated Security=SSPI"
                Else
                    If xdb_pwd = "" Then
                        _ConString = "Provider=SQLOLEDB;Data Source=" & xdb_server & ";Initial Catalog=" & xdb_name & ";User Id=" & xdb_user
                    Else
                        _ConString = "Provider=SQLOLEDB;Data Source=" & xdb_server & ";Initial Catalog=" & xdb_name & ";User Id=" & xdb_user & ";Password=" & xdb_pwd
                    End If
                End If

        End Select

        ' On failure this returns False and stores the message without logging. The helpers ignore
        ' that result, so their command then fails on the closed connection and logs instead.
        Try
            xdb.ConnectionString = _ConString
            If xdb.State <> ConnectionState.Open Then
                xdb.Open()
            End If
            db_open = True
        Catch ex As Exception
            db_open = False
            Class_h.error_description = Err.Description
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Closes the connection if needed and resets the settings to defaults. The Finally assignment
    ''' runs last, so the result is True even after an exception.
    ''' </summary>
    Public Shared Function db_close() As Boolean
        Try
            If xdb.State <> ConnectionState.Closed Then
                xdb.Close()
            End If
            db_set_default()
        Catch ex As Exception
            db_close = False
        Finally
            db_close = True
        End Try
    End Function

    ''' <summary>
    ''' Max id plus one: a max of 41 gives 42, and an empty table (null max, read as 0 by
    ''' get_double) gives 1. A failed query keeps get_double's -1 so the caller can test for a
    ''' negative value.
    ''' </summary>
    Public Shared Function get_next_id(ByVal xtabelle As String) As Long
        Dim xsql As String = "select max(id) as max1 from [" & xtabelle & "]"
        Dim nr As Long = get_double(xsql)
        If nr >= 0 Then
            nr = nr + 1
        End If
        Return nr
    End Function

    Public Shared Function add_new_db_dt(ByVal xtabelle As String, ByVal dt As DataTable) As Long
        Try
            add_new_db_dt = -1
            Dim dtrow As DataRow
            ' get_next_id closes the connection, which resets the settings, so those of the caller
            ' are set again for the insert. A failed id lookup inserts nothing.
            Dim xeinstellungen() As Object = {xdb_typ, xdb_name, xdb_user, xdb_pwd, xdb_server}
            Dim newid As Long = get_next_id(xtabelle)
            If newid < 0 Then
                Exit Function
            End If
            db_set(xeinstellungen(0), xeinstellungen(1), xeinstellungen(2), xeinstellungen(3), xeinstellungen(4))
            Dim xstr As String = "INSERT INTO [" & xtabelle & "] (ID) VALUES (" & newid & ")"
            ' False lets db_execute open and close the connection with the settings just restored.
            ' Only a positive row count adds the matching row, with just ID set, to dt, which must
            ' have an ID column.
            Dim i As Integer = db_execute(xstr, False)
            If i > 0 Then
                dtrow = dt.NewRow
                dtrow.Item("ID") = newid
                dt.Rows.Add(dtrow)
                add_new_db_dt = newid
            Else
                add_new_db_dt = -1
            End If
        Catch ex As Exception
            add_new_db_dt = -1
        End Try
    End Function

    ''' <summary>
    ''' A null result gives 0, and any error gives -1 after logging, so a real value of -1 looks
    ''' like a failure.
    ''' </summary>
    Public Shared Function get_double(ByVal xsql As String) As Double
        Dim xret As Double = -1
        Try

            db_open()
            Dim xcomm As New OleDb.OleDbCommand
            xcomm.CommandText = xsql
            xcomm.Connection = xdb
            If IsDBNull(xcomm.ExecuteScalar) Then
                xret = 0
            Else
                xret = xcomm.ExecuteScalar
            End If
            db_close()
        Catch ex As Exception
            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "get_double()", xsql, Err.Description)
            db_close()
        End Try
        Return xret
    End Function

    ''' <summary>
    ''' Null and failure both give False. Other scalars are converted, so a count of 3 gives True
    ''' and 0 gives False.
    ''' </summary>
    Public Shared Function get_boolean(ByVal xsql As String) As Boolean
        Dim xret As Boolean = False
        Try

            db_open()
            Dim xcomm As New OleDb.OleDbCommand
            xcomm.CommandText = xsql
            xcomm.Connection = xdb
            If IsDBNull(xcomm.ExecuteScalar) Then
                xret = False
            Else
                xret = xcomm.ExecuteScalar
            End If
            db_close()
        Catch ex As Exception
            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "get_boolean()", xsql, Err.Description)
            db_close()
        End Try
        Return xret
    End Function

    ''' <summary>
    ''' 1900-01-01 00:00 is returned both for a null result and for a failure.
    ''' </summary>
    Public Shared Function get_date(ByVal xsql As String) As DateTime
        Dim xret As DateTime = New DateTime(1900, 1, 1, 0, 0, 0)
        Try

            db_open()
            Dim xcomm As New OleDb.OleDbCommand
            xcomm.CommandText = xsql
            xcomm.Connection = xdb
            If IsDBNull(xcomm.ExecuteScalar) Then
            Else
                xret = xcomm.ExecuteScalar
            End If
            db_close()
            db_set_default()
        Catch ex As Exception
            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "get_date()", xsql, Err.Description)
            db_close()
        End Try
        Return xret
    End Function


    ''' <summary>
    ''' Trim drops leading and trailing spaces. Null and errors both give an empty string.
    ''' </summary>
    Public Shared Function get_string(ByVal xsql As String) As String
        get_string = ""

        Try
            db_open()
            Dim xcomm As New OleDb.OleDbCommand
            xcomm.CommandText = xsql
            xcomm.Connection = xdb
            If IsDBNull(xcomm.ExecuteScalar) Then
                get_string = ""
            Else
                get_string = Trim(xcomm.ExecuteScalar)
            End If
            db_close()
        Catch ex As Exception
            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "get_sring()", xsql, Err.Description)
            db_close()
        End Try

        Return get_string

    End Function

    ''' <summary>
    ''' Returns Nothing on failure. xsilent suppresses the message box titled xcaption, but the
    ''' error is logged either way.
    ''' </summary>
    Public Shared Function db_to_dt(ByVal xsql As String, ByVal xsilent As Boolean, ByVal xcaption As String) As DataTable
        db_to_dt = Nothing

        Try

            db_open()
            Dim da As New OleDb.OleDbDataAdapter
            Dim dcomm As New OleDb.OleDbCommand
            dcomm.Connection = xdb
            dcomm.CommandText = xsql
            da.SelectCommand = dcomm
            Dim dt As New DataTable
            ' FillSchema before Fill gives the table the source column types and key before the
            ' rows are loaded.
            da.FillSchema(dt, SchemaType.Source)
            da.Fill(dt)
            db_to_dt = dt
            db_close()
            db_set_default()
        Catch ex As Exception
            Class_h.error_description = Err.Description
            If xsilent = False Then
                MsgBox("Function db_to_dt():" & vbCrLf & "SQL: " & xsql & vbCrLf & " Err: " & Err.Description, MsgBoxStyle.Critical, xcaption)
            End If
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "db_to_dt()", xsql, Err.Description)
            db_close()
        End Try

    End Function

    ''' <summary>
    ''' Returns xnullvalue for DBNull, and also for an out-of-range row or unknown column, whose
    ''' message is kept in Class_h.error_description.
    ''' </summary>
    Public Shared Function nz(ByVal dt As DataTable, ByVal xrow As Integer, ByVal xcolumn As String, ByVal xnullvalue As Object) As Object
        nz = xnullvalue
        Try
            If IsDBNull(dt.Rows(xrow).Item(xcolumn)) Then
                nz = xnullvalue
            Else
                nz = dt.Rows(xrow).Item(xcolumn)
            End If
        Catch ex As Exception
            Class_h.error_description = Err.Description
        End Try
    End Function

    ''' <summary>
    ''' With xopen True the caller has already opened the connection, so nothing is opened or closed
    ''' here. With False it opens here and closes in Finally. Returns -1 on failure.
    ''' </summary>
    Public Shared Function db_execute(ByVal xsql As String, ByVal xopen As Boolean) As Integer
        'Rückgabeparameter: Count
        db_execute = -1
        Try

            If xopen = False Then
                db_open()
            End If

            Dim xcomm As New OleDb.OleDbCommand
            xcomm.Connection = xdb
            xcomm.CommandText = xsql
            ' In seconds; a longer statement fails and returns -1.
            xcomm.CommandTimeout = 6
            db_execute = xcomm.ExecuteNonQuery

        Catch ex As Exception
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "dv_execute()", "SQL: " & xsql, Err.Description)
            Class_h.error_description = Err.Description
            db_execute = -1
            ' This close also resets the settings to defaults, even when xopen is True and the
            ' caller opened the connection itself.
            db_close()
            If xopen = False Then
                db_set_default()
            End If
        Finally
            If xopen = False Then
                db_close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Sends one UPDATE per row, keyed by xid_feld, and stops at the first -1 with False, leaving
    ''' earlier rows updated. Example under a comma-decimal culture: columns ID, Name, Menge with
    ''' row 7, "Abc", 3.5 give UPDATE t SET Name = 'Abc',Menge = 3.50 WHERE ID = 7.
    ''' </summary>
    Public Shared Function dt_to_db(ByVal dt As DataTable, ByVal xtabelle As String, ByVal xid_feld As String) As Boolean
        dt_to_db = False
        Try

            Dim i, J As Integer
            Dim xfeldname As String
            Dim xfeldwert As String
            Dim xset As String = ""

            For i = 0 To dt.Rows.Count - 1

                xfeldname = ""
                xfeldwert = ""
                xset = ""

                For J = 0 To dt.Columns.Count - 1
                    xfeldname = dt.Columns(J).ColumnName
                    If LCase(xfeldname) <> LCase(xid_feld) Then
                        ' Dates go through sql_datum with time and strings through sql_string.
                        ' Every other type goes through sql_zahl with two decimals, so 5 becomes
                        ' 5.00 and Boolean True becomes -1.00.
                        Select Case dt.Columns(J).DataType.Name
                            Case "DateTime"
                                If IsDBNull(dt.Rows(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    Dim xdatum As DateTime = dt.Rows(i).Item(J)
                                    xfeldwert = sql_datum(xdatum, False) & ","
                                End If
                            Case "String"
                                If IsDBNull(dt.Rows(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    Dim xbez As String = dt.Rows(i).Item(J).ToString
                                    xfeldwert = sql_string(xbez) & ","
                                End If
                            Case Else
                                If IsDBNull(dt.Rows(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    xfeldwert = sql_zahl(dt.Rows(i).Item(J), 2) & ","
                                End If
                        End Select
                        xset = xset & xfeldname & " = " & xfeldwert
                    End If
                Next

                ' Drops the trailing comma. If dt holds only the key column, xset is empty, Left
                ' gets -1 and raises, and the Catch returns False.
                xset = Left(xset, Len(xset) - 1)

                Dim xstr As String = "UPDATE " & xtabelle & " SET " & xset
                xstr = xstr & " WHERE " & xid_feld & " = " & dt.Rows(i).Item(xid_feld)

                Dim ii As Integer = db_execute(xstr, False)
                ' A row with no match returns 0, not -1, so the loop continues.
                If ii = -1 Then
                    Exit Function
                End If
            Next
            dt_to_db = True

        Catch ex As Exception

            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "dt_to_db()", xtabelle, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Works like dt_to_db but walks only the rows visible in dv, in view order. Column names and
    ''' types come from the underlying table.
    ''' </summary>
    Public Shared Function dv_to_db(ByVal dv As DataView, ByVal xtabelle As String, ByVal xid_feld As String) As Boolean
        dv_to_db = False
        Try

            Dim i, J As Integer
            Dim xfeldname As String
            Dim xfeldwert As String
            Dim xset As String = ""

            Dim dt As DataTable = dv.Table

            For i = 0 To dv.Count - 1

                xfeldname = ""
                xfeldwert = ""
                xset = ""

                For J = 0 To dt.Columns.Count - 1
                    xfeldname = dt.Columns(J).ColumnName
                    If LCase(xfeldname) <> LCase(xid_feld) Then
                        Select Case dt.Columns(J).DataType.Name
                            Case "DateTime"
                                If IsDBNull(dv(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    Dim xdatum As DateTime = dv(i).Item(J)
                                    xfeldwert = sql_datum(xdatum, False) & ","
                                End If
                            Case "String"
                                If IsDBNull(dv(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    Dim xbez As String = dv(i).Item(J).ToString
                                    xfeldwert = sql_string(xbez) & ","
                                End If
                            Case Else
                                If IsDBNull(dv(i).Item(J)) Then
                                    xfeldwert = " Null,"
                                Else
                                    xfeldwert = sql_zahl(dv(i).Item(J), 2) & ","
                                End If
                        End Select
                        xset = xset & xfeldname & " = " & xfeldwert
                    End If
                Next

                xset = Left(xset, Len(xset) - 1)

                Dim xstr As String = "UPDATE " & xtabelle & " SET " & xset
                xstr = xstr & " WHERE " & xid_feld & " = " & dv(i).Item(xid_feld)

                Dim ii As Integer = db_execute(xstr, False)
                If ii = -1 Then
                    Exit Function
                End If
            Next
            dv_to_db = True

        Catch ex As Exception

            Class_h.error_description = Err.Description
            Class_h_log.write_log(Allgemein.vlog_eventlog, Allgemein.vlog_file, Allgemein.vlog_table, True, "dv_to_db()", xtabelle, Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Empty or Nothing gives the unquoted keyword Null. Otherwise apostrophes become an acute
    ''' accent and percent signs become spaces before quoting, so O'Neil 5% gives 'O´Neil 5 '.
    ''' </summary>
    Public Shared Function sql_string(ByVal xstring As String) As String
        If Len(xstring) = 0 Then
            Return "Null"
        End If

        xstring = Replace(xstring, "'", "´")
        xstring = Replace(xstring, "%", " ")

        xstring = "'" & xstring & "'"
        Return xstring
    End Function


    Public Shared Function sql_boolean(ByVal xboolean As Boolean) As String
        If xboolean = True Then
            sql_boolean = " 1 "
        Else
            sql_boolean = " 0 "
        End If
    End Function

    ''' <summary>
    ''' True becomes -1, VB's integer value for True, padded with spaces like sql_boolean.
    ''' </summary>
    Public Shared Function sql_boolean_int(xboolean As Boolean) As String
        If xboolean Then
            Return " -1 "
        End If

        Return " 0 "

    End Function

    ''' <summary>
    ''' Supports 0 to 5 decimals; any other count leaves the format empty, so Format uses its
    ''' default output. The replacements expect a culture that writes a comma decimal separator: 3.5
    ''' with 2 decimals formats as 3,50 and becomes 3.50.
    ''' </summary>
    Public Shared Function sql_zahl(ByVal xzahl As Double, ByVal xkommastellen As Byte) As String
        Dim xformat As String = ""
        Select Case xkommastellen
            Case 0
                xformat = "0"
            Case 1
                xformat = "0.0"
            Case 2
                xformat = "0.00"
            Case 3
                xformat = "0.000"
            Case 4
                xformat = "0.0000"
            Case 5
                xformat = "0.00000"
        End Select

        sql_zahl = Format(xzahl, xformat)
        sql_zahl = Replace(sql_zahl, ".", "")
        sql_zahl = Replace(sql_zahl, ",", ".")

    End Function

    ''' <summary>
    ''' Builds a quoted dd-MM-yyyy HH:mm:ss literal; with xnull_uhr True the time is fixed at
    ''' midnight.
    ''' </summary>
    Public Shared Function sql_datum(ByVal xdate As DateTime, ByVal xnull_uhr As Boolean) As String
        sql_datum = ""
        If xnull_uhr = False Then
            sql_datum = "'" & Format(xdate, "dd") & "-" & Format(xdate, "MM") & "-" & Format(xdate, "yyyy") & " " & Format(xdate, "HH") & ":" & Format(xdate, "mm") & ":" & Format(xdate, "ss") & "'"
        Else
            sql_datum = "'" & Format(xdate, "dd") & "-" & Format(xdate, "MM") & "-" & Format(xdate, "yyyy") & " 00:00:00'"
        End If
    End Function

    ''' <summary>
    ''' Builds a BETWEEN clause to append after a column. The start is midnight of xvon, while the
    ''' end carries only xbis's date with no time part.
    ''' </summary>
    Public Shared Function sql_datum_von_bis(ByVal xvon As DateTime, ByVal xbis As DateTime) As String
        sql_datum_von_bis = " BETWEEN '" & Format(xvon, "dd") & "-" & Format(xvon, "MM") & "-" & Format(xvon, "yyyy") & " 00:00:00'"
        sql_datum_von_bis = sql_datum_von_bis & " AND '" & Format(xbis, "dd") & "-" & Format(xbis, "MM") & "-" & Format(xbis, "yyyy") & "' "
    End Function

    ''' <summary>
    ''' Covers the whole day of xam, from 00:00:00 to 23:59:59.
    ''' </summary>
    Public Shared Function sql_datum_am(ByVal xam As DateTime) As String
        sql_datum_am = " BETWEEN '" & Format(xam, "dd") & "-" & Format(xam, "MM") & "-" & Format(xam, "yyyy") & " 00:00:00'"
        sql_datum_am = sql_datum_am & " AND '" & Format(xam, "dd") & "-" & Format(xam, "MM") & "-" & Format(xam, "yyyy") & " 23:59:59' "
    End Function

End Class
