' Finishes a background processing run and gates the module checkboxes by write rights. While the
' worker runs, ProgressChanged splits trace-only "[T] " messages from log messages and collects
' error lines. It turns stage numbers into a percentage using the list from EtapePlanificate and
' the never-decreasing _ultimProcent. On completion it compares section row counts from before and
' after, writes the application journal and the dossier operation log, then re-enables controls,
' which reapplies rights through ModuleSectiuni and AplicaDrepturiModule. Shared lists such as
' _eroriProcesare, _comenziDosarModificate and _moduleDezactivate carry state between these
' handlers.
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Scrie duratele pe etape (csv + pagina html) in folderul rapoartelor si regenereaza indexul rapoartelor.
    ''' </summary>
    Private Sub ScrieDurateProcesare(folderPath As String, cui As String, p As ProcessParams)
        ' The timing collector lives on the worker; with none there is nothing to write, so the
        ' method returns before touching files or scripts.
        Dim durate = bgWorker.Durate
        If durate Is Nothing Then Return
        Try
            ' Finalizeaza runs first so the CSV, the script arguments and the summary below all
            ' read the same closed timings (Inceput, Sfarsit, Total).
            durate.Finalizeaza()
            ' Collects the labels of the unchecked modules. For example, with only ProcBalante and
            ' ProcExcel false the list is {"Balante", "Fisiere Excel"}, later passed as
            ' "Balante;Fisiere Excel".
            Dim moduleNebifate = New List(Of (eticheta As String, activ As Boolean)) From {
                ("Balante", p.ProcBalante), ("Registru jurnal", p.ProcRJ), ("Clienti", p.ProcClienti),
                ("Furnizori", p.ProcFurnizori), ("Vanzari", p.ProcVanzari), ("Cumparari", p.ProcAchizitii),
                ("Plati / incasari, cashflow, decontari", p.ProcPlati), ("Taxe (TVA)", p.ProcTaxe),
                ("Fisiere Excel", p.ProcExcel)} _
                .Where(Function(m) Not m.activ) _
                .Select(Function(m) m.eticheta).ToList()

            ' The CSV is named after the CUI and written into the report folder; it is the input
            ' of the HTML generator below.
            Dim csv = Path.Combine(folderPath, $"{cui}_durate_procesare.csv")
            durate.ScrieCsv(csv)
            WriteDebugLog($"Durate procesare: {csv}")

            Dim scriptDurate = FindScript("genereaza_informatii_procesare.py")
            If scriptDurate IsNot Nothing Then
                Dim versiune = Assembly.GetExecutingAssembly().GetName().Version
                Dim invarianta = CultureInfo.InvariantCulture
                Dim htmlDurate = Path.Combine(folderPath, $"{cui}_informatii_procesare.html")
                ' Both paths are quoted so spaces survive. Times use a fixed day.month.year
                ' 24-hour pattern, and the total uses the invariant culture so the decimal
                ' separator is always a dot, e.g. 83.27 seconds becomes "83.3". The version keeps
                ' only Major.Minor.Build.
                Dim argDurate = $"""{csv}"" ""{htmlDurate}""" &
                                $" --inceput ""{durate.Inceput:dd.MM.yyyy HH:mm:ss}"" --sfarsit ""{durate.Sfarsit:dd.MM.yyyy HH:mm:ss}""" &
                                $" --total {durate.Total.TotalSeconds.ToString("0.0", invarianta)}" &
                                $" --versiune ""{versiune.Major}.{versiune.Minor}.{versiune.Build}""" &
                                $" --nebifate ""{String.Join(";", moduleNebifate)}"""
                ' The report index is regenerated only when the durations page was produced
                ' successfully and an index path is known.
                If RunPythonScript(scriptDurate, argDurate) Then
                    Dim scriptIndex = FindScript("genereaza_index_rapoarte.py")
                    If scriptIndex IsNot Nothing AndAlso _indexHtmlPath IsNot Nothing Then
                        Dim anDosar = ""
                        ' The year comes from the first subfolder returned whose name is the CUI
                        ' followed by "_date_". If there is no such folder, or its name does not
                        ' end in four digits, --an is passed empty.
                        Dim foldereDate = Directory.GetDirectories(folderPath, cui & "_date_*")
                        If foldereDate.Length > 0 Then
                            Dim mDate = Regex.Match(Path.GetFileName(foldereDate(0)), "_date_(\d{4})$")
                            If mDate.Success Then anDosar = mDate.Groups(1).Value
                        End If
                        RunPythonScript(scriptIndex, $"""{folderPath}"" --cui ""{cui}"" --an ""{anDosar}""")
                    End If
                End If
            End If

            ' A blank line, then the summary lines, all reported with percentage 0 so
            ' ProgressChanged logs them without moving the progress bar.
            bgWorker.ReportProgress(0, "")
            For Each rand In durate.Rezumat(moduleNebifate)
                bgWorker.ReportProgress(0, rand)
            Next
        Catch ex As Exception
            ' Any failure here goes only to the debug log, so timing output can never fail the
            ' processing itself.
            WriteDebugLog($"Durate procesare: {ex}")
        Finally
            ' Clearing Durate in Finally makes a repeated call return at the null check instead of
            ' writing the timings twice.
            bgWorker.Durate = Nothing
        End Try
    End Sub

    ''' <summary>Mesajele cu prefixul '[T] ' merg doar in jurnalul de depanare; celelalte si in txtLog.
    ''' Procentul primit actualizeaza bara si eticheta etapei.</summary>
    Private Sub bgWorker_ProgressChanged(sender As Object, e As ProgressChangedEventArgs) Handles bgWorker.ProgressChanged
        ' UserState may be something other than a string; then mesaj is Nothing and only the
        ' progress bar can change.
        Dim mesaj = TryCast(e.UserState, String)
        If mesaj IsNot Nothing Then
            If mesaj.StartsWith("[T] ") Then
                WriteDebugLog(mesaj.Substring(4))
            Else
                WriteDebugLog(mesaj)
                AppendLog(mesaj)
                ' An error line is kept only while the worker is busy, only when it contains
                ' "EROARE" in any case, and only up to 50 entries. Messages over 300 characters
                ' are cut to their first 300; shorter ones are trimmed.
                If bgWorker.IsBusy AndAlso _eroriProcesare.Count < 50 AndAlso
                   mesaj.IndexOf("EROARE", StringComparison.OrdinalIgnoreCase) >= 0 Then
                    _eroriProcesare.Add(If(mesaj.Length > 300, mesaj.Substring(0, 300), mesaj.Trim()))
                End If
            End If
        End If

        ' Zero means a plain log line. Positive values are stage numbers, not percentages, and
        ' ProcentEtapa converts them.
        If e.ProgressPercentage > 0 Then
            Dim procent = ProcentEtapa(e.ProgressPercentage)
            ' Clamped to the bar's Maximum so an out-of-range value cannot be assigned to Value.
            prgEtape.Value = Math.Min(procent, prgEtape.Maximum)
            If mesaj IsNot Nothing AndAlso Not mesaj.StartsWith("[T] ") Then
                lblEtapa.Text = $"{procent}% - {mesaj}"
            End If
        End If
    End Sub

    ''' <summary>Lista etapelor care vor rula, dupa modulele bifate.</summary>
    Friend Shared Function EtapePlanificate(p As ProcessParams) As List(Of Integer)
        ' Stages 1 and 2 are always planned and numbers are added in ascending order. With only
        ' Balante checked and no Excel, the plan is 1..7, 43, 44, 45, 47, which is 11 stages.
        Dim e As New List(Of Integer) From {1, 2}

        If p.ProcBalante Then e.AddRange({3, 4, 5, 6, 7})
        If p.ProcRJ Then e.AddRange({8, 9, 10})
        If p.ProcClienti Then e.AddRange({11, 12, 13, 14})
        If p.ProcFurnizori Then e.AddRange({15, 16, 17, 18})
        If p.ProcVanzari Then e.AddRange({19, 20, 21, 22, 23})
        If p.ProcAchizitii Then e.AddRange({24, 25, 26, 27, 28})
        If p.ProcPlati Then e.AddRange({29, 30, 31, 32, 33, 34, 35, 36, 37, 38})
        If p.ProcTaxe Then e.AddRange({39, 40, 41, 42})
        e.AddRange({43, 44, 45})                                               ' mereu
        If p.ProcExcel Then e.AddRange({46})                                  ' fisierele Excel
        e.AddRange({47})                                                      ' mereu
        Return e
    End Function

    ''' <summary>Procentul afisat: cate etape planificate au fost atinse, raportat la numarul lor + 1;
    ''' procentul nu scade niciodata.</summary>
    Private Function ProcentEtapa(etapa As Integer) As Integer
        ' Without a plan, the list holds just the current stage, giving 1*100/2 = 50%. With the
        ' 11-stage plan, stage 5 gives floor(5*100/12) = 41 and stage 47 gives floor(11*100/12) =
        ' 91.
        Dim planificate = If(_etapePlanificate IsNot Nothing AndAlso _etapePlanificate.Count > 0,
                             _etapePlanificate, New List(Of Integer) From {etapa})
        ' cate etape planificate sunt <= etapa curenta
        Dim procent = CInt(Math.Floor(planificate.Where(Function(x) x <= etapa).Count * 100.0 / (planificate.Count + 1)))
        ' clamp in [0, 99]: ultima etapa lasa loc pentru "Procesare completa!" (100%)
        procent = Math.Max(0, Math.Min(99, procent))
        ' procentul nu coboara sub ultimul afisat
        _ultimProcent = Math.Max(_ultimProcent, procent)
        ' The stored maximum is returned, so a lower stage reported later still shows the earlier
        ' higher percentage.
        Return _ultimProcent
    End Function

    Private Sub bgWorker_RunWorkerCompleted(sender As Object, e As RunWorkerCompletedEventArgs) Handles bgWorker.RunWorkerCompleted
        ' Scripts are cleaned up first, before any journal write that might fail.
        CleanupScripts()

        Dim versiune = Assembly.GetExecutingAssembly().GetName().Version
        ' Refused section codes are deduplicated and joined with commas. The result is empty when
        ' there are no rights or no refusals.
        Dim modNeincarcate As String = If(_drepturi IsNot Nothing, String.Join(", ", _drepturi.Refuzuri.Distinct()), "")

        Try
            ' jurnalul aplicatiei: sfarsitul procesarii
            Dim randuriDupa = NumaraRanduriSectiuni()
            ' Without an earlier snapshot every count counts as 0 before, so each section that now
            ' has rows is reported as modified.
            Dim randuriInainte = If(_randuriInainte, New Dictionary(Of String, Long)())

            ' The union of both key sets, sorted by code, with a missing count taken as 0. A
            ' section that went from 120 to 150 rows is kept, and one that had 40 rows and is now
            ' absent (0) is kept too.
            Dim sectiuniModificate = randuriDupa.Keys.Union(randuriInainte.Keys).
                OrderBy(Function(k) k).
                Where(Function(k) If(randuriDupa.ContainsKey(k), randuriDupa(k), 0) <> If(randuriInainte.ContainsKey(k), randuriInainte(k), 0)).
                Select(Function(k) New Dictionary(Of String, Object) From {
                    {"cod", k},
                    {"etapa", SectiuneEtapa(k)},
                    {"denumire", SectiuneDenumire(k)},
                    {"randuri_inainte", If(randuriInainte.ContainsKey(k), randuriInainte(k), 0)},
                    {"randuri_dupa", If(randuriDupa.ContainsKey(k), randuriDupa(k), 0)}
                }).ToList()

            ' Status is OK or EROARE from e.Error. The duration is rounded to whole seconds by
            ' CInt.
            JurnalAplicatii.Scrie("PROCESARE_SFARSIT", If(e.Error Is Nothing, "OK", "EROARE"), _codDosar, New Dictionary(Of String, Object) From {
                {"durata_secunde", CInt((DateTime.Now - _momentStartProcesare).TotalSeconds)},
                {"module", _moduleProcesate},
                {"sectiuni_modificate", sectiuniModificate},
                {"sectiuni_neincarcate_fara_drept", If(_drepturi IsNot Nothing, _drepturi.Refuzuri.Distinct().ToList(), New List(Of String))},
                {"eroare", If(e.Error IsNot Nothing, e.Error.Message, "")},
                {"mesaje_eroare", _eroriProcesare.ToList()}
            }, Nothing)
        Catch ex As Exception
            ' A journal failure is only logged, so controls are still re-enabled and the index can
            ' still open.
            WriteDebugLog($"Jurnal sfarsit procesare: {ex}")
        End Try

        ' The optional parts are appended only when there is something to list, keeping the
        ' dossier log line short for plain runs.
        ScrieJurnalOperatii($"Import SAF-T (PRIRATIA SAFT v{versiune.Major}.{versiune.Minor}.{versiune.Build}) " &
                            If(e.Error Is Nothing, "finalizat", "cu eroare") &
                            $"; module: {_moduleProcesate}" &
                            If(modNeincarcate.Length > 0, $"; sectiuni neincarcate (fara drept de scriere): {modNeincarcate}", "") &
                            If(_comenziDosarModificate.Count > 0, $"; comenzi din dosar create / actualizate: {String.Join(", ", _comenziDosarModificate)}", ""))

        ' ReactivateControls reapplies rights silently. Then the bar is forced full, because
        ' ProcentEtapa never goes above 99.
        ReactivateControls()
        prgEtape.Value = prgEtape.Maximum
        lblEtapa.Text = "100% - Procesare completa!"

        ' On error the completion text set just above is replaced.
        If e.Error IsNot Nothing Then
            AppendLog($"EROARE: {e.Error.Message}")
            lblEtapa.Text = "Eroare la procesare!"
        End If

        If _logFilePath IsNot Nothing AndAlso File.Exists(_logFilePath) Then
            AppendLog("")
            AppendLog($"Log salvat in: {_logFilePath}")
        End If

        'DESCHIDEREA BROWSERULUI LA SFARSIT
        If e.Error Is Nothing AndAlso _indexHtmlPath IsNot Nothing AndAlso File.Exists(_indexHtmlPath) Then
            Try
                ' UseShellExecute lets the operating system open the HTML file with its associated
                ' program instead of trying to start it as an executable.
                Dim psi As New ProcessStartInfo(_indexHtmlPath) With {.UseShellExecute = True}
                Process.Start(psi)
            Catch ex As Exception
                AppendLog($"Nu s-a putut deschide index-ul: {ex.Message}")
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Re-enables the inputs after a run. The dossier selector stays disabled when _dosarFixat, and
    ''' modules without rights are disabled again without logging.
    ''' </summary>
    Private Sub ReactivateControls()
        btnProcesare.Enabled = True
        btnBrowse.Enabled = True
        btnExit.Enabled = True
        txtCUI.Enabled = True
        cmbCodDosar.Enabled = Not _dosarFixat
        chkSuprascriere.Enabled = True
        chkExcel.Enabled = True
        grpEtape.Enabled = True
        AplicaDrepturiModule(logheaza:=False)
    End Sub

    ''' <summary>
    ''' Case-insensitive match against four fixed column names; any other name gives False.
    ''' </summary>
    Private Shared Function ColoanaNeaditiva(colName As String) As Boolean
        Dim nume = colName.ToUpperInvariant()
        Return nume = "CURS_VALUTAR" OrElse nume = "PRET_UNITAR" OrElse
               nume = "EXCHANGERATE" OrElse nume = "UNITPRICE"
    End Function

    ''' <summary>
    ''' Balante and Registru jurnal each check one fixed section. The other modules check every
    ''' section of their SAF-T group, with its parent code. Excel has no entry here, so
    ''' rights never block it.
    ''' </summary>
    Private Function ModuleSectiuni() As List(Of (casuta As CheckBox, eticheta As String, sectiuni As List(Of (tabel As String, parinte As String))))
        ' Maps each SAF-T section of a group to its code and parent, the two values PoateScrie
        ' takes.
        Dim sectiuniGrup = Function(grupParent As String) SectiuniSaft(grupParent).Select(Function(s) (tabel:=s.sectioncode, parinte:=s.parent)).ToList()
        Return New List(Of (casuta As CheckBox, eticheta As String, sectiuni As List(Of (tabel As String, parinte As String)))) From {
            (chkBalante, "Balante", New List(Of (tabel As String, parinte As String)) From {("BAL.AN.CURENT", "U.BAL.DT")}),
            (chkRJ, "Registru jurnal", New List(Of (tabel As String, parinte As String)) From {("RJ", "U.RJ.DT")}),
            (chkClienti, "Clienti", sectiuniGrup("H")),
            (chkFurnizori, "Furnizori", sectiuniGrup("J")),
            (chkVanzari, "Vanzari", sectiuniGrup("N")),
            (chkAchizitii, "Cumparari", sectiuniGrup("O")),
            (chkPlati, "Plati / incasari", sectiuniGrup("I")),
            (chkTaxe, "Taxe (TVA)", sectiuniGrup("K"))}
    End Function

    ''' <summary>
    ''' Every checkbox disabled earlier is first re-enabled and re-checked, so each call starts from
    ''' a clean state. A module the user had unchecked while it was blocked comes back checked.
    ''' </summary>
    Private Sub AplicaDrepturiModule(Optional logheaza As Boolean = True)
        For Each casuta In _moduleDezactivate
            casuta.Enabled = True
            casuta.Checked = True
        Next
        _moduleDezactivate.Clear()

        ' Without loaded rights nothing can be written, so processing stays disabled.
        If _drepturi Is Nothing Then
            btnProcesare.Enabled = False
            Return
        End If

        Dim module_ramase As Integer = 0
        For Each m In ModuleSectiuni()
            ' A module is blocked as soon as any one of its sections cannot be written.
            Dim blocate = m.sectiuni.Where(Function(s) Not _drepturi.PoateScrie(s.tabel, s.parinte)) _
                                    .Select(Function(s) s.tabel).ToList()

            If blocate.Count > 0 Then
                m.casuta.Checked = False
                m.casuta.Enabled = False
                _moduleDezactivate.Add(m.casuta)
                If logheaza Then
                    ' At most three blocked section codes are named, followed by " ..." when there
                    ' are more.
                    AppendLog($"[ACCES] {m.eticheta}: fara drept de scriere pe {String.Join(", ", blocate.Take(3))}{If(blocate.Count > 3, " ...", "")} - modulul nu poate fi procesat")
                End If
            Else
                module_ramase += 1
            End If
        Next

        ' Only modules listed in ModuleSectiuni are counted, so Excel alone never keeps the
        ' processing button enabled.
        btnProcesare.Enabled = module_ramase > 0

        If module_ramase = 0 Then
            If logheaza Then AppendLog("[ACCES] Nu aveti drept de scriere pe niciuna dintre sectiunile in care se incarca datele SAF-T.")
        End If

    End Sub

    'Verificam daca utilizatorul poate scrie in dosar pe respectiva sectiune
    Private Function PoateScrieInDosar(codSectiune As String, Optional codParinte As String = Nothing) As Boolean
        ' Any exception from the rights check is treated as no right. This method is also handed
        ' to ComenziDosarSaft.Aplica as its permission callback.
        If _drepturi Is Nothing Then Return False
        Try
            Return _drepturi.PoateScrie(codSectiune, codParinte)
        Catch ex As Exception
            WriteDebugLog($"Verificare drept scriere {codSectiune}: {ex}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Aplica comenzile de corelare si preluare din dosar pentru un grup; dreptul de scriere
    ''' pe fiecare sectiune se verifica prin PoateScrieInDosar.
    ''' </summary>
    Private Sub AplicaComenziDosar(conn As NpgsqlConnection, grup As String, denumire As String, bgWorker As BackgroundWorker)
        ' Progress messages with percentage 0 only reach the log; the stage bar is left alone.
        bgWorker.ReportProgress(0, $"Comenzile de corelare si preluare din dosar - {denumire}:")
        Dim toate = ComenziDosarSaft.Aplica(conn, _schemaDosar, grup,
             AddressOf PoateScrieInDosar, Sub(m) bgWorker.ReportProgress(0, m), AddressOf WriteDebugLog)
        bgWorker.ReportProgress(0, "")      ' blank line is required
        ' nu mai scriem jurnal pentru comenzile care NU au facut un lucru real - rezultatul
        ' LA_ZI (deja setat) nu aduce nimic
        Dim actionate = toate.Where(Function(a) a.Rezultat <> "LA_ZI").ToList()
        If actionate.Count = 0 Then Return
        ' Only results that EsteModificare accepts go into the completion summary. All other
        ' non-LA_ZI actions are still journaled below.
        Dim modificari = actionate.Where(Function(a) ComenziDosarSaft.EsteModificare(a.Rezultat)).ToList()
        ' The shared list is locked while adding, since RunWorkerCompleted later reads it for the
        ' dossier log line.
        SyncLock _comenziDosarModificate
            _comenziDosarModificate.AddRange(modificari.Select(Function(a) $"{a.Sectiune} ({a.Rezultat.ToLowerInvariant()})"))
        End SyncLock
        Try
            ' Status is OK when at least one action modified something, otherwise NEMODIFICAT.
            JurnalAplicatii.Scrie("COMENZI_DOSAR",
                                  If(modificari.Count > 0, "OK", "NEMODIFICAT"),
                                  _codDosar,
                                  New Dictionary(Of String, Object) From {
                                      {"grup", grup},
                                      {"actiuni", actionate.Select(Function(a) New Dictionary(Of String, Object) From {
                                          {"sectiune", a.Sectiune}, {"rezultat", a.Rezultat}, {"detaliu", a.Detaliu}}).ToList()}},
                                  Nothing)
        Catch ex As Exception
            WriteDebugLog($"Jurnal comenzi dosar: {ex}")
        End Try
    End Sub

    'JURNALUL dosarului (operationlog)
    Private Sub ScrieJurnalOperatii(mesaj As String)
        ' doar cine are dosar deschis; best-effort
        If _drepturi Is Nothing OrElse _connectionString Is Nothing OrElse _schemaDosar Is Nothing Then Return
        Try
            ' Each call opens its own connection from _connectionString and closes it on exit,
            ' whatever the outcome.
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()
                ' exista operationlog in acest dosar?
                Using c As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", conn)
                    ' to_regclass returns NULL for a missing relation instead of raising an error,
                    ' so a dossier without operationlog is skipped quietly.
                    c.Parameters.AddWithValue("t", $"{_schemaDosar}.operationlog")
                    If Not CBool(c.ExecuteScalar()) Then Return
                End Using
                ' The schema name is placed in the SQL text, because identifiers cannot be
                ' parameters; the message and user name are parameters.
                Using c As New NpgsqlCommand($"INSERT INTO {_schemaDosar}.operationlog (operationtype, operation, username) " &
                                             "VALUES (2, @m, @u)", conn)
                    c.Parameters.AddWithValue("m", mesaj)
                    c.Parameters.AddWithValue("u", _drepturi.Utilizator.Username)
                    c.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            ' The operation log is best-effort; failures reach only the debug log.
            WriteDebugLog($"Jurnal operatii dosar: {ex}")
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the on-screen log and, when a log file is set, appends the same line as UTF-8.
    ''' </summary>
    Private Sub AppendLog(message As String)
        txtLog.AppendText(message & Environment.NewLine)
        If _logFilePath IsNot Nothing Then
            Try
                ' File errors are swallowed so a locked or missing log file never interrupts
                ' processing or the UI.
                File.AppendAllText(_logFilePath, message & Environment.NewLine, Encoding.UTF8)
            Catch
            End Try
        End If
    End Sub

    ' Cauta fisierul "config.xml" in PRIRATIA Audit Manager
    Private Function FindConfigFile() As String
        ' Search order: the Audit Manager folder, then the application folder, then a folder above
        ' the build output. The first existing file wins.
        If Not String.IsNullOrEmpty(_caleaPriratiaAuditManager) Then
            Dim configPath = Path.Combine(_caleaPriratiaAuditManager, "config.xml")
            If File.Exists(configPath) Then
                WriteDebugLog("Config.xml gasit in PRIRATIA Audit Manager")
                Return configPath
            End If
        End If

        ' Definesc locatia curenta de lansare.
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        ' 1. Locatia binar (local)
        Dim locationPath = Path.Combine(baseDir, "config.xml")
        If File.Exists(locationPath) Then
            WriteDebugLog("Config.xml gasit local")
            Return locationPath
        End If
        ' 2. Locatia proiect
        locationPath = Path.Combine(Path.GetFullPath(Path.Combine(baseDir, "..", "..", "..")), "..", "config.xml")
        If File.Exists(locationPath) Then
            WriteDebugLog("Config.xml gasit in project dir")
            Return locationPath
        End If

        WriteDebugLog("Config.xml NU a fost gasit in nicio locatie!")
        ' Callers receive Nothing when no location has the file.
        Return Nothing
    End Function

    Private Sub btnConectare_Click(sender As Object, e As EventArgs) Handles btnConectare.Click
        ' The log box is cleared so only messages from this connection attempt are shown.
        txtLog.Clear()
        ConecteazaLaDB()
    End Sub

    ''' <summary>
    ''' Decodes Base64, XORs every byte with the same one-byte key, then reads the bytes as UTF-8.
    ''' XOR with one key is its own inverse, so the encoded form is the same XOR followed by Base64.
    ''' Invalid Base64 throws FormatException.
    ''' </summary>
    Private Shared Function Deobfuscate(encoded As String) As String
        Dim octeti = Convert.FromBase64String(encoded)
        Dim cheie As Byte = 90
        For i = 0 To octeti.Length - 1
            octeti(i) = octeti(i) Xor cheie
        Next
        Return Encoding.UTF8.GetString(octeti)
    End Function
End Class
