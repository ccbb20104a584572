<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests share static state in Allgemein, the files in the program folder, port 25 and PATH, which
''' is why the assembly runs its tests one after another.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub Start_liest_ini_und_zeigt_gespeicherte_Events_neueste_zuerst()
        ' Mail_subject is left empty and is expected to fall back to the program's name.
        Vorbereiten("Computer=pc07", "Mail_server=mail.example", "Mail_To=a@example", "Mail_subject=", "Log=1")
        Sql("INSERT INTO Events (ID, TimeCreated, Machinename, Logname, EventID) VALUES (1, '2026-12-01 10:00:00', 'PC01.edu.intern', 'Microsoft-Windows-AppLocker/EXE and DLL', 8003)")
        Sql("INSERT INTO Events (ID, TimeCreated, Machinename, Logname, EventID) VALUES (2, '2026-12-02 10:00:00', 'PC02', 'Microsoft-Windows-AppLocker/MSI and Script', 8007)")
        ' Vorbereiten does not remove the log file, so its lines are counted first to check that
        ' this start adds exactly one.
        Dim xlog_vorher As Integer = If(IO.File.Exists(LogDatei), IO.File.ReadAllLines(LogDatei).Length, 0)
        Dim f As start = Allgemein.f

        ' No Abbrechen here, so the countdown is still running while the form is examined.
        Starten(Sub()
                    Assert.Equal("AppLockerLog", f.Text)
                    Assert.Equal("0.08", f.Label_version.Text)
                    Assert.Equal("2", f.anz_lbl.Text)
                    Assert.Equal(2, f.DataGridView1.Rows.Count)
                    ' Newest first: the second row inserted, PC02, is on top.
                    Assert.Equal("PC02", f.DataGridView1.Rows(0).Cells("machinename").Value)
                    Assert.Equal("EXE and DLL", f.DataGridView1.Rows(1).Cells("Logname").Value)
                    Assert.True(f.Timer_import_start.Enabled)
                End Sub)

        Assert.Equal("pc07", f.Computer.Text)
        Assert.Equal("mail.example", Allgemein.vMail_server)
        Assert.Equal("AppLockerLog", Allgemein.vMail_subject)
        Assert.Equal(Verzeichnis & "logs\", Allgemein.vImport_Directory)
        Dim xlog() As String = IO.File.ReadAllLines(LogDatei)
        Assert.Equal(xlog_vorher + 1, xlog.Length)
        Assert.Contains("Version=0.08", xlog(xlog.Length - 1))
    End Sub

    <Fact>
    Public Sub Ohne_ini_meldet_der_Start_die_Datei_in_Rot_und_schliesst_nach_sechs_Sekunden()
        ' Nothing is passed as the whole ParamArray, which Vorbereiten treats as no ini.
        Vorbereiten(Nothing)
        Dim f As start = Allgemein.f
        Dim xuhr = Diagnostics.Stopwatch.StartNew()

        Starten()

        ' The program closes itself after about six seconds; the range allows for start-up and
        ' timer delays.
        Assert.InRange(xuhr.Elapsed.TotalSeconds, 5.5, 12)
        Assert.Equal("Datei '" & Ini & " nicht vorhanden", f.Status.Text)
        Assert.Equal(Drawing.Color.Red, f.Status.ForeColor)
        Assert.False(f.btn_cancel.Enabled)
    End Sub

    <Fact>
    Public Sub Ohne_Datenbank_nennt_eine_Meldung_die_Datei_und_das_Programm_endet()
        Vorbereiten("Computer=")
        ' Vorbereiten always creates the database, so it is removed afterwards for this test.
        IO.File.Delete(Datenbank)
        Dim f As start = Allgemein.f

        Starten()

        ' One message box names the missing file, and the form is not visible once the run has
        ' ended.
        Assert.Equal({"AppLockerLog: Die Datei '" & Datenbank & "' wurde nicht gefunden."}, Meldungen)
        Assert.False(f.Visible)
    End Sub

End Class
