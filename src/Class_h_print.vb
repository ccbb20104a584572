' Queries the local printers through WMI using late-bound Win32_Printer objects, where "." means
' the local computer. It can read the default printer, set a new default by name, and list all
' printer names in a one-column DataTable. A separate helper estimates the height of wrapped text.
Imports System.Data.SqlClient

Public Class Class_h_print


    ''' <summary>
    ''' No error handling here. If several rows match, the last name wins, and an empty string is
    ''' returned when none does.
    ''' </summary>
    Public Shared Function printer_get_default() As String
        printer_get_default = ""
        Dim xcomputer = "."
        Dim xcimv2 = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & xcomputer & "\root\cimv2")
        Dim xprinters = xcimv2.ExecQuery("Select * from Win32_Printer where default = true")

        For Each xprinter In xprinters
            printer_get_default = xprinter.name
        Next


    End Function

    Public Shared Sub printer_set_default(ByVal xdruckername As String)
        ' Any failure, including an unknown printer name, is swallowed and leaves the default
        ' unchanged.
        Try

            Dim xcomputer = "."
            Dim xcimv2 = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & xcomputer & "\root\cimv2")
            ' Backslashes and single quotes are escaped for the WQL string literal, so "\\srv\P1"
            ' is queried as "\\\\srv\\P1".
            Dim xname As String = Replace(Replace(xdruckername, "\", "\\"), "'", "\'")
            Dim xprinters = xcimv2.ExecQuery("Select * from Win32_Printer where name = '" & xname & "'")
            For Each xprinter In xprinters
                xprinter.SetDefaultPrinter()
            Next
        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Returns Nothing both when no printer exists and when the query fails, so callers must check
    ''' for Nothing before binding.
    ''' </summary>
    Public Shared Function printer_list() As DataTable
        printer_list = Nothing

        Dim dt As New DataTable
        dt.TableName = "Drucker"
        Dim NewCol As New DataColumn
        With NewCol
            .ColumnName = "Drucker"
            .DataType = System.Type.GetType("System.String")
            .AllowDBNull = True
            .MaxLength = 250
        End With
        dt.Columns.Add(NewCol)

        Try
            'Lokaler Drucker
            Dim xcomputer = "."
            Dim xcimv2 = GetObject("winmgmts:{impersonationLevel=impersonate}!\\" & xcomputer & "\root\cimv2")
            Dim xprinters = xcimv2.ExecQuery("Select * from Win32_Printer")
            If xprinters.count > 0 Then
                For Each xprinter In xprinters
                    Dim NewRow As DataRow = dt.NewRow
                    NewRow("drucker") = xprinter.name
                    dt.Rows.Add(NewRow)
                Next
                printer_list = dt
            Else
                printer_list = Nothing
            End If
        Catch ex As Exception
            printer_list = Nothing
        End Try

    End Function

    ''' <summary>
    ''' If the text is wider than B, the height is scaled by the number of wrapped lines, which is
    ''' not rounded. For example, width 250, B 100 and height 12 give 30.
    ''' </summary>
    Public Shared Function textbox_height(S As SizeF, B As Double) As Double
        textbox_height = Nothing
        If S.Width > B Then
            textbox_height = S.Width / B * S.Height
        Else
            textbox_height = S.Height
        End If
    End Function

End Class
