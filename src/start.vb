''' <summary>
''' Drives the main window of a tool that imports event log data and shows it in a grid. Timers fade
''' the window in and out, count down seconds before an automatic import, and gradually fade the
''' status text. Import, status display, logging and grid queries are handed to a new
''' Class_ApplockerLog instance created in each handler. The values vtimer_import_start_seconds,
''' objexcel and xtext_fehler are declared outside these handlers and kept between events. Grid rows
''' can be copied to the clipboard or written to a new Excel workbook through late-bound automation.
''' </summary>
Public Class start

  'Import starten
  Private Sub Import_btn_Click(sender As Object, e As EventArgs) Handles Import_btn.Click

    Dim o As New Class_ApplockerLog()
    o.Start_Import(True)

  End Sub

  'Form Start einblenden
  Private Sub Timer_start_Tick(sender As Object, e As EventArgs) Handles Timer_start.Tick

    ' Each tick raises opacity by 0.05, so a form starting fully transparent is fully shown after
    ' about 20 ticks. The form clamps Opacity to the range 0 to 1, which lets the equality test
    ' below stop the timer.
    Opacity = Opacity + 0.05
    If Opacity = 1 Then
      Timer_start.Enabled = False
    End If

  End Sub

  'Form Ende ausblenden
  Private Sub Timer_ende_Tick(sender As Object, e As EventArgs) Handles Timer_ende.Tick

    Try
      ' Mirror of the fade-in: once opacity reaches 0 the form closes and the whole application
      ' exits. If anything throws during the fade, the application exits at once.
      Opacity = Opacity - 0.05
      If Opacity = 0 Then
        Me.Close()
        Application.Exit()
      End If
    Catch ex As Exception
      Application.Exit()

    End Try

  End Sub

  'Status ausblenden timer
  Private Sub Timer_status_ausblenden_Tick(sender As Object, e As EventArgs) Handles Timer_status_ausblenden.Tick
    Try

      ' The first tick may run at whatever interval the timer was started with; after that it runs
      ' every 15 ms.
      Timer_status_ausblenden.Interval = 15

      Dim xred As Integer = Status.ForeColor.R
      Dim xgreen As Integer = Status.ForeColor.G
      Dim xblue As Integer = Status.ForeColor.B

      ' Each channel moves 5 steps toward white per tick, so a gray of 128 needs about 26 ticks to
      ' fade out.
      xblue = xblue + 5
      xred = xred + 5
      xgreen = xgreen + 5


      ' The test requires all three channels to be at or above 255. Only then does the timer stop
      ' and the text get emptied. A channel that passes 255 earlier is clamped below while the
      ' others catch up.
      If xblue >= 255 And xgreen >= 255 And xred >= 255 Then
        Timer_status_ausblenden.Enabled = False
        Status.Text = ""
        Application.DoEvents()
        Exit Sub
      End If

      If xblue > 255 Then
        xblue = 255
      End If
      If xred > 255 Then
        xred = 255
      End If
      If xgreen > 255 Then
        xgreen = 255
      End If

      Status.ForeColor = Color.FromArgb(0, xred, xgreen, xblue)
      Application.DoEvents()

    Catch ex As Exception

    End Try
  End Sub

  'Schließen
  Private Sub start_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
    Try
      ' Drops the reference kept between Excel exports, so a later export would start a new Excel
      ' object.
      objexcel = Nothing
    Catch ex As Exception

    End Try
  End Sub

  Private Sub Timer_import_start_Tick(sender As Object, e As EventArgs) Handles Timer_import_start.Tick

    Dim o As New Class_ApplockerLog
    ' The seconds value counts down by one per tick while the status shows the time left. At 0 the
    ' timer stops before the import starts, so the import runs only once. The Import button passes
    ' True to Start_Import, while this path passes False.
    If vtimer_import_start_seconds = 0 Then
      Timer_import_start.Enabled = False
      Application.DoEvents()
      o.Start_Import(False)
    Else
      o.status_show("Import beginnt in " & vtimer_import_start_seconds & " Sekunden ...", False)
      vtimer_import_start_seconds = vtimer_import_start_seconds - 1
    End If

  End Sub

  Private Sub Timer_abbruch_Tick(sender As Object, e As EventArgs) Handles Timer_abbruch.Tick
    ' One-shot timer: it turns itself off and hands over to the fade-out timer, which closes the
    ' application.
    Timer_abbruch.Enabled = False
    Timer_ende.Enabled = True
  End Sub

  Private Sub btn_cancel_Click(sender As Object, e As EventArgs) Handles btn_cancel.Click

    ' Stopping Timer_import_start below keeps the countdown from ever reaching Start_Import. The
    ' input controls are then shown again so another source can be chosen.
    Class_h_log.write_log(False, vlog_file, vlog_table, True, "Import", "Abbruch", "Abbruch durch Benutzer")
    Dim o As New Class_ApplockerLog()
    o.status_show("Import wurde abgebrochen", False)
    o.status_ausblenden(1)

    Timer_import_start.Enabled = False
    GroupBox1.Visible = True
    rb_datei.Visible = True
    rb_verzeichnis.Visible = True
    rb_computer.Visible = True
    Import_btn.Visible = True
    datei.Visible = True
    Computer.Visible = True
    Verzeichnis.Visible = True
    Verzeichnis_btn.Visible = True
    datei_btn.Visible = True
    datei_btn.Focus()
    btn_cancel.Visible = False
  End Sub

  'Datei auswählen
  Private Sub datei_btn_Click(sender As Object, e As EventArgs) Handles datei_btn.Click

    Dim dlg As New OpenFileDialog()
    Dim o As New Class_ApplockerLog
    Dim xverzeichnis As String = ""

    ' The dialog opens in the typed path if it is a directory. Otherwise it opens in that path's
    ' parent directory if that exists, and falls back to the current working directory.
    If Len(datei.Text) > 0 Then
      If class_h_directory.exists(datei.Text) Then
        xverzeichnis = datei.Text
      Else
        xverzeichnis = class_h_file.directory_get(datei.Text)
        If Not class_h_directory.exists(xverzeichnis) Then
          xverzeichnis = ""
        End If
      End If
    End If

    With dlg
      If xverzeichnis <> "" Then
        Try
          .InitialDirectory = xverzeichnis
        Catch ex As Exception
        End Try
      Else
        .InitialDirectory = System.IO.Directory.GetCurrentDirectory()
      End If

      .Filter = "Eventlog Dateien (*.evtx) | *.evtx; |Alle Dateien (*.*) | *.*"
      .FilterIndex = 1
    End With

    ' wenn Datei gewählt wurde
    If dlg.ShowDialog() = DialogResult.OK Then

      ' Choosing a file also selects the file option and clears both status lines.
      datei.Text = dlg.FileName
      rb_datei.Checked = True
      o.status_show("", False)
      o.status_fehler_show("", False)
    Else
      Exit Sub
    End If

  End Sub

  'Verzeichnis auswählen
  Private Sub Verzeichnis_btn_Click(sender As Object, e As EventArgs) Handles Verzeichnis_btn.Click

    Dim FolderBrowserDialog1 As New FolderBrowserDialog
    Dim o As Class_ApplockerLog

    Try

      FolderBrowserDialog1.RootFolder = Environment.SpecialFolder.MyComputer

      Try
        ' The typed path may be invalid, so an exception from setting it is ignored and the dialog
        ' keeps its default selection.
        FolderBrowserDialog1.SelectedPath = Verzeichnis.Text
      Catch ex As Exception
      End Try

      o = New Class_ApplockerLog
      FolderBrowserDialog1.ShowNewFolderButton = False
      ' wenn Verzeichnis gewählt wurde
      If FolderBrowserDialog1.ShowDialog() = DialogResult.OK Then
        Verzeichnis.Text = FolderBrowserDialog1.SelectedPath
        rb_verzeichnis.Checked = True
        o.status_show("", False)
        o.status_fehler_show("", False)
      Else
        ' Abbruch
        Exit Sub
      End If
    Catch ex As Exception
    End Try

  End Sub

  'wenn Eingabewert bei Computer geändert wird, rb_computer als aktiv setzen
  Private Sub Computer_TextChanged(sender As Object, e As EventArgs) Handles Computer.TextChanged
    ' The focus check makes only user typing switch the option; text set by code leaves the radio
    ' buttons unchanged.
    If Computer.Focused = True Then
      rb_computer.Checked = True
    End If

  End Sub

  'Computer-Filter ändern
  Private Sub cbo_machinename_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbo_machinename.SelectedIndexChanged
    ' Only a user selection re-queries the grid. When Button1 resets the index, the combo box is
    ' not focused, so no extra query runs from here.
    If cbo_machinename.Focused = True Then

      Dim o As New Class_ApplockerLog()
      o.events_recordsource(True)
    End If
  End Sub

  'alle filter zurücksetzen
  Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
    ' Both filters are cleared first, then the grid is queried once with False instead of the True
    ' used by the filter handlers.
    cbo_machinename.SelectedIndex = -1
    cbo_Logname.SelectedIndex = -1

    Dim o As New Class_ApplockerLog()
    o.events_recordsource(False)


  End Sub

  'Eventlog Dateityp ändern
  Private Sub cbo_Logname_SelectedIndexChanged(sender As Object, e As EventArgs) _
  Handles cbo_Logname.SelectedIndexChanged
    If cbo_Logname.Focused = True Then

      Dim o As New Class_ApplockerLog()
      o.events_recordsource(True)
    End If

  End Sub

  'copy selection to clipboard
  Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click

    Try
      DataGridView1.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
      Clipboard.SetDataObject(DataGridView1.GetClipboardContent())
    Catch ex As Exception
    End Try
  End Sub

  'copy all rows to clipboard
  Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
    Try

      DataGridView1.ClipboardCopyMode = DataGridViewClipboardCopyMode.EnableWithoutHeaderText
      ' Everything is selected only to build the clipboard content, then the selection is cleared
      ' again.
      DataGridView1.SelectAll()
      Clipboard.SetDataObject(DataGridView1.GetClipboardContent())
      DataGridView1.ClearSelection()

    Catch ex As Exception
    End Try
  End Sub

  'export nach Excel
  Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

    Dim o As New Class_ApplockerLog()
    o.status_show("Excel Ausgabe", False)
    o.status_fehler_show("", True)
    xtext_fehler = ""

    Try
      Dim i As Integer
      Dim j As Integer
      Dim ix As Integer
      Dim jx As Integer
      ix = DataGridView1.Rows.Count
      jx = DataGridView1.Columns.Count
      i = 0
      j = 0

      If ix = 0 Then
        xtext_fehler = "Keine Einträge selektiert."
        o.status_fehler_show(xtext_fehler, True)
      End If

      ' VB array bounds are inclusive, so this gives ix+1 rows and jx columns. Row 0 holds column
      ' names and row j holds grid row j-1; for 3 rows and 4 columns that is a 4 by 4 array.
      Dim xArray(ix, jx - 1)

      ' Datenspalten in Array kopieren
      For i = 0 To jx - 1
        xArray(0, i) = DataGridView1.Columns(i).Name
      Next

      For j = 1 To ix
        For i = 0 To jx - 1
          Try
            ' A cell that fails to read is left empty in the array rather than stopping the
            ' export.
            xArray(j, i) = DataGridView1.Item(i, j - 1).Value
          Catch ex As Exception
          End Try
        Next i
      Next j

      ' Excel-Tabelle starten
      If objexcel Is Nothing Then
        Try
          objexcel = CreateObject("Excel.application")
        Catch
          Call Class_h_log.write_log(True, vlog_file, vlog_table, True, "Start_08", "Excel Initialisieren", Err.Description)
          xtext_fehler = "MS Excel kann nicht initialisiert werden (" & Err.Description & ")."
          o.status_fehler_show(xtext_fehler, True)
          objexcel = Nothing
        End Try
      End If

      If Not objexcel Is Nothing Then

        Try
          objexcel.Application.Workbooks.Add()
        Catch ex As Exception
          xtext_fehler = "Workbooks add (" & Err.Description & ")."
          o.status_fehler_show(xtext_fehler, True)
          objexcel.Application.Quit()
          objexcel = Nothing
          Exit Sub
        End Try

        ' in Tabelle kopieren (Kopfzeile plus alle Datenzeilen)
        Try
          ' Resize(ix + 1, jx) matches the array's dimensions, so the whole block is written in
          ' one assignment starting at A1.
          objexcel.Application.Range("A1").Resize(ix + 1, jx).Value = xArray
        Catch ex As Exception
          xtext_fehler = "Array einfügen (" & Err.Description & ")."
          o.status_fehler_show(xtext_fehler, True)
          objexcel.Application.Quit()
          objexcel = Nothing
          Exit Sub
        End Try

        Try
          ' AutoFit runs over columns 1 to jx; a failure here only leaves the default column
          ' widths.
          objexcel.Application.range(objexcel.Application.Columns(1), objexcel.Application.columns(jx)).Select()
          objexcel.Application.Selection.Columns.AutoFit()
        Catch ex As Exception
        End Try

        Try
          objexcel.Application.Range("A1").Select()
          objexcel.Application.ActiveWindow.WindowState = -4137
          objexcel.Application.visible = True
          objexcel.Application.UserControl = True
          ' Brings the Excel window to the front and gives control of Excel to the user.
          AppActivate(objexcel.Application.activeWindow.Caption)
        Catch ex As Exception
        End Try

      End If

      o.status_show("Excel Ausgabe", False)
      ' The red line is cleared only when no error of this export is shown in it.
      If xtext_fehler = "" Then
        o.status_fehler_show("", True)
      End If

    Catch ex As Exception
      ' Any other error in the export shows its description in the error line.
      o.status_fehler_show(Err.Description, True)
    End Try

  End Sub

  Private Sub Label_version_Click(sender As Object, e As EventArgs) Handles Label_version.Click
    ' Clicking the version label opens the tool's web page through Class_h.shell_run_short.
    Class_h.shell_run_short("http://tools.example/applockerlog/applockerlog.htm", False, True)
  End Sub
End Class
