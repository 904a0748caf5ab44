Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Procesarea: extragerea SAF-T, apoi, pentru fiecare an (cel mai vechi intai), calculul
    ''' modulelor bifate in Python si incarcarea rezultatelor in sectiunile dosarului, apoi indexul
    ''' rapoartelor. Fiecare etapa planificata se raporteaza o data, inainte de lucrul ei.
    ''' </summary>
    Private Sub bgWorker_DoWork(sender As Object, e As DoWorkEventArgs) Handles bgWorker.DoWork
        ' The argument passed to the worker must be a ProcessParams; any other type makes this
        ' cast throw before any stage is reported.
        Dim p = DirectCast(e.Argument, ProcessParams)
        bgWorker.Durate = New DurateProcesare()
        ' The Excel choice is stored in a field so that members which never receive p can still
        ' read it.
        _faraExcel = Not p.ProcExcel
        ' This runs before any Calculeaza call, so it completes before the first script stage in
        ' ExtrageSaft.
        ExtractScripts()

        ' The first ReportProgress argument serves as the stage number (1 to 47 in this file); 0
        ' is used for plain log lines that do not advance a stage.
        bgWorker.ReportProgress(1, "Extragere date SAF-T")
        ExtrageSaft(p.FolderPath, p.CUI, p.Suprascriere)
        bgWorker.ReportProgress(2, "Verificare extragere")
        ' Verification runs only after both extraction passes in ExtrageSaft have finished,
        ' because it reads the extraction log and the month folders they produce.
        VerificaExtragere(p.FolderPath, p.CUI)

        ' A single connection is shared by every year and every stage, and the Using block closes
        ' it even if a year throws.
        Using conn As New NpgsqlConnection(_connectionString)
            conn.Open()
            For Each an In FoldereAni(p.FolderPath, p.CUI)
                ' FoldereAni only returns folders ending in _date_ plus four digits, so the last
                ' four characters are the year; for example, "..\123_date_2023" is reported as
                ' "==== Anul 2023 ====".
                bgWorker.ReportProgress(0, $"==== Anul {an.Substring(an.Length - 4)} ====")
                ProceseazaAn(conn, an, p)
            Next
        End Using

        bgWorker.ReportProgress(47, "Index rapoarte")
        ' The path is built from the CUI; for example, CUI 123 gives 123_index_rapoarte.html
        ' inside the selected folder.
        _indexHtmlPath = Path.Combine(p.FolderPath, $"{p.CUI}_index_rapoarte.html")
        PackageLogs(p.FolderPath, p.CUI)
        ScrieDurateProcesare(p.FolderPath, p.CUI, p)
    End Sub

    Private Shared Function FoldereAni(folder As String, cui As String) As List(Of String)
        ' The $ anchor drops names such as 123_date_2023_vechi that the wildcard would still
        ' match. Because every name shares the same prefix and ends in a four-digit year, sorting
        ' by name gives the oldest year first.
        Return Directory.GetDirectories(folder, cui & "_date_*").Where(Function(d) Regex.IsMatch(d, "_date_\d{4}$")).OrderBy(Function(d) d).ToList()
    End Function

    Private Sub ProceseazaAn(conn As NpgsqlConnection, an As String, p As ProcessParams)
        If p.ProcBalante Then
            bgWorker.ReportProgress(3, "Calcul balanta de verificare")
            Calculeaza("balante_saft.py", $"""{an}""")
            bgWorker.ReportProgress(4, "Verificare solduri finale declarate")
            ' The count is taken over distinct CONT values whose DIFERENTA_SOLD_FINAL is non-zero;
            ' a missing CSV counts as 0 and is therefore reported as [OK].
            Dim diferente = NumaraNenule(Path.Combine(an, "export-SAFT-BALANTA_EXTRA.csv"), "DIFERENTA_SOLD_FINAL", "CONT")
            bgWorker.ReportProgress(0, If(diferente = 0, "  [OK] Soldurile finale declarate corespund balantei recalculate",
                                          $"  [!] {diferente} conturi au soldul final declarat diferit de cel recalculat"))
            bgWorker.ReportProgress(5, "Pregatire sectiuni balanta")
            ' The result is computed once and guards both loads below. When it is False, the stage
            ' 6 and 7 messages are still reported, so the stage sequence stays the same either
            ' way.
            Dim ok = Pregateste(conn, "BAL", p.SkipDbBalante)
            bgWorker.ReportProgress(6, "Incarcare balanta")
            If ok Then Incarca(conn, an, "BAL", "BAL.AN.CURENT", "BALANTA")
            bgWorker.ReportProgress(7, "Incarcare verificare solduri")
            If ok Then Incarca(conn, an, "BAL", "BAL.AN.CURENT.EXTRA", "BALANTA_EXTRA")
        End If

        If p.ProcRJ Then
            bgWorker.ReportProgress(8, "Calcul registru jurnal")
            Calculeaza("registru_jurnal_saft.py", $"""{an}""")
            bgWorker.ReportProgress(9, "Verificare note contabile")
            ' The count covers distinct NR values, so a note that is unbalanced on several rows
            ' counts once.
            Dim neechilibrate = NumaraNenule(Path.Combine(an, "export-SAFT-RJ.csv"), "DIFERENTA_NOTA", "NR")
            bgWorker.ReportProgress(0, If(neechilibrate = 0, "  [OK] Toate notele contabile sunt echilibrate",
                                          $"  [!] {neechilibrate} note contabile nu sunt echilibrate (debit diferit de credit)"))
            bgWorker.ReportProgress(10, "Incarcare registru jurnal")
            If Pregateste(conn, "RJ", p.SkipDbRJ) Then Incarca(conn, an, "RJ", "RJ", "RJ")
        End If

        ' Clients take stages 11 to 14 and suppliers take stages 15 to 18, because ModulParteneri
        ' reports etapa through etapa + 3.
        If p.ProcClienti Then ModulParteneri(conn, an, 11, "clienti", "H", p.SkipDbClienti)
        If p.ProcFurnizori Then ModulParteneri(conn, an, 15, "furnizori", "J", p.SkipDbFurnizori)

        If p.ProcVanzari Then
            bgWorker.ReportProgress(19, "Calcul jurnal de vanzari")
            Calculeaza("genereaza_jurnal_vanzari.py", $"""{an}""")
            bgWorker.ReportProgress(20, "Pregatire sectiuni vanzari")
            Dim ok = Pregateste(conn, "N", p.SkipDbVanzari)
            bgWorker.ReportProgress(21, "Incarcare centralizator vanzari")
            ' In a single-line If, every statement after Then that is joined by a colon depends on
            ' ok, so both the centralizer and the detail section are skipped together.
            If ok Then Incarca(conn, an, "N", "N.DT.SAFT.1", "VANZARI_CENTRALIZATOR") : Incarca(conn, an, "N", "N.DT.SAFT.1.1", "VANZARI")
            bgWorker.ReportProgress(22, "Incarcare facturi vanzare")
            If ok Then Incarca(conn, an, "N", "N.DT.SAFT.2", "VANZARI_FACTURI")
            bgWorker.ReportProgress(23, "Incarcare taxare inversa")
            If ok Then
                Incarca(conn, an, "N", "N.DT.SAFT.3", "VANZARI_TAXARE_INVERSA")
                ' The dossier commands for sales run only after all four sales sections have
                ' loaded, and only when ok is True.
                AplicaComenziDosar(conn, "N", "Vanzari", bgWorker)
            End If
        End If

        If p.ProcAchizitii Then
            bgWorker.ReportProgress(24, "Calcul jurnal de cumparari")
            Calculeaza("genereaza_jurnal_achizitii.py", $"""{an}""")
            bgWorker.ReportProgress(25, "Pregatire sectiuni cumparari")
            Dim ok = Pregateste(conn, "O", p.SkipDbAchizitii)
            bgWorker.ReportProgress(26, "Incarcare centralizator cumparari")
            If ok Then Incarca(conn, an, "O", "O.DT.SAFT.1", "ACHIZITII_CENTRALIZATOR") : Incarca(conn, an, "O", "O.DT.SAFT.1.1", "ACHIZITII")
            bgWorker.ReportProgress(27, "Incarcare facturi achizitie")
            If ok Then Incarca(conn, an, "O", "O.DT.SAFT.2", "ACHIZITII_FACTURI")
            bgWorker.ReportProgress(28, "Comenzile din dosar pentru cumparari")
            If ok Then AplicaComenziDosar(conn, "O", "Cumparari", bgWorker)
        End If

        If p.ProcPlati Then
            bgWorker.ReportProgress(29, "Calcul plati si incasari")
            ' The same script runs four times with different --parte values. The cashflow and
            ' settlement parts further down run even when ok is False; only their loading is
            ' skipped.
            Calculeaza("plati_saft.py", $"""{an}"" --parte plati")
            bgWorker.ReportProgress(30, "Pregatire sectiuni plati si incasari")
            Dim ok = Pregateste(conn, "I", p.SkipDbPlati)
            bgWorker.ReportProgress(31, "Incarcare centralizator plati si incasari")
            If ok Then Incarca(conn, an, "I", "I.DT.SAFT.1", "PLATI_CENTRALIZATOR") : Incarca(conn, an, "I", "I.DT.SAFT.1.1", "PLATI")
            bgWorker.ReportProgress(32, "Incarcare detalii plati si incasari")
            If ok Then Incarca(conn, an, "I", "I.DT.SAFT.2", "PLATI_DETALII")
            bgWorker.ReportProgress(33, "Incarcare registru incasari")
            If ok Then Incarca(conn, an, "I", "I.DT.SAFT.INCASARI", "PLATI_INCASARI")
            bgWorker.ReportProgress(34, "Incarcare registru plati")
            If ok Then Incarca(conn, an, "I", "I.DT.SAFT.PLATI", "PLATI_PLATI")
            bgWorker.ReportProgress(35, "Calcul cashflow")
            Calculeaza("plati_saft.py", $"""{an}"" --parte cashflow")
            bgWorker.ReportProgress(36, "Calcul decontari clienti")
            Calculeaza("plati_saft.py", $"""{an}"" --parte decontari_clienti")
            bgWorker.ReportProgress(37, "Calcul decontari furnizori")
            Calculeaza("plati_saft.py", $"""{an}"" --parte decontari_furnizori")
            bgWorker.ReportProgress(38, "Incarcare cashflow si decontari")
            If ok Then
                Incarca(conn, an, "I", "I.DT.SAFT.CASHFLOW", "CASHFLOW")
                Incarca(conn, an, "H", "H.DT.SAFT.DECONTARI", "DECONTARI_CLIENTI")
                Incarca(conn, an, "J", "J.DT.SAFT.DECONTARI", "DECONTARI_FURNIZORI")
            End If
        End If

        If p.ProcTaxe Then
            bgWorker.ReportProgress(39, "Calcul situatie TVA")
            Calculeaza("taxe_saft.py", $"""{an}"" --parte situatie")
            bgWorker.ReportProgress(40, "Calcul declaratii TVA simulate")
            Calculeaza("taxe_saft.py", $"""{an}"" --parte declaratii")
            bgWorker.ReportProgress(41, "Verificari TVA")
            Calculeaza("taxe_saft.py", $"""{an}"" --parte verificari")
            bgWorker.ReportProgress(42, "Incarcare TVA")
            If Pregateste(conn, "K", p.SkipDbTaxe) Then
                ' K.DT.SAFT.X se incarca din export-SAFT-TVA_X (punctele devin "_"), nota K.DT.SAFT.1.1 din raport-SAFT-TVA.
                For Each s In SectiuniSaft("K").Where(Function(x) x.sectiontype <> 1)
                    ' Type 1 sections are skipped by the filter above. For example, K.DT.SAFT.2.1
                    ' becomes TVA_2_1, so it loads export-SAFT-TVA_2_1.csv, while a type 2 section
                    ' loads raport-SAFT-TVA.txt.
                    Incarca(conn, an, "K", s.sectioncode, If(s.sectiontype = 2, "TVA", "TVA_" & s.sectioncode.Substring("K.DT.SAFT.".Length).Replace(".", "_")))
                Next
            End If
        End If

        bgWorker.ReportProgress(43, "Analiza de materialitate")
        ' Stage 43 runs for every year whatever modules are ticked, and B.5.1 is touched only when
        ' the materiality script succeeded.
        If Calculeaza("analiza_saft.py", $"""{an}""") Then ActualizeazaB51(conn, an, p)

        bgWorker.ReportProgress(44, "Anomalii")
        Calculeaza("anomalii_saft.py", $"""{an}""")
        ' The anomaly and risk sections do not go through Pregateste, so no SkipDb flag keeps them
        ' from being written.
        If EnsureSaftSections(conn, "ANOM", bgWorker) Then
            Incarca(conn, an, "ANOM", "SAFT.ANOMALII", "SINTEZA_ANOMALII")
            ' The transaction import reads the same synthesis CSV that was just loaded into
            ' SAFT.ANOMALII.
            ImportaTranzactiiAnomalii(conn, Path.Combine(an, "export-SAFT-SINTEZA_ANOMALII.csv"), bgWorker)
        End If

        bgWorker.ReportProgress(45, "Riscuri")
        ' The sections are ensured before the script runs, but the result is checked only after
        ' it, so a failed script or a failed section setup each prevents the load.
        Dim riscuri = EnsureSaftSections(conn, "RISC", bgWorker)
        Dim prag = GetThreshold(conn, "SAFT.RISCURI")
        ' Invariant culture makes a fractional threshold reach the script with a dot; for example,
        ' 1500.5 is passed as "1500.5" and never as "1500,5".
        If Calculeaza("riscuri_saft.py", $"""{an}"" --prag {prag.ToString(CultureInfo.InvariantCulture)}") AndAlso riscuri Then
            Incarca(conn, an, "RISC", "SAFT.RISCURI", "RISCURI")
        End If

        If p.ProcExcel Then
            bgWorker.ReportProgress(46, "Fisiere Excel")
            ' Excel generation is the last step for the year, so it runs after every load above
            ' has been attempted.
            Calculeaza("genereaza_excel.py", $"""{an}"" --cui ""{p.CUI}""")
        End If
    End Sub

    ''' <summary>
    ''' Etapa 43: indicatorii de materialitate in coloana An_curent a randurilor Nr 10, 20, 30 ale
    ''' foii B.5.1, doar cu suprascrierea aprobata si cu drept de scriere pe B.5.1.
    ''' </summary>
    Private Sub ActualizeazaB51(conn As NpgsqlConnection, an As String, p As ProcessParams)
        ' Both conditions must hold; if either fails, only an informational line is logged and the
        ' sheet is left unchanged.
        If Not p.SuprascrieB51 OrElse Not PoateScrieInDosar("B.5.1") Then
            bgWorker.ReportProgress(0, "  [OK] Foaia B.5.1 nu se modifica - valorile calculate sunt in raportul de materialitate")
            Return
        End If
        Try
            Dim id As Object
            ' The data table of a section is named tbl_ followed by its id in the structure table,
            ' so the id is looked up once and reused for every row.
            Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = 'B.5.1'", conn)
                id = cmd.ExecuteScalar()
            End Using
            ' The header is skipped. Each row supplies Nr in column 0, a label in column 1 and the
            ' value in column 2; for example, "10,Prag,12345.67" sets An_curent to 12345.67 on the
            ' row where Nr = 10.
            For Each rand In ReadCsvRecords(Path.Combine(an, "export-SAFT-MATERIALITATE.csv")).Skip(1).Select(Function(r) ParseCsvLine(r))
                Using cmd As New NpgsqlCommand($"UPDATE {_schemaDosar}.tbl_{id} SET ""An_curent"" = @v WHERE ""Nr"" = @nr", conn)
                    ' The value is parsed with invariant culture, so the CSV must use a dot for
                    ' decimals.
                    cmd.Parameters.AddWithValue("v", Decimal.Parse(rand(2), CultureInfo.InvariantCulture))
                    cmd.Parameters.AddWithValue("nr", Integer.Parse(rand(0)))
                    cmd.ExecuteNonQuery()
                End Using
                bgWorker.ReportProgress(0, $"  [OK] B.5.1 linia {rand(0)} ({rand(1)}): {rand(2)}")
            Next
        Catch ex As Exception
            ' A parse or database error stops the remaining rows. Rows already updated stay
            ' written, because each UPDATE executes on its own.
            bgWorker.ReportProgress(0, $"EROARE la completarea foii B.5.1: {ex.Message}")
        End Try
    End Sub

    ''' <summary>Etapele clientilor (11-14) sau furnizorilor (15-18): balanta, sectiunile grupului, tabelul si nota.</summary>
    Private Sub ModulParteneri(conn As NpgsqlConnection, an As String, etapa As Integer, tip As String, grup As String, pastreazaDate As Boolean)
        bgWorker.ReportProgress(etapa, $"Calcul balanta {tip}")
        Calculeaza("parteneri_saft.py", $"""{an}"" --tip {tip}")
        bgWorker.ReportProgress(etapa + 1, $"Pregatire sectiuni {tip}")
        Dim ok = Pregateste(conn, grup, pastreazaDate)
        bgWorker.ReportProgress(etapa + 2, $"Incarcare balanta {tip}")
        ' Both loads use the same name, CLIENTI or FURNIZORI. Incarca picks the .csv or the .txt
        ' file from the section type, so the table and the note share that name.
        If ok Then Incarca(conn, an, grup, $"{grup}.DT.SAFT.1", tip.ToUpperInvariant())
        bgWorker.ReportProgress(etapa + 3, $"Incarcare raport de analiza {tip}")
        If ok Then Incarca(conn, an, grup, $"{grup}.DT.SAFT.1.1", tip.ToUpperInvariant())
    End Sub

    ''' <summary>Ruleaza un script Python inclus in aplicatie; un esec se raporteaza cu EROARE.</summary>
    Private Function Calculeaza(script As String, argumente As String) As Boolean
        Dim cale = FindScript(script)
        ' A script that cannot be found and a script that fails both produce the same EROARE line
        ' and a False result.
        If cale IsNot Nothing AndAlso RunPythonScript(cale, argumente) Then Return True
        bgWorker.ReportProgress(0, $"EROARE: scriptul {script} nu s-a executat cu succes")
        Return False
    End Function

    ''' <summary>Sectiunile unui grup, create daca lipsesc; False daca grupul nu se incarca (SkipDb sau fara drept).</summary>
    Private Function Pregateste(conn As NpgsqlConnection, grup As String, pastreazaDate As Boolean) As Boolean
        ' Keeping existing data returns False without touching the database, so every Incarca
        ' guarded by the result is skipped.
        If pastreazaDate Then
            bgWorker.ReportProgress(0, $"  [OK] Datele existente in dosar se pastreaza - sectiunile {grup} nu se modifica")
            Return False
        End If
        Return EnsureSaftSections(conn, grup, bgWorker)
    End Function

    ''' <summary>
    ''' Incarca o sectiune din fisierul ei din folderul anului: export-SAFT-NUME.csv pentru un tabel
    ''' (tip 6), raport-SAFT-NUME.txt ca RTF pentru o nota (tip 2).
    ''' </summary>
    Private Sub Incarca(conn As NpgsqlConnection, an As String, grup As String, cod As String, nume As String)
        ' First throws when cod is not defined for the group. This lookup sits before the Try, so
        ' such an exception is not caught here.
        Dim def = SectiuniSaft(grup).First(Function(s) s.sectioncode = cod)
        Try
            If def.sectiontype = 2 Then
                Dim text = File.ReadAllText(Path.Combine(an, $"raport-SAFT-{nume}.txt"))
                Dim id = EnsureSection(conn, cod, def.sectionname, def.sectiontype, def.parent, bgWorker)
                ' A note section keeps its text in the row with id 1 of its table, converted to
                ' RTF.
                Using cmd As New NpgsqlCommand($"UPDATE {_schemaDosar}.tbl_{id} SET txt = @t WHERE id = 1", conn)
                    cmd.Parameters.AddWithValue("t", TextToRtf(text))
                    cmd.ExecuteNonQuery()
                End Using
                bgWorker.ReportProgress(0, $"[OK] {def.sectionname} ({cod}): nota actualizata")
            Else
                Dim csv = Path.Combine(an, $"export-SAFT-{nume}.csv")
                ' A failed load is reported only when the user may write to the section or its
                ' parent, so a section skipped for lack of rights produces no error here.
                If Not IncarcaCsvInSectiune(conn, csv, grup, cod, ColoaneSume, bgWorker) AndAlso PoateScrieInDosar(cod, def.parent) Then
                    bgWorker.ReportProgress(0, $"EROARE: sectiunea {cod} nu a fost incarcata complet")
                End If
            End If
        Catch ex As Exception
            bgWorker.ReportProgress(0, $"EROARE la incarcarea {cod}: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Coloanele de sume, numeric in dosar: sumele din ImportaTranzactiiAnomalii si celelalte sume
    ''' scrise de scripturi. Orice alta coloana (cont, numar, cod, CUI, luna) este text.
    ''' </summary>
    Private Shared ReadOnly ColoaneSume As String() = {
        "SUMA", "SUMA_VALUTA", "DIFERENTA_NOTA", "SID", "SIC", "SFD", "SFC", "RULAJ_DEBIT", "RULAJ_CREDIT",
        "SOLD_FINAL_NET_DECLARAT", "SOLD_FINAL_NET_RECALCULAT", "DIFERENTA_SOLD_FINAL", "VALOARE", "VALOARE_CHEIE",
        "BAZA", "TVA", "TVA_AUTOLICHIDAT", "TOTAL_CU_TVA_FACTURAT", "DEBIT", "CREDIT", "TOTAL", "TOTAL_FACTURA",
        "REST", "SOLD", "SOLD_INITIAL", "SOLD_FINAL", "INTRARI", "IESIRI", "INCASARI", "PLATI", "NET", "DIFERENTA",
        "PRAG", "VALOARE_FACTURI", "VALOARE_CONTABILA", "TVA_NEEXIGIBIL"}

    ''' <summary>Numarul de chei distincte (randul TOTAL exclus) cu o valoare diferita de 0 in coloana data.</summary>
    Private Shared Function NumaraNenule(csv As String, coloana As String, cheie As String) As Integer
        ' A missing file counts as zero, which the callers report as [OK].
        If Not File.Exists(csv) Then Return 0
        Dim inregistrari = ReadCsvRecords(csv)
        Dim antet = ParseCsvLine(inregistrari(0)).ToList()
        Dim ic = antet.IndexOf(coloana), ik = antet.IndexOf(cheie)
        ' The TOTAL row is excluded. Val reads the leading number with a dot separator, so "0.00"
        ' counts as zero and "-12.5" does not; several rows for one key count once.
        Return inregistrari.Skip(1).Select(Function(r) ParseCsvLine(r)).
            Where(Function(r) r(0) <> "TOTAL" AndAlso Val(r(ic)) <> 0).Select(Function(r) r(ik)).Distinct().Count()
    End Function

    ''' <summary>
    ''' Etapa 1: atasamentele PDF in CUI_xml, apoi fiecare XML (in ordinea lunilor) in folderul lunii
    ''' lui. Fara suprascriere, o luna extrasa deja se refoloseste.
    ''' </summary>
    Private Sub ExtrageSaft(folder As String, cui As String, suprascriere As Boolean)
        Dim folderXml = Path.Combine(folder, cui & "_xml")
        ' The PDF pass runs first so that XML files extracted from attachments into CUI_xml are
        ' included in the list below.
        Calculeaza("extrage_saft.py", $"pdf ""{folder}"" ""{folderXml}""")
        Dim fisiere = Directory.GetFiles(folder, "*.xml").
            Concat(If(Directory.Exists(folderXml), Directory.GetFiles(folderXml, "*.xml"), New String() {})).
            Select(Function(f) (cale:=f, luna:=GetMonthFromXml(f))).
            OrderBy(Function(f) If(f.luna, "999999")).ThenBy(Function(f) f.cale).ToList()
        Dim deExtras As New List(Of String)
        For Each f In fisiere
            ' A month such as "202303" is reused when 123_date_2023\202303 already exists; files
            ' with no month are always extracted again.
            If Not suprascriere AndAlso f.luna IsNot Nothing AndAlso
               Directory.Exists(Path.Combine(folder, $"{cui}_date_{f.luna.Substring(0, 4)}", f.luna)) Then
                bgWorker.ReportProgress(0, $"  [OK] {Path.GetFileName(f.cale)}: luna {f.luna} este extrasa deja - se refoloseste")
            Else
                deExtras.Add($"""{f.cale}""")
            End If
        Next
        ' All remaining files go to a single script call, each path quoted, and no call is made
        ' when every month was reused.
        If deExtras.Count > 0 Then Calculeaza("extrage_saft.py", $"xml ""{folder}"" ""{cui}"" {String.Join(" ", deExtras)}")
    End Sub

    ''' <summary>Etapa 2: rezultatul extragerii pe fisiere, perioada fiecarei luni si impartirea fisierelor pe mai multe luni.</summary>
    Private Sub VerificaExtragere(folder As String, cui As String)
        Dim jurnal = Path.Combine(folder, $"{cui}_log_extragere.json")
        If File.Exists(jurnal) Then
            For Each intrare In ParseExtractionLogEntries(File.ReadAllText(jurnal))
                ' Any key missing from a log entry reads as an empty string, so the messages below
                ' never fail on an incomplete entry.
                Dim v = Function(k As String) If(intrare.ContainsKey(k), intrare(k), "")
                If v("status") = "OK" Then
                    bgWorker.ReportProgress(0, $"  [OK] {v("fisier_xml")}: {v("nr_tabele_scrise")} din {v("nr_tabele_asteptate")} tabele" &
                                               If(v("tabele_lipsa") <> "", $" (lipsesc: {v("tabele_lipsa")})", ""))
                Else
                    bgWorker.ReportProgress(0, $"  EROARE {v("fisier_xml")}: {v("eroare")}")
                End If
            Next
        End If
        For Each an In FoldereAni(folder, cui)
            ' Only subfolders named with exactly six digits (year then month) count as months, and
            ' they are processed in name order.
            For Each luna In Directory.GetDirectories(an).Where(Function(d) Regex.IsMatch(Path.GetFileName(d), "^\d{6}$")).OrderBy(Function(d) d).ToList()
                Dim lunaDeclarata = GetLunaFromSelectionCriteria(luna)
                ' The last two characters of the folder name are compared with the month declared
                ' in the XML; when no month is declared, "-" is shown.
                If lunaDeclarata <> Path.GetFileName(luna).Substring(4) Then
                    bgWorker.ReportProgress(0, $"  [!] {Path.GetFileName(luna)}: SelectionCriteria indica luna {If(lunaDeclarata, "-")}")
                End If
                Dim luni = GetArgLuniMultiPerioada(luna)
                ' The month arguments are appended right after the quoted path with no separator.
                ' An empty result means the folder needs no splitting, and the script is not
                ' called.
                If luni <> "" Then Calculeaza("extrage_saft.py", $"split ""{luna}""{luni}")
            Next
        Next
    End Sub

End Class
