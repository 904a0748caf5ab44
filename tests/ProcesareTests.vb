Imports evnovia

Public Class ProcesareTests

    Public Sub New()
        ' xUnit creates a new instance of the class for every test, so this constructor resets the
        ' database before each test and no test sees rows or journal events left by another.
        ReseteazaBaza()
    End Sub

    Private Shared ReadOnly BalantaSiJurnal As String() = {"chkBalante", "chkRJ"}

    <Fact>
    Public Sub ProcesareaIncarcaBalantaSiRegistrulJurnal()
        Dim folder = FolderDate()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, BalantaSiJurnal)

        Dim an = Path.Combine(folder, "RO100_date_2025")
        ' The PDF's attached XML was taken out and extracted as the third month.
        Assert.True(File.Exists(Path.Combine(folder, "RO100_xml", "D406_RO100_202503_1.xml")))
        Assert.Equal({"202501", "202502", "202503"}, Directory.GetDirectories(an).Select(Function(d) Path.GetFileName(d)).OrderBy(Function(d) d))

        Dim bal = Tabel("BAL.AN.CURENT")
        Assert.Equal(11L, CLng(Sql($"SELECT COUNT(*) FROM {bal}")))
        ' For account 5121 the final debit balance follows from the other columns: 9500 opening
        ' plus 1190 debit turnover minus 785 credit turnover gives 9905, with a credit balance of
        ' zero.
        Assert.Equal("9500.00|1190.00|785.00|9905.00|0.00", Sql($"SELECT concat_ws('|', ""SID"", ""RULAJ_DEBIT"", ""RULAJ_CREDIT"", ""SFD"", ""SFC"") FROM {bal} WHERE ""CONT"" = '5121'"))
        Assert.Equal(100D, CDec(Sql($"SELECT ""DIFERENTA_SOLD_FINAL"" FROM {Tabel("BAL.AN.CURENT.EXTRA")} WHERE ""CONT"" = '5121'")))
        ' Only account 5121 may carry a final-balance difference; every other account must show
        ' zero.
        Assert.Equal(0L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("BAL.AN.CURENT.EXTRA")} WHERE ""CONT"" <> '5121' AND ""DIFERENTA_SOLD_FINAL"" <> 0")))
        Dim rj = Tabel("RJ")
        Assert.Equal(32L, CLng(Sql($"SELECT COUNT(*) FROM {rj}")))
        ' Note T4 is off by 10, which matches the single unbalanced note reported in the log
        ' further down.
        Assert.Equal(10D, CDec(Sql($"SELECT DISTINCT ""DIFERENTA_NOTA"" FROM {rj} WHERE ""NR"" = 'T4'")))
        ' Accounts are text, as SAF-T writes them, not amounts.
        Assert.Equal("4111", Sql($"SELECT DISTINCT ""CONT"" FROM {rj} WHERE ""NR"" = 'T1' AND ""DEBIT"" > 0"))

        Assert.True(File.Exists(Path.Combine(folder, "RO100_durate_procesare.csv")))
        Assert.True(File.Exists(Path.Combine(folder, "RO100_informatii_procesare.html")))
        Assert.Contains("export-SAFT-BALANTA.csv", File.ReadAllText(Path.Combine(folder, "RO100_index_rapoarte.html")))
        Assert.Single(Directory.GetFiles(folder, "RO100_logs_*.zip"))
        Assert.Contains("1 note contabile nu sunt echilibrate", f.txtLog.Text)
        Assert.Equal("OK", Sql("SELECT rezultat FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'PROCESARE_SFARSIT'"))
        Assert.Equal(1L, CLng(Sql("SELECT COUNT(*) FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'PROCESARE_START' AND dosar = 'A1'")))
    End Sub

    <Fact>
    Public Sub UnFisierCareNuEsteSaftApareCuEroareInJurnalulExtragerii()
        Dim folder = FolderDate()
        File.WriteAllText(Path.Combine(folder, "altceva.xml"), "<Factura><Nr>1</Nr></Factura>")
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, {"chkRJ"})

        Dim intrare = File.ReadAllText(Path.Combine(folder, "RO100_log_extragere.json"))
        ' The \s* lets the status field follow on the next line, so the match does not depend on
        ' how the JSON is indented.
        Assert.Matches("""fisier_xml"": ""altceva.xml"",\s*""status"": ""EROARE""", intrare)
        Assert.Contains("EROARE altceva.xml: nu este un fisier SAF-T", f.txtLog.Text)
        ' The rejected file does not stop the run: the journal still loads all 32 rows from the
        ' SAF-T files.
        Assert.Equal(32L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("RJ")}")))
    End Sub

    <Fact>
    Public Sub ORulareFaraSuprascriereRefolosesteLunileSiPastreazaBalantaNebifata()
        Dim folder = FolderDate()
        ' January names its month by PeriodStart and PeriodStartYear, with no whitespace between them.
        Dim ianuarie = Path.Combine(folder, "D406_RO100_202501.xml")
        ' Swapping the selection dates for period elements checks that month 202501 is still
        ' recognised when only the period form is present.
        File.WriteAllText(ianuarie, File.ReadAllText(ianuarie).Replace("<SelectionStartDate>2025-01-01</SelectionStartDate><SelectionEndDate>2025-01-31</SelectionEndDate>",
            "<PeriodStart>1</PeriodStart><PeriodStartYear>2025</PeriodStartYear><PeriodEnd>1</PeriodEnd><PeriodEndYear>2025</PeriodEndYear>"))
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, BalantaSiJurnal)
        Dim note = Path.Combine(folder, "RO100_date_2025", "202501", "Note.csv")
        ' This row is appended to the already extracted January notes; it is still there after the
        ' second run only if that run reuses the month instead of extracting it again.
        File.AppendAllText(note, "JG,T99,2025-01-31,Nota adaugata,628,5.00,5.00,,,,," & vbLf)
        ' SID is set to 1 so the second run can be seen to leave the unchecked balance as it is.
        Sql($"UPDATE {Tabel("BAL.AN.CURENT")} SET ""SID"" = 1 WHERE ""CONT"" = '5121'")

        ' The balance is left out in the overwrite dialog; the journal is loaded again.
        Proceseaza(f, folder, BalantaSiJurnal, suprascriere:=False,
                   confirmare:=Sub(d)
                                   ' The confirmation callback receives the overwrite dialog,
                                   ' unchecks the item whose text starts with Balanta and closes
                                   ' the dialog with OK, so only the journal is reloaded.
                                   Dim lista = CType(Camp(d, "_checkedList"), CheckedListBox)
                                   lista.SetItemChecked(lista.Items.Cast(Of String)().ToList().FindIndex(Function(s) s.StartsWith("Balanta")), False)
                                   d.DialogResult = DialogResult.OK
                               End Sub)

        Assert.Contains("D406_RO100_202501.xml: luna 202501 este extrasa deja - se refoloseste", f.txtLog.Text)
        Assert.Contains("T99", File.ReadAllText(note))
        ' 33 is the first run's 32 journal rows plus the T99 row appended above, which shows the
        ' journal was reloaded from the reused Note.csv.
        Assert.Equal(33L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("RJ")}")))
        Assert.Equal(1D, CDec(Sql($"SELECT ""SID"" FROM {Tabel("BAL.AN.CURENT")} WHERE ""CONT"" = '5121'")))
    End Sub

    <Fact>
    Public Sub UnScriptCareScrieMultPeStderrNuBlocheazaRularea()
        ' More text on stderr than a pipe holds, then a line on stdout; the alarm ends a script left waiting.
        Dim script = Path.Combine(Path.GetTempPath(), $"evnovia_{Guid.NewGuid():N}.py")
        ' Twenty thousand twelve-byte lines put about 240,000 bytes on stderr; the call returns
        ' True with gata in the log only if stderr is read while the script is still writing.
        File.WriteAllText(script, "import signal, sys" & vbLf & "signal.alarm(15)" & vbLf & "sys.stderr.write('avertisment\n' * 20000)" & vbLf & "print('gata')" & vbLf)
        Dim f As New frmMain()
        ' The form's background worker is set to accept progress reports before RunPythonScript is
        ' invoked directly, because BackgroundWorker.ReportProgress throws when this flag is off.
        CType(Camp(f, "bgWorker"), ComponentModel.BackgroundWorker).WorkerReportsProgress = True
        Assert.True(CBool(Invoca(f, "RunPythonScript", script, "")))
        Assert.Contains("gata", f.txtLog.Text)
    End Sub

End Class
