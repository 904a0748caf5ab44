' Checks the subscription at startup and starts a processing run from the main form.
' VerificaAbonament asks the server on every call. It takes the effective subscription data from
' the server reply, from a demo record it builds itself, or from the local cache, and rewrites the
' cache. It then turns the state from AbonamentManager.EvalueazaStare into log lines and message
' boxes. btnBrowse_Click fills the folder box. btnProcesare_Click validates the inputs, checks
' write rights per module, asks about existing dossier data and the B.5.1 sheet, writes the start
' event to the application journal, and only then passes a ProcessParams object to the background
' worker.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Npgsql

Partial Public Class frmMain
    Inherits Form

    ' Comenzile SQL efectiv rulate pe tabelele dosarului de audit in sesiune,
    ' in ordine cronologica.

#Region "Verificare abonament"

    ''' <summary>
    ''' Returns the subscription state and shows the user a message for it; any exception is logged
    ''' and reported as NECUNOSCUT, with no message box.
    ''' </summary>
    Private Function VerificaAbonament() As AbonamentManager.StareAbonament
        Try
            Dim cacheDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "PRIRATIA Audit Manager")
            ' CreateDirectory does nothing when the folder already exists, so the cache read and
            ' writes below always have a folder to use.
            Directory.CreateDirectory(cacheDir)

            ' Citire cache local
            Dim cacheLocal = AbonamentManager.CitesteCacheLocal(cacheDir, _numarSerial, _codActivare)

            ' Anti clock-rollback
            If cacheLocal IsNot Nothing AndAlso DateTime.Today < cacheLocal.DataUltimaVerificare Then
                ' Today being earlier than the last recorded check means the clock was moved back.
                ' Dropping the cache stops a server failure from falling back to it, and stops an
                ' earlier demo start from being reused.
                WriteDebugLog("Detectat clock-rollback — se forteaza verificare online")
                cacheLocal = Nothing
            End If

            ' Verificare online
            Dim dateServer = AbonamentManager.VerificaPeServer(_numarSerial, _codActivare)

            ' Determinare date efective si stare
            Dim dateEfective As AbonamentManager.DateAbonament = Nothing
            ' Set exactly once, from EvalueazaStare, after one of the three branches below has
            ' chosen dateEfective.
            Dim stare As AbonamentManager.StareAbonament

            ' Any non-empty server error string, whatever its content, switches to demo mode; a
            ' Nothing reply falls through to the cache branch instead.
            If dateServer IsNot Nothing AndAlso Not String.IsNullOrEmpty(dateServer.EroareServer) Then
                ' Eroare server - fallback cache sau initializare demo
                WriteDebugLog($"Server: eroare {dateServer.EroareServer}")

                Dim dataStartDemo As DateTime = DateTime.Today
                ' Only a cached record of type DEMO with a real expiry date keeps its earlier
                ' start. Any other cache, or none, starts the demo from today.
                If cacheLocal IsNot Nothing AndAlso cacheLocal.TipAbonament = "DEMO" AndAlso cacheLocal.DataExpirare > DateTime.MinValue Then
                    ' Demo deja initializat - pastram perioada existenta
                    dataStartDemo = cacheLocal.DataExpirare
                    WriteDebugLog($"Mod demo existent, DataExpirare={dataStartDemo:yyyy-MM-dd}")
                Else
                    ' Prima detectie demo — initializam perioada de gratie
                    WriteDebugLog("Prima detectie serial negasit — initializare perioada de evaluare 15 zile")
                End If

                ' Start and expiry are both the demo start day, and the 15 grace days do the
                ' counting. For example, a demo started 4 days ago gives an expiry 4 days back,
                ' and the GRATIE branch shows 15 − 4 = 11 days left.
                dateEfective = New AbonamentManager.DateAbonament With {
                    .Activ = False,
                    .DataStart = dataStartDemo,
                    .DataExpirare = dataStartDemo,
                    .ZileGratie = 15,
                    .TipAbonament = "DEMO",
                    .SerialNumber = _numarSerial,
                    .CodActivare = _codActivare,
                    .DataUltimaVerificare = DateTime.Today,
                    .ModulAutorizat = True,
                    .Blocat = False
                }
                ' Cached even on first detection, so the next run finds a DEMO record and keeps
                ' the same start day instead of restarting the period.
                AbonamentManager.ScrieCacheLocal(cacheDir, _numarSerial, _codActivare, dateEfective)
            ElseIf dateServer IsNot Nothing Then
                ' Server OK - actualizare cache
                dateServer.DataUltimaVerificare = DateTime.Today
                ' The serial and activation code are stamped on before caching so the stored
                ' record matches the key that CitesteCacheLocal reads it back with.
                dateServer.SerialNumber = _numarSerial
                dateServer.CodActivare = _codActivare
                AbonamentManager.ScrieCacheLocal(cacheDir, _numarSerial, _codActivare, dateServer)
                dateEfective = dateServer
                ' Salvam tipul licentei pentru watermark
                If Not String.IsNullOrEmpty(dateServer.TipAbonament) Then
                    ' Only a non-empty type from a good server reply changes _tipLicenta; the demo
                    ' and cache branches leave it as it was.
                    _tipLicenta = dateServer.TipAbonament
                End If
                WriteDebugLog("Abonament verificat pe server")
            Else
                ' Server indisponibil - fallback cache
                dateEfective = cacheLocal
                ' dateEfective stays Nothing when there is no cache or it was dropped for clock
                ' rollback, and EvalueazaStare receives that Nothing.
                If dateEfective IsNot Nothing Then
                    WriteDebugLog("Server indisponibil — se foloseste cache-ul local")
                End If
            End If

            ' The branches below read dateEfective directly, so they depend on EvalueazaStare
            ' returning only the states that need no data when dateEfective is Nothing.
            stare = AbonamentManager.EvalueazaStare(dateEfective)

            ' Afisare mesaje si log bazat pe stare
            Select Case stare
                Case AbonamentManager.StareAbonament.BLOCAT
                    WriteDebugLog("Licenta blocata de server")
                    MessageBox.Show("Licenta sau abonament invalid!" & vbCrLf &
                        "Contactati producatorul aplicatiei!", "Licenta blocata",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)

                Case AbonamentManager.StareAbonament.NEAUTORIZAT
                    WriteDebugLog("Modulul SAFT nu este inclus in abonament")
                    MessageBox.Show("Abonamentul dvs. nu include modulul SAFT!" & vbCrLf &
                        "Contactati producatorul aplicatiei pentru activare.",
                        "Modul neautorizat", MessageBoxButtons.OK, MessageBoxIcon.Error)

                Case AbonamentManager.StareAbonament.ACTIV
                    ' The demo type here is the one set on the record, so both a server reply of
                    ' type DEMO and the locally built demo record reach this message.
                    If dateEfective.TipAbonament = "DEMO" Then
                        ' In the ACTIV demo case the count shown is the stored ZileGratie, not a
                        ' difference of dates as in the GRATIE case.
                        Dim zileRamase As Integer = dateEfective.ZileGratie
                        WriteDebugLog($"Mod evaluare activ, {zileRamase} zile")
                        txtLog.AppendText($"Perioada de evaluare: {zileRamase} zile.{Environment.NewLine}")
                        txtLog.AppendText($"Contactati-ne pentru achizitionarea unui abonament sau intrati pe https://abonamente.example/achizitie{Environment.NewLine}")
                        MessageBox.Show($"Perioada de evaluare: {zileRamase} zile.{vbCrLf}" &
                            $"Aplicatia este functionala in aceasta perioada.{vbCrLf}{vbCrLf}" &
                            $"Contactati-ne pentru achizitionarea unui abonament{vbCrLf}" &
                            "sau intrati pe https://abonamente.example/achizitie",
                            "Perioada de evaluare",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        WriteDebugLog("Abonament activ")
                        txtLog.AppendText($"Abonament activ pana la: {dateEfective.DataExpirare:dd.MM.yyyy}{Environment.NewLine}")
                    End If

                Case AbonamentManager.StareAbonament.GRATIE
                    Dim expDate = dateEfective.DataExpirare
                    Dim zileGratie = dateEfective.ZileGratie
                    ' Days left run to the end of grace, not to expiry. With expiry 10 days ago
                    ' and 15 grace days, expiry + 15 is 5 days ahead, so 5 is shown.
                    Dim zileRamase = (expDate.AddDays(zileGratie) - DateTime.Today).Days
                    If dateEfective.TipAbonament = "DEMO" Then
                        WriteDebugLog($"Mod evaluare, {zileRamase} zile ramase")
                        txtLog.AppendText($"Perioada de evaluare: mai aveti {zileRamase} zile.{Environment.NewLine}")
                        txtLog.AppendText($"Contactati-ne pentru achizitionarea unui abonament sau intrati pe https://abonamente.example/achizitie{Environment.NewLine}")
                        MessageBox.Show($"Perioada de evaluare: mai aveti {zileRamase} zile.{vbCrLf}{vbCrLf}" &
                            $"Contactati-ne pentru achizitionarea unui abonament{vbCrLf}" &
                            $"sau intrati pe https://abonamente.example/achizitie",
                            "Perioada de evaluare",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        WriteDebugLog($"Abonament in perioada de gratie, {zileRamase} zile ramase")
                        txtLog.AppendText($"ATENTIE: Abonamentul a expirat! Mai aveti {zileRamase} zile pentru reinnoire.{Environment.NewLine}")
                        txtLog.AppendText($"Contactati-ne pentru reinnoire sau intrati pe https://abonamente.example/achizitie{Environment.NewLine}")
                        MessageBox.Show($"Abonamentul a expirat pe {expDate:dd.MM.yyyy}.{vbCrLf}" &
                            $"Mai aveti {zileRamase} zile pentru reinnoire.{vbCrLf}{vbCrLf}" &
                            $"Contactati-ne pentru reinnoire{vbCrLf}" &
                            $"sau intrati pe https://abonamente.example/achizitie",
                            "Abonament expirat", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If

                ' Both messages only inform the user; any stopping of the application is left to
                ' whoever reads the returned state.
                Case AbonamentManager.StareAbonament.EXPIRAT
                    If dateEfective.TipAbonament = "DEMO" Then
                        WriteDebugLog("Perioada de evaluare expirata, blocare aplicatie")
                        MessageBox.Show("Perioada de evaluare de 15 zile a expirat." & vbCrLf & vbCrLf &
                            "Contactati-ne pentru achizitionarea unui abonament" & vbCrLf &
                            "sau intrati pe https://abonamente.example/achizitie",
                            "Perioada de evaluare expirata", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Else
                        WriteDebugLog("Abonament expirat, blocare aplicatie")
                        MessageBox.Show($"Abonamentul a expirat pe {dateEfective.DataExpirare:dd.MM.yyyy}." & vbCrLf &
                            $"Perioada de gratie de {dateEfective.ZileGratie} zile a fost depasita." & vbCrLf & vbCrLf &
                            "Contactati-ne pentru reinnoire" & vbCrLf &
                            "sau intrati pe https://abonamente.example/achizitie",
                            "Abonament expirat", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If

                ' NEGASIT and NECUNOSCUT show only a fixed text and use no fields of dateEfective.
                Case AbonamentManager.StareAbonament.NEGASIT
                    WriteDebugLog("Abonament negasit pe server (fallback)")
                    MessageBox.Show("Abonament expirat sau inexistent!" & vbCrLf &
                        "Contactati producatorul aplicatiei!", "Abonament negasit",
                        MessageBoxButtons.OK, MessageBoxIcon.Error)

                Case AbonamentManager.StareAbonament.NECUNOSCUT
                    WriteDebugLog("Fara date abonament — necesita conexiune la internet")
                    MessageBox.Show("Nu s-a putut verifica abonamentul." & vbCrLf &
                        "Este necesara o conexiune la internet.",
                        "Verificare abonament", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Select

            ' Besides the log and message boxes, this return value is the only output; no branch
            ' closes the form here.
            Return stare

        Catch ex As Exception
            ' The full exception, stack included, goes only to the debug log.
            WriteDebugLog($"EXCEPTIE in VerificaAbonament: {ex}")
            Return AbonamentManager.StareAbonament.NECUNOSCUT
        End Try
    End Function

#End Region

#Region "Butoane principale"

    ''' <summary>
    ''' Lets the user pick any PDF or XML file and keeps only its folder, since processing works on
    ''' a whole folder.
    ''' </summary>
    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using dlg As New OpenFileDialog()
            dlg.Title = "Selectati un fisier PDF sau XML din folderul dorit"
            dlg.Filter = "PDF si XML (*.pdf;*.xml)|*.pdf;*.xml|PDF (*.pdf)|*.pdf|XML (*.xml)|*.xml|Toate fisierele (*.*)|*.*"
            ' CheckFileExists stops the dialog from returning OK for a typed name that does not
            ' exist, so GetDirectoryName gets a real path.
            dlg.CheckFileExists = True
            dlg.Multiselect = False

            If dlg.ShowDialog() = DialogResult.OK Then
                txtFolder.Text = Path.GetDirectoryName(dlg.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each check below returns early, before any control is disabled, so these returns need no
    ''' ReactivateControls call.
    ''' </summary>
    Private Sub btnProcesare_Click(sender As Object, e As EventArgs) Handles btnProcesare.Click
        ' Validari
        If String.IsNullOrWhiteSpace(txtFolder.Text) Then
            MessageBox.Show("Selectati un folder!", "Atentie",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If String.IsNullOrWhiteSpace(txtCUI.Text) Then
            MessageBox.Show("Introduceti CUI Firma!", "Atentie",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        If Not Directory.Exists(txtFolder.Text) Then
            MessageBox.Show("Folderul selectat nu exista!", "Eroare",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' Verificare dosar si schema selectate
        If _connectionString Is Nothing OrElse _schemaDosar Is Nothing OrElse String.IsNullOrWhiteSpace(_schemaDosar) Then
            MessageBox.Show(
                "Nu s-a selectat un dosar de audit!" & vbCrLf & vbCrLf &
                "Conectati-va la baza de date si selectati un dosar din lista " &
                "inainte de a porni procesarea.",
                "Atentie",
                MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' Utilizatorul trebuie sa fie autentificat
        If _utilizator Is Nothing Then
            MessageBox.Show(
                "Nu sunteti autentificat. Reporniti aplicatia.",
                "Acces", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return
        End If

        ' CONTROL LA PROCESARE:
        ' 1) toate modulele bifate trebuie sa aibe drept de scriere; altfel
        '    procesarea nu porneste si modulele fara drept se dezactiveaza.
        ' 2) daca nu a ramas bifat niciun modul (cu drept), procesarea nu porneste.
        Try
            ' Rights are reloaded on every click for the current user and dossier. If loading
            ' fails, nothing is disabled and the run does not start.
            _drepturi = New SesiuneDrepturi(_connectionString, _utilizator, _codDosar)
        Catch ex As Exception
            WriteDebugLog($"Drepturi la procesare: {ex}")
            MessageBox.Show("Drepturile pe dosar nu au putut fi verificate. Procesarea nu porneste.", "Acces",
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End Try

        Dim moduleFaraDrept As New List(Of String)
        Dim moduleCuDrept As New List(Of String)
        ' Only checked modules are classified. A module counts as writable only if PoateScrie
        ' allows every one of its sections, so a single refused section puts the whole module in
        ' the refused list.
        For Each sectiune In ModuleSectiuni()
            If Not sectiune.casuta.Checked Then Continue For   ' modul nebifat
            If sectiune.sectiuni.All(Function(s) _drepturi.PoateScrie(s.tabel, s.parinte)) Then
                moduleCuDrept.Add(sectiune.eticheta)   ' are drept - ramane bifat
            Else
                moduleFaraDrept.Add(sectiune.eticheta)           ' fara drept de scriere
            End If
        Next

        ' Module bifate fara drept de scriere sau niciun modul bifat =>
        ' procesarea nu porneste.
        If moduleFaraDrept.Count > 0 OrElse moduleCuDrept.Count = 0 Then
            ' Reached when any checked module is refused, or when nothing is checked; the refusal
            ' is journaled with both lists.
            WriteDebugLog($"Procesare refuzata: {_utilizator.Username} -> {_codDosar}, " &
                          $"module fara drept: {String.Join(", ", moduleFaraDrept)}")
            ' Procesarea respinsa se inregistreaza in jurnal
            JurnalAplicatii.Scrie("PROCESARE_REFUZATA", "REFUZAT", _codDosar,
                New Dictionary(Of String, Object) From {
                    {"module_fara_drept", moduleFaraDrept},
                    {"module_bifate", moduleCuDrept}
                }, Nothing)
            ' The audit operations log gets a line only when there are refused modules, not when
            ' nothing was checked.
            If moduleFaraDrept.Count > 0 Then
                ScrieJurnalOperatii(
                    "Import SAF-T refuzat (fara drept de scriere): " &
                    String.Join(", ", moduleFaraDrept))
            End If
            ' The first text is used only when both lists are empty, meaning no module was
            ' checked; otherwise the refused modules are named.
            MessageBox.Show(
                If(moduleCuDrept.Count = 0 AndAlso moduleFaraDrept.Count = 0,
                   "Nu este selectat niciun modul pe care il puteti procesa in acest dosar.",
                   "Nu aveti drept de scriere in dosar pentru: " &
                   String.Join(", ", moduleFaraDrept) & "." & Environment.NewLine &
                   "Modulele respective au fost dezactivate."),
                "Acces", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            AplicaDrepturiModule(True)
            Return
        End If
        ' Joined with ", " and later split on the same separator when the start event's details
        ' are built.
        _moduleProcesate = String.Join(", ", moduleCuDrept)

        ' Dezactivare butoane si controale
        btnProcesare.Enabled = False
        ' From here on, every early return must call ReactivateControls, because the folder, CUI,
        ' dossier and options stay locked for the rest of the run.
        btnBrowse.Enabled = False
        btnExit.Enabled = False
        txtCUI.Enabled = False
        cmbCodDosar.Enabled = False
        chkSuprascriere.Enabled = False
        chkExcel.Enabled = False
        grpEtape.Enabled = False

        ' Pregatire log
        txtLog.Clear()
        prgEtape.Value = 0
        lblEtapa.Text = ""

        ' Fisierul de log al procesarii, in folderul selectat
        Dim marcaTimp = DateTime.Now.ToString("yyyyMMdd_HHmmss")
        ' The timestamp to the second keeps each run's log file separate in the chosen folder.
        _logFilePath = Path.Combine(txtFolder.Text, $"evnovia_log_{marcaTimp}.txt")

        Try
            ' The header records the run's inputs. If the write fails, the user is only warned and
            ' processing goes on with _logFilePath already set.
            File.WriteAllText(_logFilePath,
                "PRIRATIA Audit Manager SAFT - Log procesare" & Environment.NewLine &
                "Data: " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & Environment.NewLine &
                "CUI: " & txtCUI.Text.Trim() & Environment.NewLine &
                "Cod dosar: " & _codDosar & Environment.NewLine &
                "Folder: " & txtFolder.Text & Environment.NewLine &
                "Suprascriere: " & If(chkSuprascriere.Checked, "Da", "Nu") & Environment.NewLine &
                "Fisiere Excel: " & If(chkExcel.Checked, "Da", "Nu") & Environment.NewLine &
                New String("="c, 50) & Environment.NewLine,
                Encoding.UTF8)
        Catch ex As Exception
            MessageBox.Show("Nu s-a putut crea fisierul de log: " & ex.Message,
                "Avertisment", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try

        AppendLog($"Utilizator: {_utilizator.NumeAfisat} ({_drepturi.DescriereNivel}) - module: {_moduleProcesate}")

        ' Construim parametrii
        Dim par As New ProcessParams()
        ' The parameter object is built from the checkboxes as they are now; the skip flags and
        ' the B.5.1 choice are added to it below.
        par.FolderPath = txtFolder.Text
        par.CUI = txtCUI.Text.Trim()
        par.Suprascriere = chkSuprascriere.Checked
        par.ProcBalante = chkBalante.Checked
        par.ProcRJ = chkRJ.Checked
        par.ProcClienti = chkClienti.Checked
        par.ProcVanzari = chkVanzari.Checked
        par.ProcFurnizori = chkFurnizori.Checked
        par.ProcAchizitii = chkAchizitii.Checked
        par.ProcPlati = chkPlati.Checked
        par.ProcTaxe = chkTaxe.Checked
        par.ProcExcel = chkExcel.Checked

        ' Verificam daca exista deja date in dosar pentru modulele selectate
        If _connectionString IsNot Nothing AndAlso _schemaDosar IsNot Nothing Then
            ' Only sections the user may write are offered for confirmation. If the check throws,
            ' processing does not start, so no data is overwritten without asking.
            Try
                ' Any exception here stops the run, so existing data is never overwritten without
                ' the question being asked.
                Dim dateExistente = CheckExistingSaftData()
                ' A group of existing data is offered only if the user may write every section
                ' code in it; the others are not shown and get no skip flag.
                Dim dateExistenteFiltered = dateExistente.Where(Function(d) d.SectionCodes.All(Function(c) PoateScrieInDosar(c))).ToList()
                If dateExistenteFiltered.Count > 0 Then
                    Using dlg As New frmConfirmOverwrite(dateExistenteFiltered)
                        Dim result As DialogResult = dlg.ShowDialog(Me)
                        ' Cancel abandons the whole run; closing with any other result goes on
                        ' with the groups the user chose to skip.
                        If result = DialogResult.Cancel Then
                            ReactivateControls()
                            Return
                        End If
                        ' The group names the dialog returns match the ProcessParams checkbox
                        ' property names; each one sets the matching SkipDb flag, and unknown
                        ' names are ignored.
                        For Each grup In dlg.SkippedGroups
                            Select Case grup
                                Case "ProcBalante"
                                    par.SkipDbBalante = True
                                Case "ProcRJ"
                                    par.SkipDbRJ = True
                                Case "ProcClienti"
                                    par.SkipDbClienti = True
                                Case "ProcFurnizori"
                                    par.SkipDbFurnizori = True
                                Case "ProcVanzari"
                                    par.SkipDbVanzari = True
                                Case "ProcAchizitii"
                                    par.SkipDbAchizitii = True
                                Case "ProcPlati"
                                    par.SkipDbPlati = True
                                Case "ProcTaxe"
                                    par.SkipDbTaxe = True
                            End Select
                        Next
                    End Using
                End If
            Catch ex As Exception
                WriteDebugLog($"Verificare date existente: {ex}")
                MessageBox.Show("Datele existente in dosar nu au putut fi verificate. Procesarea nu porneste.", "Date existente",
                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                ReactivateControls()
                Return
            End Try
        End If

        ' Pre-verificare B.5.1: foaia contine deja valori la indicatori (An curent)?
        ' Each run records only its own decision; a skipped or failed check leaves it empty.
        _decizieB51 = ""
        ' The schema name is spliced into SQL text, so the B.5.1 check runs only when the name
        ' starts with a letter or underscore and holds only letters, digits, underscores or dollar
        ' signs.
        If _connectionString IsNot Nothing AndAlso _schemaDosar IsNot Nothing AndAlso
           Regex.IsMatch(_schemaDosar, "^[\p{L}_][\p{L}\p{N}_$]*$") Then
            Try
                Using connCheck As New NpgsqlConnection(_connectionString)
                    connCheck.Open()
                    ' Numarul de ordine al sectiunii B.5.1 in structura dosarului
                    Dim nrOrdineB51 As Integer = -1
                    ' The structure id of B.5.1 names its data table. If there is no such row or
                    ' it is NULL, the id stays −1 and the check is skipped.
                    Using cmdR As New NpgsqlCommand(
                        $"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = 'B.5.1'",
                        connCheck)
                        Dim qv = cmdR.ExecuteScalar()
                        If qv IsNot Nothing AndAlso Not IsDBNull(qv) Then
                            nrOrdineB51 = Convert.ToInt32(qv)
                        End If
                    End Using
                    ' The overwrite question is asked only if the user may write B.5.1; otherwise
                    ' SuprascrieB51 keeps the default from ProcessParams.
                    If nrOrdineB51 >= 0 AndAlso PoateScrieInDosar("B.5.1", Nothing) Then
                        ' For example, an id of 42 gives the table <schema>.tbl_42.
                        Dim tabNumeCheck As String = $"{_schemaDosar}.tbl_{nrOrdineB51}"
                        Dim indicatoriB51 As New Dictionary(Of Integer, String) From {
                            {10, "Active totale"},
                            {20, "Cifra de afaceri"},
                            {30, "Profit inainte de impozitare"}
                        }
                        Dim liniiCuValori As New List(Of String)
                        ' Liniile 10, 20, 30 care au deja valori la An curent
                        Using cmdL As New NpgsqlCommand(
                            $"SELECT ""Nr"", COALESCE(""An_curent"", 0) FROM {tabNumeCheck} WHERE ""Nr"" IN (10, 20, 30) AND COALESCE(""An_curent"", 0) <> 0 ORDER BY ""Nr""",
                            connCheck)
                            Using rdr As NpgsqlDataReader = cmdL.ExecuteReader()
                                While rdr.Read()
                                    Dim nr As Integer = Convert.ToInt32(rdr.GetValue(0))
                                    Dim val As Double = Convert.ToDouble(rdr.GetValue(1))
                                    ' Numbers outside the three known ones fall back to a plain
                                    ' "linia N" label.
                                    Dim label As String = If(indicatoriB51.ContainsKey(nr), indicatoriB51(nr), $"linia {nr}")
                                    liniiCuValori.Add($"  - linia {nr} ({label}): {val:N2}")
                                End While
                            End Using
                        End Using
                        If liniiCuValori.Count > 0 Then
                            Dim msg As String =
                                "Foaia de lucru B.5.1 (Pragul de semnificatie) contine deja valori " &
                                "la indicatori (An curent):" & Environment.NewLine &
                                Environment.NewLine &
                                String.Join(Environment.NewLine, liniiCuValori) & Environment.NewLine &
                                Environment.NewLine &
                                "Acestea pot fi introduse manual de auditor." & Environment.NewLine &
                                "Doriti sa fie SUPRASCRISE cu valorile calculate din SAF-T?" & Environment.NewLine &
                                Environment.NewLine &
                                "Da  = suprascrie cu valorile din SAF-T" & Environment.NewLine &
                                "Nu  = pastreaza valorile existente (valorile calculate raman disponibile " &
                                "in raportul de materialitate)"
                            ' The default button is No, so pressing Enter keeps the existing
                            ' values.
                            Dim dr As DialogResult = MessageBox.Show(
                                msg, "Foaia B.5.1 - valori existente",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2)
                            par.SuprascrieB51 = (dr = DialogResult.Yes)
                            _decizieB51 = If(par.SuprascrieB51,
                                "valori existente suprascrise (aprobat)",
                                "valori existente pastrate")
                            WriteDebugLog($"B.5.1 pre-check: {liniiCuValori.Count} linii cu valori existente; suprascriere aprobata = {par.SuprascrieB51}")
                        Else
                            ' With no existing values on those lines, the sheet is filled without
                            ' asking.
                            par.SuprascrieB51 = True
                            _decizieB51 = "linii goale - completare automata"
                        End If
                    End If
                End Using
            Catch ex As Exception
                ' A failed check is only logged; the run goes on, and _decizieB51 stays empty, so
                ' the journal records "nu se aplica".
                WriteDebugLog($"B.5.1 pre-check esuat: {ex}")
            End Try
        End If
        ' Erorile din sesiunea de procesare
        _eroriProcesare.Clear()
        ' Comenzile SQL efectiv rulate in sesiunea curenta
        _comenziDosarModificate.Clear()
        ' Cronometrul procesului si numarul de randuri pe sectiuni inainte de procesare
        _momentStartProcesare = DateTime.Now
        ' Taken after every question has been answered and just before the run starts, so the
        ' counts reflect the dossier as it was beforehand.
        _randuriInainte = NumaraRanduriSectiuni()

        ' Datele existente in dosar care NU vor fi suprascrise
        Dim datePastrate As New List(Of String)
        ' Each skip flag set from the overwrite dialog becomes a readable name in the journal
        ' entry.
        If par.SkipDbBalante Then datePastrate.Add("Balante")
        If par.SkipDbRJ Then datePastrate.Add("Registru jurnal")
        If par.SkipDbClienti Then datePastrate.Add("Clienti")
        If par.SkipDbFurnizori Then datePastrate.Add("Furnizori")
        If par.SkipDbVanzari Then datePastrate.Add("Vanzari")
        If par.SkipDbAchizitii Then datePastrate.Add("Cumparari")
        If par.SkipDbPlati Then datePastrate.Add("Plati / incasari")
        If par.SkipDbTaxe Then datePastrate.Add("Taxe (TVA)")

        ' The module list is rebuilt by splitting _moduleProcesate on ", ", and the fingerprints
        ' of the SAF-T files in the folder are stored with the start event.
        Dim detaliiJurnal As New Dictionary(Of String, Object) From {
            {"module", _moduleProcesate.Split({", "}, StringSplitOptions.RemoveEmptyEntries).ToList()},
            {"suprascriere_fisiere", par.Suprascriere},
            {"cui", par.CUI},
            {"folder", par.FolderPath},
            {"fisiere_saft", AmprenteFisiereSaft(par.FolderPath)},
            {"date_existente_pastrate_nesuprascrise", datePastrate},
            {"foaia_B51", If(_decizieB51 = "", "nu se aplica", _decizieB51)}
        }

        ' Daca evenimentul de pornire nu poate fi scris in jurnal, procesarea nu porneste.
        If Not JurnalAplicatii.Scrie("PROCESARE_START", "OK", _codDosar, detaliiJurnal, Nothing) Then
            ' If the start event cannot be journaled, the run is refused, so no processing happens
            ' without its journal record.
            WriteDebugLog(
                $"Jurnal: evenimentul de pornire nu a putut fi scris: {JurnalAplicatii.UltimaEroare}")
            MessageBox.Show(
                "Jurnalul operatiilor nu poate fi scris in baza de date, deci procesarea nu porneste." &
                Environment.NewLine & "Verificati conexiunea la baza de date si incercati din nou.",
                "Jurnal", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ReactivateControls()
            Return
        End If
        ' Jurnal operatii audit: pornire import SAF-T, cu versiunea aplicatiei
        ScrieJurnalOperatii(
            $"Import SAF-T pornit (PRIRATIA SAFT v{JurnalAplicatii.Versiune}); module: {_moduleProcesate}")

        ' The planned stages and the last reported percent are reset for this run; progress is
        ' then tracked on a 0–100 scale.
        _etapePlanificate = EtapePlanificate(par)
        _ultimProcent = 0
        ' The bar is reset after the planned stages are computed, so it starts empty for the new
        ' run.
        prgEtape.Maximum = 100
        prgEtape.Value = 0

        ' Pornire procesare asincrona
        bgWorker.RunWorkerAsync(par)
    End Sub

#End Region

End Class
