' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono does not implement. The
' classes carry the names that class_h_db uses, with only the members it calls, and hand the work
' on to SQLite: the "Data source" file of the connection string is an SQLite database. The Jet
' SQL that the program sends is translated: "TOP n" becomes "LIMIT n", and the date literals
' 'dd-MM-yyyy HH:mm:ss' become 'yyyy-MM-dd HH:mm:ss', so dates sort and read back as dates.

Namespace AppLockerLog.OleDb

    Public Class OleDbConnection

        Private xverbindung As SqliteConnection

        Public Property ConnectionString As String = ""

        Public ReadOnly Property State As ConnectionState
            Get
                If xverbindung Is Nothing Then
                    Return ConnectionState.Closed
                End If
                Return xverbindung.State
            End Get
        End Property

        ''' <summary>
        ''' Opens the database file named by "Data source"; a missing file fails, as with Jet.
        ''' </summary>
        Public Sub Open()
            Dim xtreffer As Match = Regex.Match(ConnectionString, "Data source=([^;]*)", RegexOptions.IgnoreCase)
            If Not xtreffer.Success Then
                Throw New InvalidOperationException("Keine Datenquelle in '" & ConnectionString & "'.")
            End If
            xverbindung = New SqliteConnection("Data Source=" & xtreffer.Groups(1).Value.Trim() & ";FailIfMissing=True")
            xverbindung.Open()
        End Sub

        Public Sub Close()
            If Not xverbindung Is Nothing Then
                xverbindung.Close()
            End If
        End Sub

        Friend Function Befehl(ByVal xsql As String) As SqliteCommand
            If State <> ConnectionState.Open Then
                Throw New InvalidOperationException("Die Verbindung ist nicht geöffnet.")
            End If
            Return New SqliteCommand(Uebersetzen(xsql), xverbindung)
        End Function

        ''' <summary>
        ''' Jet SQL to SQLite: "select top 5 a from t" becomes "select a from t LIMIT 5", and
        ''' '31-12-2026 23:59:58' becomes '2026-12-31 23:59:58'.
        ''' </summary>
        Friend Shared Function Uebersetzen(ByVal xsql As String) As String
            Dim xtop As Match = Regex.Match(xsql, "^\s*select\s+top\s+(\d+)\s+", RegexOptions.IgnoreCase)
            If xtop.Success Then
                xsql = "SELECT " & xsql.Substring(xtop.Length) & " LIMIT " & xtop.Groups(1).Value
            End If
            Return Regex.Replace(xsql, "'(\d{2})-(\d{2})-(\d{4}) (\d{2}:\d{2}:\d{2})'", "'$3-$2-$1 $4'")
        End Function

    End Class

    Public Class OleDbCommand

        Public Property CommandText As String = ""
        Public Property Connection As OleDbConnection
        Public Property CommandTimeout As Integer = 30

        Public Function ExecuteScalar() As Object
            Using xbefehl As SqliteCommand = Connection.Befehl(CommandText)
                Return xbefehl.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using xbefehl As SqliteCommand = Connection.Befehl(CommandText)
                xbefehl.CommandTimeout = CommandTimeout
                Return xbefehl.ExecuteNonQuery()
            End Using
        End Function

    End Class

    Public Class OleDbDataAdapter

        Public Property SelectCommand As OleDbCommand

        Public Function FillSchema(ByVal dataTable As DataTable, ByVal schemaType As SchemaType) As DataTable
            Using xadapter As New SqliteDataAdapter(SelectCommand.Connection.Befehl(SelectCommand.CommandText))
                Return xadapter.FillSchema(dataTable, schemaType)
            End Using
        End Function

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using xadapter As New SqliteDataAdapter(SelectCommand.Connection.Befehl(SelectCommand.CommandText))
                Return xadapter.Fill(dataTable)
            End Using
        End Function

    End Class

End Namespace
