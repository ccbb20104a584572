''' <summary>
''' Checks the main form's event grid against rows written straight into the database. It covers
''' filtering by computer and by log and resetting both, copying the selected rows or all rows to
''' the clipboard, the tab-separated export behind Button4, and the help link behind the version
''' label. Each test prepares a fresh ini and database through Vorbereiten, then drives the form
''' inside Starten. Abbrechen first stops the import countdown, so the grid holds only the rows
''' written here. The grid lists rows newest first, and every ID order asserted below depends on
''' that.
''' </summary>
Public Class GridTests

    ''' <summary>
    ''' Two computers and two logs, stored by hand.
    ''' </summary>
    Private Sub Events_speichern()
        ' Two of the three rows share PC01.edu.intern and two share the EXE and DLL log. The
        ' computer filter therefore leaves two rows, and adding the log filter leaves one.
        Vorbereiten("Computer=")
        Sql("INSERT INTO Events (ID, Timecreated, machinename, Logname, EventID) VALUES (1, '2026-12-01 10:00:00', 'PC01.edu.intern', 'Microsoft-Windows-AppLocker/EXE and DLL', 8003)")
        Sql("INSERT INTO Events (ID, Timecreated, machinename, Logname, EventID) VALUES (2, '2026-12-02 10:00:00', 'PC01.edu.intern', 'Microsoft-Windows-AppLocker/MSI and Script', 8006)")
        Sql("INSERT INTO Events (ID, Timecreated, machinename, Logname, EventID) VALUES (3, '2026-12-03 10:00:00', 'PC02', 'Microsoft-Windows-AppLocker/EXE and DLL', 8004)")
    End Sub

    ''' <summary>
    ''' Reads the ID cell of every grid row in display order, so filter and sort results can be
    ''' compared as plain integer arrays.
    ''' </summary>
    Private Function Ids(ByVal f As start) As Integer()
        Return f.DataGridView1.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CInt(r.Cells("ID").Value)).ToArray()
    End Function

    <Fact>
    Public Sub Filter_nach_Computer_und_Logname_und_Ruecksetzen()
        Events_speichern()
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    ' The computer list holds each stored machine name once and unshortened,
                    ' although the grid and the export show it cut at the first dot.
                    Assert.Equal({"PC01.edu.intern", "PC02"}, f.cbo_machinename.Items.Cast(Of Object)())
                    ' Focus moves to each combo box before its selection changes, as a user's
                    ' click would do.
                    f.cbo_machinename.Focus()
                    f.cbo_machinename.SelectedIndex = 0
                    ' Index 0 keeps the two PC01.edu.intern rows, newest first (ID 2 before ID 1),
                    ' and anz_lbl counts the rows shown.
                    Assert.Equal({2, 1}, Ids(f))
                    Assert.Equal("2", f.anz_lbl.Text)

                    f.cbo_Logname.Focus()
                    ' Both filters act together: of the two remaining rows, only ID 1 comes from
                    ' the EXE and DLL log.
                    f.cbo_Logname.SelectedItem = "Microsoft-Windows-AppLocker/EXE and DLL"
                    Assert.Equal({1}, Ids(f))
                    Assert.Equal("1", f.anz_lbl.Text)

                    ' Button1 empties both combo boxes and shows all three rows again, newest
                    ' first.
                    f.Button1.PerformClick()
                    Assert.Equal("", f.cbo_machinename.Text & f.cbo_Logname.Text)
                    Assert.Equal({3, 2, 1}, Ids(f))
                    Assert.Equal("3", f.anz_lbl.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub Kopieren_der_Auswahl_und_aller_Zeilen()
        Events_speichern()
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    ' Rows are ordered 3, 2, 1, so after clearing the selection Rows(1) is the
                    ' event with ID 2.
                    f.DataGridView1.ClearSelection()
                    f.DataGridView1.Rows(1).Selected = True
                    f.Button2.PerformClick()
                    ' Each clipboard line starts with the ID followed by a tab. Splitting on both
                    ' CR and LF and dropping empty entries makes the check independent of the line
                    ' ending.
                    Assert.Equal({"2"}, Clipboard.GetText().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(z) z.Split(vbTab)(0)))

                    ' Button3 copies every row regardless of the selection. Its first line is ID
                    ' 3, the PC02 event, and afterwards no row stays selected.
                    f.Button3.PerformClick()
                    Dim xzeilen() As String = Clipboard.GetText().Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                    Assert.Equal({"3", "2", "1"}, xzeilen.Select(Function(z) z.Split(vbTab)(0)))
                    Assert.Contains(vbTab & "PC02" & vbTab, xzeilen(0))
                    Assert.Empty(f.DataGridView1.SelectedRows)
                End Sub)
    End Sub

    ''' <summary>
    ''' Captures what Button4 writes to standard output, header line first. Console.Out is restored
    ''' in Finally, so a failing click does not leave later tests writing into this buffer.
    ''' </summary>
    Private Function Excel_Ausgabe(ByVal f As start) As String()
        Dim xausgabe As New IO.StringWriter
        Dim xkonsole As IO.TextWriter = Console.Out
        Console.SetOut(xausgabe)
        Try
            f.Button4.PerformClick()
        Finally
            Console.SetOut(xkonsole)
        End Try
        Return xausgabe.ToString().Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Fact>
    Public Sub Excel_erhaelt_Kopfzeile_und_alle_Zeilen()
        Events_speichern()
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    Dim xzeilen() As String = Excel_Ausgabe(f)
                    ' A header line plus one line per stored event: 1 + 3 = 4.
                    Assert.Equal(4, xzeilen.Length)
                    Assert.StartsWith("ID" & vbTab & "Timecreated" & vbTab & "machinename" & vbTab, xzeilen(0))
                    Assert.StartsWith("3" & vbTab, xzeilen(1))
                    ' The last line is ID 1. Its machine name is cut at the first dot and its log
                    ' name after the slash, with an empty cell between the two.
                    Assert.Contains(vbTab & "PC01" & vbTab & vbTab & "EXE and DLL" & vbTab, xzeilen(3))
                    Assert.Equal("", f.status_fehler.Text)
                End Sub)
    End Sub

    <Fact>
    Public Sub Excel_bei_leerem_Grid_meldet_keine_Eintraege_und_gibt_die_Kopfzeile_aus()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    Dim xzeilen() As String = Excel_Ausgabe(f)
                    ' With no rows, the export still writes the header line, but status_fehler
                    ' reports that nothing was selected.
                    Assert.Equal("Keine Einträge selektiert.", f.status_fehler.Text)
                    Assert.Equal(1, xzeilen.Length)
                    Assert.StartsWith("ID" & vbTab, xzeilen(0))
                End Sub)
    End Sub

    <Fact>
    Public Sub Versionslabel_oeffnet_die_Hilfeseite()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f
        ' A shell script named xdg-open, put first on PATH, writes the address it is given to the
        ' file url. This lets the test read back the address the program opens without starting a
        ' browser.
        Dim xordner As String = IO.Path.Combine(IO.Path.GetTempPath(), "xdg-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(xordner)
        IO.File.WriteAllText(xordner & "/xdg-open", "#!/bin/sh" & vbLf & "echo ""$1"" > """ & xordner & "/url""" & vbLf)
        Diagnostics.Process.Start("chmod", "+x """ & xordner & "/xdg-open""").WaitForExit()
        Dim xpfad As String = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", xordner & ":" & xpfad)
        Try
            Starten(Sub()
                        Abbrechen()
                        ' Label has no PerformClick, so the protected Control.OnClick is invoked
                        ' by reflection to raise the label's Click event.
                        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f.Label_version, {EventArgs.Empty})
                    End Sub)
            ' The script runs in its own process after the click returns, so the test polls for
            ' the url file in 100 ms steps for up to ten seconds.
            Dim xuhr = Diagnostics.Stopwatch.StartNew()
            Do Until IO.File.Exists(xordner & "/url") OrElse xuhr.Elapsed.TotalSeconds > 10
                Threading.Thread.Sleep(100)
            Loop
            Assert.Equal("http://tools.example/applockerlog/applockerlog.htm", IO.File.ReadAllText(xordner & "/url").Trim())
        Finally
            ' PATH and the folder are restored even when the assertion fails, because the
            ' environment is shared with the tests that follow.
            Environment.SetEnvironmentVariable("PATH", xpfad)
            IO.Directory.Delete(xordner, True)
        End Try
    End Sub

End Class
