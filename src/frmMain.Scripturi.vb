Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Npgsql

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Amprentele (nume, marime, SHA-256) fisierelor PDF si XML din folderul Saf-T.
    ''' </summary>
    Private Function AmprenteFisiereSaft(folder As String) As List(Of Dictionary(Of String, Object))
        Dim amprente As New List(Of Dictionary(Of String, Object))
        Try
            ' Files are sorted by full path so the list order does not depend on directory
            ' enumeration order.
            For Each fisier As String In Directory.GetFiles(folder).OrderBy(Function(x) x)
                Dim ext As String = Path.GetExtension(fisier).ToLowerInvariant()
                If ext = ".pdf" OrElse ext = ".xml" Then
                    Using fs As FileStream = File.OpenRead(fisier)
                        Using sha As SHA256 = SHA256.Create()
                            ' The size is read before hashing; the hash is 64 lowercase hex
                            ' characters.
                            amprente.Add(New Dictionary(Of String, Object) From {
                                {"nume", Path.GetFileName(fisier)},
                                {"octeti", fs.Length},
                                {"sha256", BitConverter.ToString(sha.ComputeHash(fs)).Replace("-", "").ToLowerInvariant()}
                            })
                        End Using
                    End Using
                End If
            Next
        Catch ex As Exception
            ' On an error the fingerprints gathered so far are returned, not an empty list.
            WriteDebugLog($"Amprente fisiere SAF-T: {ex.Message}")
        End Try
        Return amprente
    End Function

    ''' <summary>
    ''' Numara randurile din tabelele sectiunilor dosarului (balanta, RJ si sectiunile de nivel 6).
    ''' </summary>
    Private Function NumaraRanduriSectiuni() As Dictionary(Of String, Long)
        Dim rezultat As New Dictionary(Of String, Long)
        If _connectionString Is Nothing OrElse _schemaDosar Is Nothing Then
            Return rezultat
        End If
        ' Schema se insereaza in SQL ca identificator: se accepta doar nume simple
        If Not Regex.IsMatch(_schemaDosar, "^[A-Za-z_][A-Za-z0-9_$]*$") Then
            ' A schema name that fails the pattern returns an empty result without opening a
            ' connection.
            Return rezultat
        End If

        Dim coduri As New List(Of String) From {"BAL.AN.CURENT", "BAL.AN.CURENT.EXTRA", "RJ"}
        For Each tip As String In {"H", "J", "N", "O", "I", "K", "RISC", "ANOM"}
            ' Only sections of type 6 are counted, keyed by their code.
            coduri.AddRange(SectiuniSaft(tip).Where(Function(s) s.sectiontype = 6).Select(Function(s) s.sectioncode))
        Next

        Try
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()
                ' Distinct keeps a code listed under several types from being queried more than
                ' once.
                For Each cod As String In coduri.Distinct()
                    Dim idSectiune As Object
                    ' The schema is an identifier and cannot be bound as a parameter, so it is
                    ' interpolated; only the pattern check above keeps it to a simple name. The
                    ' section code is bound as a parameter.
                    Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = @c", conn)
                        cmd.Parameters.AddWithValue("c", cod)
                        idSectiune = cmd.ExecuteScalar()
                    End Using
                    If idSectiune IsNot Nothing AndAlso Not IsDBNull(idSectiune) Then
                        ' to_regclass yields NULL instead of raising for a missing table, so a
                        ' section that has a structure row but no table is skipped rather than
                        ' ending the whole count in the Catch.
                        Using cmdExista As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", conn)
                            cmdExista.Parameters.AddWithValue("t", $"{_schemaDosar}.tbl_{idSectiune}")
                            If Not CBool(cmdExista.ExecuteScalar()) Then Continue For
                        End Using
                        Using cmdCount As New NpgsqlCommand($"SELECT COUNT(*) FROM {_schemaDosar}.tbl_{idSectiune}", conn)
                            ' COUNT(*) returns a bigint, hence the Int64 conversion.
                            rezultat(cod) = Convert.ToInt64(cmdCount.ExecuteScalar())
                        End Using
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any error stops the count; sections already counted stay in the returned dictionary.
            WriteDebugLog($"Numarare randuri sectiuni: {ex.Message}")
        End Try
        Return rezultat
    End Function

    ''' <summary>
    ''' Inregistreaza in jurnal actualizarea aplicatiei, daca versiunea memorata in registry difera de cea curenta.
    ''' </summary>
    Private Sub JurnalizeazaSchimbareVersiune()
        Try
            Dim versiuneAnterioara As String = Nothing
            Using cheie As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\PRIRATIA\PRIRATIA Audit Manager SAFT", False)
                versiuneAnterioara = TryCast(cheie?.GetValue("UltimaVersiune"), String)
            End Using
            ' A missing or empty stored version, as on a first run, logs nothing; only a real
            ' difference is logged.
            If Not String.IsNullOrEmpty(versiuneAnterioara) AndAlso versiuneAnterioara <> JurnalAplicatii.Versiune Then
                JurnalAplicatii.Scrie("ACTUALIZARE_APLICATIE", "OK", Nothing, New Dictionary(Of String, Object) From {
                    {"versiune_anterioara", versiuneAnterioara},
                    {"versiune_noua", JurnalAplicatii.Versiune}
                }, Nothing)
            End If
            ' The registry is read before this write, otherwise the stored and current versions
            ' would always match.
            Using cheie As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\PRIRATIA\PRIRATIA Audit Manager SAFT")
                cheie.SetValue("UltimaVersiune", JurnalAplicatii.Versiune)
            End Using
        Catch ex As Exception
            WriteDebugLog($"Versiune anterioara (jurnal): {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Creeaza buton "Jurnal" dinamic la runtime (pozitionat dupa btnExit).
    ''' </summary>
    Private Sub AdaugaButonJurnal()
        ' Repeated calls add neither a second button nor a second Click handler.
        If _btnJurnal IsNot Nothing Then Return

        _btnJurnal = New Button With {
            .Name = "btnJurnal",
            .Text = "Jurnal",
            .Size = btnExit.Size,
            .Location = New Point(btnExit.Right + 15, btnExit.Top)
        }
        AddHandler _btnJurnal.Click, AddressOf OpenJournal
        ' btnExit must already have a parent, otherwise this line throws.
        btnExit.Parent.Controls.Add(_btnJurnal)
    End Sub

    ''' <summary>
    ''' Extrage scripturile Python din assembly resources in directorul temporar.
    ''' Creeaza mapping name -> path pentru resolver.
    ''' </summary>
    Private Sub ExtractScripts()
        ' Each call uses a new folder with a random 12-character name.
        _tempScriptsDir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N").Substring(0, 12))
        Directory.CreateDirectory(_tempScriptsDir)
        _scriptMap.Clear()
        Dim asm = Reflection.Assembly.GetExecutingAssembly()
        For Each resName In asm.GetManifestResourceNames()
            If resName.EndsWith(".py", StringComparison.OrdinalIgnoreCase) Then
                Dim fileName = resName
                ' Modulele partajate isi pastreaza numele; celelalte primesc un nume unic
                Dim sharedModules As String() = {"raport_html_utils.py", "nomenclator_tva.py",
                    "nomenclator_tva_date.py", "genereaza_jurnal_vanzari.py",
                    "genereaza_jurnal_achizitii.py", "procese_paralele.py",
                    "parteneri_saft.py"}
                ' Shared modules keep their resource name as the file name; every other script
                ' gets a random 8-character name.
                If Not sharedModules.Any(Function(m) m = resName) Then
                    fileName = Guid.NewGuid().ToString("N").Substring(0, 8) + ".py"
                End If
                Dim filePath = Path.Combine(_tempScriptsDir, fileName)
                Using stream = asm.GetManifestResourceStream(resName)
                    ' FileMode.Create overwrites a file that already has the same name.
                    Using fs As New FileStream(filePath, FileMode.Create, FileAccess.Write)
                        stream.CopyTo(fs)
                    End Using
                End Using
                ' The map is keyed by resource name, so FindScript must be given the resource
                ' name, not the file name on disk.
                _scriptMap(resName) = filePath
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sterge directorul temporar cu scripturile extrase.
    ''' </summary>
    Private Sub CleanupScripts()
        Try
            If _tempScriptsDir IsNot Nothing AndAlso Directory.Exists(_tempScriptsDir) Then
                Directory.Delete(_tempScriptsDir, True)
                ' The path is cleared only after a successful delete, so a later call can try
                ' again.
                _tempScriptsDir = Nothing
            End If
        Catch
            ' Silently ignore cleanup errors
        End Try
    End Sub

    ''' <summary>
    ''' Gaseste scriptul Python in directorul temporar.
    ''' </summary>
    Private Function FindScript(scriptName As String) As String
        Dim filePath As String = Nothing
        ' Returns Nothing for an unknown name or for a file removed after extraction.
        If _scriptMap.TryGetValue(scriptName, filePath) AndAlso File.Exists(filePath) Then
            Return filePath
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Extrage luna dintr-un pachet Saf-T 8.0 din fisierul SelectionCriteria.csv.
    ''' </summary>
    Private Function GetLunaFromSelectionCriteria(saftFolder As String) As String
        Try
            Dim csvPath As String = Path.Combine(saftFolder, "SelectionCriteria.csv")
            If Not File.Exists(csvPath) Then
                Return Nothing
            End If

            ' Only the header and the first data row are used.
            Dim lines As String() = File.ReadAllLines(csvPath, System.Text.Encoding.UTF8)
            If lines.Length < 2 Then
                Return Nothing
            End If

            Dim header As String = lines(0)
            ' Strip BOM if present
            If header.Length > 0 AndAlso header(0) = ChrW(&HFEFF) Then
                ' The BOM is stripped so that the first column name can match.
                header = header.Substring(1)
            End If
            ' Fields are split on every comma; quotes are only trimmed from the ends of each
            ' field.
            Dim headers As String() = header.Split(","c)
            Dim values As String() = lines(1).Split(","c)

            ' SelectionStartDate trebuie sa fie format "YYYY-MM"
            Dim idx As Integer = Array.FindIndex(headers, Function(c) c.Trim().Trim(""""c).Equals("SelectionStartDate", StringComparison.OrdinalIgnoreCase))
            If idx >= 0 AndAlso idx < values.Length Then
                Dim parts As String() = values(idx).Trim().Trim(""""c).Split("-"c)
                If parts.Length >= 2 Then
                    ' E.g. "2024-3" gives "03".
                    Return parts(1).PadLeft(2, "0"c)
                End If
            End If

            ' Fallback la PeriodStart (integer)
            Dim idxPeriodStart As Integer = Array.FindIndex(headers, Function(c) c.Trim().Trim(""""c).Equals("PeriodStart", StringComparison.OrdinalIgnoreCase))
            Dim luna As Integer
            ' The fallback accepts only months 1..12.
            If idxPeriodStart >= 0 AndAlso idxPeriodStart < values.Length AndAlso Integer.TryParse(values(idxPeriodStart).Trim().Trim(""""c), luna) AndAlso luna >= 1 AndAlso luna <= 12 Then
                Return luna.ToString().PadLeft(2, "0"c)
            End If

            Return Nothing
        Catch
            ' Any read or parse error gives Nothing, the same as a missing file.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Extrage perioada (luna start, luna end) dintr-un pachet Saf-T 8.0
    ''' din SelectionCriteria.csv. Prioritate: SelectionStartDate/SelectionEndDate
    ''' (format "YYYY-MM"). Fallback: PeriodStart/PeriodEnd (integer).
    ''' Returneaza Nothing daca fisierul lipseste sau datele nu sunt valide.
    ''' </summary>
    Private Function GetPerioadaFromSelectionCriteria(saftFolder As String) As Tuple(Of Integer, Integer)
        Try
            Dim csvPath As String = Path.Combine(saftFolder, "SelectionCriteria.csv")
            If Not File.Exists(csvPath) Then
                Return Nothing
            End If

            Dim lines As String() = File.ReadAllLines(csvPath, System.Text.Encoding.UTF8)
            If lines.Length < 2 Then
                Return Nothing
            End If

            Dim header As String = lines(0)
            If header.Length > 0 AndAlso header(0) = ChrW(&HFEFF) Then
                header = header.Substring(1)
            End If
            Dim headers As String() = header.Split(","c)
            Dim values As String() = lines(1).Split(","c)

            Dim GetVal = Function(colName As String) As String
                             Dim ix As Integer = Array.FindIndex(headers, Function(c) c.Trim().Trim(""""c).Equals(colName, StringComparison.OrdinalIgnoreCase))
                             If ix >= 0 AndAlso ix < values.Length Then
                                 Return values(ix).Trim().Trim(""""c)
                             End If
                             Return Nothing
                         End Function

            ' SelectionStartDate/EndDate format "YYYY-MM"
            Dim startLuna As Integer = -1
            Dim endLuna As Integer = -1

            Dim startDate As String = GetVal("SelectionStartDate")
            If startDate IsNot Nothing Then
                Dim sp As String() = startDate.Split("-"c)
                ' A failed TryParse leaves startLuna at 0, which the check below treats as
                ' missing, so PeriodStart is tried next.
                If sp.Length >= 2 Then Integer.TryParse(sp(1), startLuna)
            End If

            Dim endDate As String = GetVal("SelectionEndDate")
            If endDate IsNot Nothing Then
                Dim ep As String() = endDate.Split("-"c)
                If ep.Length >= 2 Then Integer.TryParse(ep(1), endLuna)
            End If

            ' Fallback PeriodStart/PeriodEnd (integer)
            If startLuna < 1 Then Integer.TryParse(If(GetVal("PeriodStart"), ""), startLuna)
            If endLuna < 1 Then Integer.TryParse(If(GetVal("PeriodEnd"), ""), endLuna)

            ' The start month must be 1..12, otherwise there is no period.
            If startLuna < 1 OrElse startLuna > 12 Then Return Nothing
            ' A missing, reversed or out-of-range end month collapses to a single month, e.g.
            ' start 5, end 3 gives (5, 5).
            If endLuna < startLuna OrElse endLuna > 12 Then endLuna = startLuna

            Return Tuple.Create(startLuna, endLuna)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Daca pachetul Saf-T are pe SelectionCriteria.csv o perioada multi-luna
    ''' (luna de sfarsit dupa luna de start), construieste argumentul --luni
    ''' cu toate lunile perioadei.
    ''' Ex: perioada 03-05 -> --luni "03,04,05"
    ''' </summary>
    Private Function GetArgLuniMultiPerioada(saftFolder As String) As String
        Try
            Dim perioada As Tuple(Of Integer, Integer) = GetPerioadaFromSelectionCriteria(saftFolder)
            ' A single-month period returns an empty string, so no --luni argument is appended.
            If perioada Is Nothing OrElse perioada.Item2 <= perioada.Item1 Then Return ""

            Dim luni As New List(Of String)
            For luna As Integer = perioada.Item1 To perioada.Item2
                luni.Add(luna.ToString().PadLeft(2, "0"c))
            Next
            WriteDebugLog($"[SPLIT] Fisier multi-luna detectat ({Path.GetFileName(saftFolder)}): lunile {String.Join(",", luni)}")
            ' The leading space is there because the result is appended to existing arguments,
            ' e.g. months 3..5 give ' --luni "03,04,05"'.
            Return " --luni """ & String.Join(",", luni) & """"
        Catch
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Citeste o linie de metrici de resurse raportata de un script Python
    ''' (ex. ##RESURSE## procesor_sec=45.2 memorie_max_mb=512.0), cu perechi
    ''' nume=valoare separate prin spatiu. Aduna procesor_sec la timpul de procesor
    ''' si memorie_max_mb (convertit in octeti) la memorie; ignora restul cheilor
    ''' si perechile malformate sau negative.
    ''' </summary>
    Private Shared Sub CitesteResurseCopii(line As String, ByRef procesor As TimeSpan, ByRef memorie As Long)
        Dim inv = Globalization.CultureInfo.InvariantCulture
        ' The caller passes only lines starting with ##RESURSE##; the prefix is cut off before
        ' splitting into pairs.
        For Each tok As String In line.Substring("##RESURSE##".Length).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim kv = tok.Split("="c)
            Dim val As Double
            ' Invariant culture makes "45.2" parse the same on any regional setting.
            If kv.Length <> 2 OrElse Not Double.TryParse(kv(1), Globalization.NumberStyles.Float, inv, val) OrElse val < 0 Then Continue For
            Select Case kv(0)
                Case "procesor_sec"
                    procesor += TimeSpan.FromSeconds(val)
                Case "memorie_max_mb"
                    ' 1048576 bytes per MB, e.g. 512.0 gives 536870912; CLng rounds to the nearest
                    ' whole value. Several lines add up.
                    memorie += CLng(val * 1048576.0)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Ruleaza un script Python si raporteaza output-ul in progress.
    ''' </summary>
    Private Function RunPythonScript(scriptPath As String, arguments As String) As Boolean
        Dim psi As New ProcessStartInfo With {
            .FileName = PythonLocal.Cale(AddressOf WriteDebugLog),
            .Arguments = """" & scriptPath & """ " & arguments,
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .StandardOutputEncoding = System.Text.Encoding.UTF8,
            .StandardErrorEncoding = System.Text.Encoding.UTF8
        }
        ' Forteaza UTF-8 pentru encoding-ul output-ului Python
        psi.EnvironmentVariables("PYTHONIOENCODING") = "utf-8"
        ' Optiunea "Fara Excel" ajunge la scriptul Python ca variabila de mediu
        If _faraExcel Then psi.EnvironmentVariables("EVNOVIA_FARA_EXCEL") = "1"

        Dim scriptName As String = System.IO.Path.GetFileName(scriptPath)
        WriteDebugLog($"[PY] Start: {scriptName}")
        WriteDebugLog($"[PY] Comanda: {psi.FileName} {psi.Arguments}")

        ' Durata rularii se masoara pentru statistica de resurse (DurateProcesare)
        Dim sw As New Stopwatch()
        sw.Start()
        Try
            Using proc As Process = Process.Start(psi)
                ' stderr is read in the background while stdout is read below, so a script that
                ' fills one pipe never waits on the other.
                Dim citireStdErr = proc.StandardError.ReadToEndAsync()
                ' Resursele raportate de script prin liniile ##RESURSE## din stdout
                Dim procesorCopii As TimeSpan = TimeSpan.Zero
                Dim memorieCopii As Long = 0
                While Not proc.StandardOutput.EndOfStream
                    Dim line As String = proc.StandardOutput.ReadLine()
                    If line IsNot Nothing Then
                        ' Resource lines are consumed here and never shown in the progress output.
                        If line.StartsWith("##RESURSE##") Then
                            CitesteResurseCopii(line, procesorCopii, memorieCopii)
                        Else
                            bgWorker.ReportProgress(0, line)
                        End If
                    End If
                End While
                ' stderr is reported only after stdout reaches end of stream.
                Dim stdErr As String = citireStdErr.Result
                If Not String.IsNullOrWhiteSpace(stdErr) Then
                    bgWorker.ReportProgress(0, "")
                    bgWorker.ReportProgress(0, "ERORI Python:")
                    For Each errLine In stdErr.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
                        bgWorker.ReportProgress(0, "  " & errLine)
                    Next
                    WriteDebugLog($"[PY] stderr {scriptName}:{Environment.NewLine}{stdErr}")
                End If
                ' The process must have exited before ExitCode is read below.
                proc.WaitForExit()
                sw.Stop()
                ' Comanda Python poate deschide Microsoft Store in loc sa ruleze scriptul;
                ' in acest caz se afiseaza un mesaj actionabil.
                If PythonLocal.EsteScurtaturaStore(proc.ExitCode, stdErr) Then
                    bgWorker.ReportProgress(0, "")
                    bgWorker.ReportProgress(0, "Python nu a putut fi pornit: pe acest calculator comanda Python deschide Microsoft Store in locul Python-ului instalat de aplicatie. Inchideti si reporniti aplicatia (sau calculatorul, daca tocmai ati instalat sau actualizat aplicatia). Daca problema persista, reinstalati aplicatia sau contactati suportul.")
                End If
                ' Procesorul total = timpul CPU al scriptului plus cel raportat de script;
                ' memoria = varful procesului plus memoria raportata de script.
                Dim procesorPython As TimeSpan = TimeSpan.Zero
                Try
                    ' TotalProcessorTime can throw once the process information is no longer
                    ' available; only the script-reported time is then used.
                    procesorPython = proc.TotalProcessorTime
                Catch
                End Try
                procesorPython += procesorCopii
                Dim memorieTotal As Long = DurateProcesare.MemorieMaxima(proc) + memorieCopii
                bgWorker.Durate?.InregistreazaCalcul(sw.Elapsed, procesorPython, memorieTotal)
                WriteDebugLog($"[PY] Final: {scriptName} | exit code: {proc.ExitCode} | durata: {sw.Elapsed.TotalSeconds:F1}s" &
                    $" | procesor: {procesorPython.TotalSeconds:F1}s | memorie maxima: {memorieTotal / 1048576.0:F0} MB")

                ' Success depends only on exit code 0; text on stderr alone does not make the run
                ' fail.
                Return (proc.ExitCode = 0)
            End Using
        Catch ex As Exception
            sw.Stop()
            ' A failed start is still recorded, with its elapsed time and zero processor time and
            ' memory.
            bgWorker.Durate?.InregistreazaCalcul(sw.Elapsed, TimeSpan.Zero, 0)
            WriteDebugLog($"[PY] EXCEPTIE la rularea {scriptName} (dupa {sw.Elapsed.TotalSeconds:F1}s): {ex}")
            bgWorker.ReportProgress(0, "EROARE la rularea Python: " & ex.Message)
            bgWorker.ReportProgress(0, "Asigurati-va ca Python este instalat si disponibil in PATH.")
            Return False
        End Try
    End Function
End Class
