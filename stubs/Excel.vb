' Stand-in for Microsoft Excel (COM class Excel.Application), which is not to be had here. It has
' only the members that the program calls, late bound. It keeps the cells it is given and, when
' made visible, writes the sheet to standard output, one row a line, cells separated by tabs.
<Runtime.InteropServices.ProgId("Excel.Application")>
Public Class ExcelApplication

    Private ReadOnly xzellen As New Dictionary(Of Point, Object)

    Public Structure Point
        Public Zeile As Integer
        Public Spalte As Integer
    End Structure

    Public ReadOnly Property Application As ExcelApplication
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property Workbooks As ExcelWorkbooks
        Get
            Return New ExcelWorkbooks
        End Get
    End Property

    Public ReadOnly Property ActiveWindow As New ExcelWindow

    Public Property Selection As ExcelRange

    Public Property UserControl As Boolean

    ''' <summary>
    ''' A cell address such as "A1", or the span between two ranges.
    ''' </summary>
    Public Function Range(ByVal cell1 As Object, Optional ByVal cell2 As Object = Nothing) As ExcelRange
        If TypeOf cell1 Is ExcelRange Then
            Return New ExcelRange(Me, CType(cell1, ExcelRange).Zeile, CType(cell1, ExcelRange).Spalte)
        End If
        Dim xadresse As String = UCase(CStr(cell1))
        Dim xspalte As Integer = 0
        Dim i As Integer = 1
        Do While i <= Len(xadresse) AndAlso Char.IsLetter(Mid(xadresse, i, 1))
            xspalte = xspalte * 26 + Asc(Mid(xadresse, i, 1)) - 64
            i += 1
        Loop
        Return New ExcelRange(Me, CInt(Mid(xadresse, i)), xspalte)
    End Function

    Public Function Columns(ByVal xspalte As Integer) As ExcelRange
        Return New ExcelRange(Me, 1, xspalte)
    End Function

    ''' <summary>
    ''' Making Excel visible writes the sheet to standard output.
    ''' </summary>
    Public WriteOnly Property Visible As Boolean
        Set(value As Boolean)
            If value Then
                Ausgeben()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ends Excel; the cells kept so far are dropped.
    ''' </summary>
    Public Sub Quit()
        xzellen.Clear()
    End Sub

    Friend Sub Setzen(ByVal xzeile As Integer, ByVal xspalte As Integer, ByVal xwert As Object)
        xzellen(New Point With {.Zeile = xzeile, .Spalte = xspalte}) = xwert
    End Sub

    Private Sub Ausgeben()
        Dim xzeilen As Integer = 0
        Dim xspalten As Integer = 0
        For Each xpunkt As Point In xzellen.Keys
            xzeilen = Math.Max(xzeilen, xpunkt.Zeile)
            xspalten = Math.Max(xspalten, xpunkt.Spalte)
        Next
        For z As Integer = 1 To xzeilen
            Dim xteile As New List(Of String)
            For s As Integer = 1 To xspalten
                Dim xwert As Object = Nothing
                xzellen.TryGetValue(New Point With {.Zeile = z, .Spalte = s}, xwert)
                xteile.Add(If(xwert Is Nothing OrElse IsDBNull(xwert), "", CStr(xwert)))
            Next
            Console.WriteLine(String.Join(vbTab, xteile))
        Next
    End Sub

End Class

Public Class ExcelWorkbooks
    Public Sub Add()
    End Sub
End Class

Public Class ExcelWindow
    Public Property WindowState As Integer
    Public ReadOnly Property Caption As String = "Excel"
End Class

Public Class ExcelRange

    Private ReadOnly xexcel As ExcelApplication
    Friend ReadOnly Zeile As Integer
    Friend ReadOnly Spalte As Integer
    Private ReadOnly xzeilen As Integer
    Private ReadOnly xspalten As Integer

    Friend Sub New(ByVal excel As ExcelApplication, ByVal zeile As Integer, ByVal spalte As Integer, Optional ByVal zeilen As Integer = 1, Optional ByVal spalten As Integer = 1)
        xexcel = excel
        Me.Zeile = zeile
        Me.Spalte = spalte
        xzeilen = zeilen
        xspalten = spalten
    End Sub

    Public Function Resize(ByVal zeilen As Integer, ByVal spalten As Integer) As ExcelRange
        Return New ExcelRange(xexcel, Zeile, Spalte, zeilen, spalten)
    End Function

    ''' <summary>
    ''' A two-dimensional array fills the cells of the range, as far as both reach; any other value
    ''' fills every cell of the range.
    ''' </summary>
    Public WriteOnly Property Value As Object
        Set(xwert As Object)
            If TypeOf xwert Is Array AndAlso CType(xwert, Array).Rank = 2 Then
                Dim xarray As Array = xwert
                For z As Integer = 0 To Math.Min(xarray.GetUpperBound(0), xzeilen - 1)
                    For s As Integer = 0 To Math.Min(xarray.GetUpperBound(1), xspalten - 1)
                        xexcel.Setzen(Zeile + z, Spalte + s, xarray.GetValue(z, s))
                    Next
                Next
            Else
                For z As Integer = 0 To xzeilen - 1
                    For s As Integer = 0 To xspalten - 1
                        xexcel.Setzen(Zeile + z, Spalte + s, xwert)
                    Next
                Next
            End If
        End Set
    End Property

    Public ReadOnly Property Columns As ExcelRange
        Get
            Return Me
        End Get
    End Property

    Public Sub [Select]()
        xexcel.Selection = Me
    End Sub

    Public Sub AutoFit()
    End Sub

End Class
