''' <summary>
''' Drives the main form's manual imports (a single file, a folder, a list of computers) and the
''' automatic import started by the ini's Computer entry. Each test then checks the rows stored in
''' Events, the message boxes shown and the log file. Computer imports read from a share built by
''' Mit_Computer, which copies one sample folder to where the program looks for that computer's
''' logs. Automatic runs shorten the countdown to one second and call Starten without an action, so
''' the program has to finish and close on its own. The last two tests call the database helper and
''' the import step directly, without showing the form.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' File name of the sample log as it lies on disk. Its events are stored with the Logname
    ''' Microsoft-Windows-AppLocker/EXE and DLL.
    ''' </summary>
    Private Const EXE As String = "Microsoft-Windows-AppLocker%4EXE and DLL.evtx"

    <Fact>
    Public Sub Abbrechen_stoppt_den_Countdown_und_zeigt_den_manuellen_Import()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    ' After Abbrechen the countdown is off and a timer is armed to hide the status
                    ' line. The manual import controls then replace the cancel button.
                    Assert.False(f.Timer_import_start.Enabled)
                    Assert.Equal("Import wurde abgebrochen", f.Status.Text)
                    Assert.True(f.Timer_status_ausblenden.Enabled)
                    Assert.True(f.Import_btn.Visible And f.datei.Visible And f.Verzeichnis.Visible And f.Computer.Visible)
                    Assert.False(f.btn_cancel.Visible)
                End Sub)

        ' The log file is read after the window has closed, and its last line records the cancel.
        Assert.EndsWith("Abbruch durch Benutzer", IO.File.ReadAllLines(LogDatei).Last())
    End Sub

    <Fact>
    Public Sub Datei_importiert_die_Events_unter_Level_4_einmal()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    f.rb_datei.Checked = True
                    f.datei.Text = Samples & "pc01/" & EXE
                    ' The grid shows the machine name and the log name in shortened form.
                    f.Import_btn.PerformClick()
                    Assert.Equal("3", f.anz_lbl.Text)
                    Assert.Equal("PC01", f.DataGridView1.Rows(0).Cells("machinename").Value)
                    Assert.Equal("EXE and DLL", f.DataGridView1.Rows(0).Cells("Logname").Value)
                    ' A second import of the same file must add no rows: the table still holds
                    ' three events afterwards. Each import still ends with its own Fertig message
                    ' box.
                    f.Import_btn.PerformClick()
                End Sub)

        Assert.Equal({"AppLockerLog: Fertig!", "AppLockerLog: Fertig!"}, Meldungen)
        Dim xevents As DataTable = Events()
        ' Events() orders rows by TimeCreated, so the first row is the earliest 8003 event.
        Assert.Equal({8003L, 8004L, 8003L}, xevents.AsEnumerable().Select(Function(r) CLng(r("EventID"))))
        Dim xrow As DataRow = xevents.Rows(0)
        ' TimeCreated is stored in local time, so the expected UTC value is converted the same way
        ' before the strings are compared.
        Assert.Equal(New DateTime(2026, 12, 1, 9, 15, 30, DateTimeKind.Utc).ToLocalTime().ToString(), xrow("TimeCreated").ToString())
        Assert.Equal("PC01.edu.intern", xrow("Machinename"))
        Assert.Equal("Microsoft-Windows-AppLocker/EXE and DLL", xrow("Logname"))
        Assert.Equal("Warning", xrow("LevelDisplayname"))
        Assert.Equal("S-1-5-21-1000-2000-3000-1105", xrow("TargetUser"))
        Assert.Equal("EXE", xrow("PolicyName"))
        Assert.Equal("-", xrow("RuleName"))
        Assert.Equal("5120", xrow("TargetProcessId").ToString())
        Assert.Equal(" OSDRIVE \USERS\ANNA\DOWNLOADS\SETUP.EXE", xrow("FilePath"))
        Assert.Equal("A1B2C3D4E5F60718293A4B5C6D7E8F90A1B2C3D4E5F60718293A4B5C6D7E8F90", xrow("FileHash"))
        Assert.Equal("-", xrow("Fqbn"))
        ' The second row, event 8004 with level Error, carries an Fqbn where the first row has a
        ' dash.
        Assert.Equal("O=EXAMPLE, L=BERLIN, C=DE\TOOL\TOOL.EXE\1.2.3.4", xevents.Rows(1)("Fqbn"))
        Assert.Equal("Error", xevents.Rows(1)("LevelDisplayname"))
    End Sub

    <Fact>
    Public Sub Verzeichnis_importiert_alle_Dateien_Packaged_app_mit_Fqbn_aus_Property_12()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f

        Starten(Sub()
                    Abbrechen()
                    f.rb_verzeichnis.Checked = True
                    f.Verzeichnis.Text = Samples & "pc02"
                    f.Import_btn.PerformClick()
                End Sub)

        Dim xevents As DataTable = Events()
        Assert.Equal(5, xevents.Rows.Count)
        ' Packaged app rows are taken in time order. Their Fqbn is filled, while FileHash stays
        ' null.
        Dim xpaket As DataRow() = xevents.Select("Logname = 'Microsoft-Windows-AppLocker/Packaged app-Execution'", "TimeCreated")
        Assert.Equal({"CN=EXAMPLE\EXAMPLE.WEATHER\1.0.0.0", "CN=EXAMPLE\EXAMPLE.CHAT\2.1.0.0"}, xpaket.Select(Function(r) r("Fqbn")))
        Assert.All(xpaket, Sub(r) Assert.True(IsDBNull(r("FileHash"))))
        Assert.Equal(1, xevents.Select("Logname = 'Microsoft-Windows-AppLocker/MSI and Script'").Length)
    End Sub

    <Fact>
    Public Sub Computer_kopiert_die_Logs_in_den_Importordner_und_meldet_nicht_erreichbare()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f

        Mit_Computer("pc01", "pc01", Sub() Starten(Sub()
                                                       Abbrechen()
                                                       ' Computers are separated by semicolons. Only pc01
                                                       ' has a share, so pc09 fails while pc01 is still
                                                       ' imported.
                                                       f.Computer.Text = "pc01;pc09"
                                                       f.Import_btn.PerformClick()
                                                   End Sub))

        ' Fehlerzeile is the red line's text captured while a message box was open, so this is the
        ' text shown alongside that box.
        Assert.Equal("Auf den Computer 'pc09' konnte nicht zugegriffen werden (Log-Datei für Details).", Fehlerzeile)
        ' Each copied log is named after its computer, an underscore and the original file name,
        ' inside the logs folder.
        Assert.True(IO.File.Exists(Verzeichnis & "logs/pc01_" & EXE))
        Assert.True(IO.File.Exists(Verzeichnis & "logs/pc01_Microsoft-Windows-AppLocker%4MSI and Script.evtx"))
        Assert.Equal(5, Events().Rows.Count)
    End Sub

    <Fact>
    Public Sub Automatisch_importiert_die_Logs_der_Computer_aus_der_ini_und_schliesst()
        Vorbereiten("Computer=pc02")
        ' Lowered from the ten seconds set by Vorbereiten, so the countdown starts the import
        ' after one second.
        Allgemein.vtimer_import_start_seconds = 1

        ' No action is passed, so the run ends only when the program closes itself after the
        ' automatic import.
        Mit_Computer("pc02", "pc02", Sub() Starten())

        Assert.Equal(5, Events().Rows.Count)
        ' The automatic run raises no message box at all.
        Assert.Empty(Meldungen)
    End Sub

    ''' <summary>
    ''' pc03 holds one event 8004 whose Fqbn has no value: its error is reported without a message
    ''' box, which would hold up the unattended run.
    ''' </summary>
    <Fact>
    Public Sub Automatisch_haelt_bei_Fqbn_ohne_Wert_nicht_an()
        Vorbereiten("Computer=pc03")
        Allgemein.vtimer_import_start_seconds = 1

        Mit_Computer("pc03", "pc03", Sub() Starten())

        Assert.Empty(Meldungen)
        Assert.Equal(" OSDRIVE \TOOLS\OHNE.EXE", Events().Rows(0)("FilePath"))
    End Sub

    <Fact>
    Public Sub Neue_Zeile_kommt_in_die_mit_db_set_gewaehlte_Datenbank()
        Vorbereiten("Computer=")
        ' Type 1, with the freshly created and empty program database as the default.
        Allgemein.v_db_typ = 1
        Allgemein.v_db_name = Datenbank
        Dim xandere As String = Verzeichnis & "Andere.mdb"
        IO.File.Copy(Datenbank, xandere, True)
        Dim xdt As New DataTable
        xdt.Columns.Add("ID", GetType(Long))

        ' db_set selects the copy. The returned 1 is for the first row added to the copy, which is
        ' still empty.
        class_h_db.db_set(1, xandere, "", "", "")
        Assert.Equal(1L, class_h_db.add_new_db_dt("Events", xdt))

        ' Events() reads without a new db_set and finds no row, so the insert did not reach the
        ' default database. Selecting the copy again shows the row there.
        Assert.Equal(0, Events().Rows.Count)
        class_h_db.db_set(1, xandere, "", "", "")
        Assert.Equal(1, class_h_db.db_to_dt("select ID from Events", True, "").Rows.Count)
        IO.File.Delete(xandere)
    End Sub

    <Fact>
    Public Sub Datei_leer_oder_nicht_vorhanden_wird_gemeldet()
        Vorbereiten("Computer=")
        Dim f As start = Allgemein.f
        Dim o As New Class_ApplockerLog
        ' The import step is called on a form that was never shown. With rb_datei checked, it
        ' validates datei.Text.
        f.rb_datei.Checked = True

        ' An empty file name returns False and is reported in red.
        Assert.False(o.start_import_02_dateien())
        Assert.Equal("Es wurde keine Datei gewählt.", f.status_fehler.Text)
        Assert.Equal(Drawing.Color.Red, f.status_fehler.ForeColor)

        f.datei.Text = Samples & "fehlt.evtx"
        Assert.False(o.start_import_02_dateien())
        Assert.Equal("Die Datei '" & Samples & "fehlt.evtx' wurde nicht gefunden.", f.status_fehler.Text)
        ' A missing file adds nothing to the list of files to import.
        Assert.Equal(0, Allgemein.dt_dateien.Rows.Count)
    End Sub

End Class
