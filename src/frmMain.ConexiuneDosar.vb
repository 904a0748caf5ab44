' Connects the form to a PostgreSQL database chosen from config.xml, authenticates the user once,
' and fills the case combo with only the cases that user may write to. ConecteazaLaDB builds a
' connection string from the active network setting; if IncercaConexiune fails with it,
' ConecteazaLaDB retries with each fallback credential against a default database.
' _connectionString ends up holding the string that worked, or Nothing. Selecting a case derives
' its audit_<code> schema, loads the user's rights and reports the schema's tables and balance
' rows. GetThreshold and CheckExistingSaftData read that schema's structure table, where each
' section's rows live in a table named tbl_<id>, so they depend on a prior case selection.
' ReadCsvRecords splits a CSV file into records with quotes left intact, which is the form
' ParseCsvLine expects when it splits one record into fields.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Npgsql

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' === Configuration ===

    Private Sub ConecteazaLaDB()
        AppendLog("")
        AppendLog("==== Conectare la baza de date ====")

        ' With no config file there is nothing to connect with, so the method returns before
        ' touching _connectionString, which keeps its previous value.
        Dim configPath = FindConfigFile()
        If configPath Is Nothing Then
            AppendLog("EROARE: Nu s-a gasit fisierul config.xml")
            Return
        End If

        Dim configHost As String = Nothing
        Dim configPort As String = Nothing
        Dim configDatabase As String = Nothing
        Dim configUser As String = Nothing
        Dim configPassword As String = Nothing

        Try
            Dim doc As New XmlDocument()
            doc.Load(configPath)
            WriteDebugLog($"Config: {configPath}")

            ' Find active network setting
            Dim activeNode As XmlNode = Nothing
            Dim nodes = doc.SelectNodes("//networksetting")
            If nodes IsNot Nothing Then
                ' The scan runs from the last node to the first, so when several networksetting
                ' elements are marked active the last one in the document wins. For example, with
                ' three nodes where the second and third are active, the third is used.
                For i = nodes.Count - 1 To 0 Step -1
                    Dim node = nodes(i)
                    Dim attr = node.Attributes("active")
                    If attr IsNot Nothing AndAlso attr.Value.Equals("true", StringComparison.OrdinalIgnoreCase) Then
                        activeNode = node
                        Exit For
                    End If
                Next
            End If

            If activeNode Is Nothing Then
                AppendLog("EROARE: Nu s-a gasit o conexiune activa in config.xml")
                WriteDebugLog("Nu s-a gasit networksetting cu active='true' (case-insensitive) in config.xml")
                Return
            End If

            ' Missing attributes leave these values as Nothing, which is interpolated as an empty
            ' value in the connection string below. Only the port has a default.
            configHost = activeNode.Attributes("host")?.Value
            configPort = activeNode.Attributes("port")?.Value
            configDatabase = activeNode.Attributes("database")?.Value
            configUser = activeNode.Attributes("username")?.Value
            configPassword = activeNode.Attributes("password")?.Value
            Dim desc = activeNode.Attributes("description")?.Value
            WriteDebugLog($"Conexiune selectata: {desc} ({configHost}:{configPort}/{configDatabase}, user={configUser})")

        Catch ex As Exception
            ' A malformed XML file ends the method here without any fallback attempt, because the
            ' host and port needed by the fallbacks come from this file.
            AppendLog("EROARE la citirea config.xml: " & ex.Message)
            Return
        End Try

        ' The port falls back to 5432, the PostgreSQL default, when the attribute is absent. A 10
        ' second connect timeout keeps each failed attempt, including each fallback below, short.
        _connectionString = $"Host={configHost};Port={If(configPort, "5432")};Database={configDatabase};Username={configUser};Password={configPassword};Timeout=10;CommandTimeout=30"

        ' Test connection - try config.xml settings only
        If IncercaConexiune() Then
            Return
        End If

        ' Config failed - try multiple credential fallbacks with potential default database
        WriteDebugLog("Conexiune cu config.xml esuata, se incearca variantele alternative...")
        ' The fallbacks keep the configured host and port but replace the database with a fixed
        ' default. Each credential pair supplies its Key as the user name and its Value as the
        ' password.
        Dim defaultDb As String = PriratiaAmInstalare.BazaImplicita

        For Each credential In PriratiaAmInstalare.CredentialeRezerva()
            ' The builder is used here, unlike the interpolated string above, so credential values
            ' containing ';' or '=' are escaped correctly. The port attribute must parse as an
            ' integer at this point.
            Dim csb As New NpgsqlConnectionStringBuilder() With {
                .Host = configHost,
                .Port = Integer.Parse(If(configPort, "5432")),
                .Database = defaultDb,
                .Username = credential.Key,
                .Password = credential.Value,
                .Timeout = 10,
                .CommandTimeout = 30
            }
            _connectionString = csb.ConnectionString

            ' The loop stops at the first credential pair that IncercaConexiune accepts, leaving
            ' _connectionString set to that pair's string.
            If IncercaConexiune() Then
                Return
            End If
        Next

        ' Clearing the string makes cmbCodDosar_SelectedIndexChanged and CheckExistingSaftData
        ' return early instead of using a string that failed.
        _connectionString = Nothing
        AppendLog("EROARE: Nu se poate realiza conexiunea la baza de date!")
        WriteDebugLog($"Conexiune esuata pentru: Host={configHost}, Port={If(configPort, "5432")}, Database={configDatabase}, User={configUser}")
    End Sub

    Private Function IncercaConexiune() As Boolean
        Try
            ' The password value is masked before the connection string goes to the debug log.
            WriteDebugLog($"Se incearca conexiunea: {Regex.Replace(_connectionString, "Password=[^;]*", "Password=***")}")

            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()
                AppendLog("[OK] Conexiune la baza de date reusita!")
                WriteDebugLog($"Conectat la: {conn.Host}:{conn.Port}/{conn.Database}")

                ' La prima conexiune reusita: autentificare utilizator
                If _utilizator Is Nothing Then
                    JurnalAplicatii.ConnectionString = _connectionString
                    Dim asmVersion = Assembly.GetExecutingAssembly().GetName().Version
                    JurnalAplicatii.Versiune = $"{asmVersion.Major}.{asmVersion.Minor}.{asmVersion.Build}"

                    Using frmAuth As New frmAutentificare(_connectionString)
                        If frmAuth.ShowDialog(Me) <> DialogResult.OK OrElse frmAuth.Utilizator Is Nothing Then
                            ' Anulare autentificare
                            _autentificareAnulata = True
                            ' Cancelling the login still returns True, so ConecteazaLaDB stops
                            ' trying fallbacks. The case list is not loaded, and the cancellation
                            ' is reported only through _autentificareAnulata.
                            Return True
                        End If
                        _utilizator = frmAuth.Utilizator
                    End Using

                    AppendLog($"[OK] Utilizator autentificat: {_utilizator.NumeAfisat}{If(_utilizator.EsteAdmin, " - administrator", "")}")
                    JurnalAplicatii.Utilizator = _utilizator.Username

                    ' Înregistrează schimbarea de versiune la prima conectare
                    JurnalizeazaSchimbareVersiune()

                    ' Buton Jurnal aplicatii - vizibil doar pentru admin
                    If _utilizator.EsteAdmin Then
                        AdaugaButonJurnal()
                    End If
                    WriteDebugLog($"Autentificat: {_utilizator.Username} (id={_utilizator.Id}, admin={_utilizator.EsteAdmin})")
                End If

                ' Read available schemas
                Using cmd As New NpgsqlCommand("SELECT schema_name FROM information_schema.schemata ORDER BY schema_name", conn)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            ' We just need to check connection works
                        End While
                    End Using
                End Using

                ' Populate case combo - only cases with write access for the authenticated user
                cmbCodDosar.Items.Clear()
                ' All cases are read first into this list, so the reader is closed before the
                ' per-case rights queries reuse the same connection.
                Dim dosareToate As New List(Of DosarItem)

                ' First load all cases
                Using cmd As New NpgsqlCommand("SELECT code, filename FROM public.files ORDER BY code", conn)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            Dim codeValue As String = reader.GetString(0)
                            Dim fileValue As String = If(reader.IsDBNull(1), "", reader.GetString(1))
                            ' Excludem fisierele template (marcate ca model)
                            If Not fileValue.Contains("[DOSAR MODEL]") Then
                                dosareToate.Add(New DosarItem(codeValue, fileValue))
                            End If
                        End While
                    End Using
                End Using

                ' Show only cases with write access
                For Each dosar In dosareToate
                    ' Each case is checked in its own Try, so an error on one case only hides that
                    ' case and does not abort loading the others.
                    Try
                        ' The access level is computed first and then passed to AreScriere
                        ' together with the case code.
                        Dim nivelDosar As NivelAcces = AccesDosare.Nivel(conn, _utilizator, dosar.Code)
                        If AccesDosare.AreScriere(conn, _utilizator, dosar.Code, nivelDosar) Then
                            cmbCodDosar.Items.Add(dosar)
                        End If
                    Catch ex As Exception
                        WriteDebugLog($"Drepturi dosar {dosar.Code}: {ex.Message}")
                    End Try
                Next

                AppendLog($"Dosare disponibile pentru {_utilizator.Username}: {cmbCodDosar.Items.Count} (dosarele fara drept de scriere nu sunt afisate)")

                If cmbCodDosar.Items.Count = 0 Then
                    AppendLog("[ACCES] Nu aveti drept de scriere in niciun dosar de audit. Solicitati drepturi administratorului PRIRATIA Audit Manager.")
                    ' With no writable case there is nothing to process, so the processing button
                    ' is disabled.
                    btnProcesare.Enabled = False
                End If

                conn.Close()
            End Using

            ' Dosar transmis prin argument la lansare (PRIRATIA Audit Manager):
            ' il selectam automat, daca se regaseste in lista de mai sus
            If Not String.IsNullOrWhiteSpace(Program.ArgDosar) Then
                ' The launch argument is trimmed and matched case-insensitively against codes
                ' already filtered for write access, so a case the user cannot write to is never
                ' preselected.
                Dim dosarCerut = cmbCodDosar.Items.OfType(Of DosarItem)().FirstOrDefault(
                    Function(d) d.Code.Equals(Program.ArgDosar.Trim(), StringComparison.OrdinalIgnoreCase))
                If dosarCerut IsNot Nothing Then
                    WriteDebugLog($"Dosar primit la lansare: {dosarCerut.Code}")
                    ' Setting SelectedItem raises SelectedIndexChanged. _connectionString is
                    ' already set at this point, so the case-selection handler runs for the
                    ' preselected case.
                    cmbCodDosar.SelectedItem = dosarCerut
                    _dosarFixat = True
                    ' _dosarFixat is set and the combo disabled so the case received at launch
                    ' cannot be swapped for another one.
                    cmbCodDosar.Enabled = False
                Else
                    AppendLog($"ATENTIE: dosarul {Program.ArgDosar} primit de la PRIRATIA Audit Manager nu exista pe acest server sau nu aveti drept de scriere in el - alegeti dosarul din lista.")
                End If
            End If

            Return True

        Catch ex As Exception
            ' Log General Exception to debug
            WriteDebugLog($"Conexiune esuata: {ex.GetType().Name}: {ex}")
            If ex.InnerException IsNot Nothing Then
                WriteDebugLog($"  Inner: {ex.InnerException.Message}")
            End If

            Return False
        End Try
    End Function

    Private Sub cmbCodDosar_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbCodDosar.SelectedIndexChanged
        ' The handler does nothing until ConecteazaLaDB has found a working connection, because
        ' everything below queries the database.
        If cmbCodDosar.SelectedItem Is Nothing OrElse _connectionString Is Nothing Then Return

        ' Get selected case info
        Dim selectedDosar = CType(cmbCodDosar.SelectedItem, DosarItem)
        _codDosar = selectedDosar.Code
        ' The schema name is the code in lower case, so code "ABC12" gives "audit_abc12". Lower
        ' case matches how PostgreSQL stores unquoted identifiers, which is how the name is used
        ' in the queries below.
        _schemaDosar = "audit_" & selectedDosar.Code.ToLower()

        AppendLog("")
        AppendLog(New String("="c, 50))
        AppendLog($"Dosar selectat: {_codDosar} - {selectedDosar.Filename}")
        AppendLog($"Schema: {_schemaDosar}")

        ' Drepturile pe dosarul selectat
        Try
            _drepturi = New SesiuneDrepturi(_connectionString, _utilizator, _codDosar)
            AppendLog($"Drepturi {_utilizator.Username}: {_drepturi.DescriereNivel}")
        Catch ex As Exception
            ' A rights lookup failure leaves _drepturi as Nothing, and the existing error message
            ' states that processing is then not allowed. AplicaDrepturiModule runs in both
            ' outcomes.
            _drepturi = Nothing
            AppendLog("EROARE: drepturile pe dosar nu au putut fi verificate - procesarea nu este permisa.")
            WriteDebugLog($"Drepturi dosar: {ex}")
        End Try
        AplicaDrepturiModule(True)

        ' Inregistreaza selectia dosarului in jurnal (dupa aplicarea drepturilor
        ' afisate) + lista modulelor la care userul nu are acces
        If _drepturi IsNot Nothing Then
            ' The selection is journaled only when rights were resolved. The entry lists the
            ' labels of sections whose check box appears in _moduleDezactivate.
            JurnalAplicatii.Scrie("DOSAR_SELECTAT", "OK", _codDosar,
                New Dictionary(Of String, Object) From {
                    {"nivel", _drepturi.DescriereNivel},
                    {"module_fara_drept", ModuleSectiuni().
                        Where(Function(m) _moduleDezactivate.Contains(m.casuta)).
                        Select(Function(m) m.eticheta).ToList()}
                }, Nothing)
        End If

        AppendLog("")

        ' Read and log current BAL.AN.CURENT data
        Try
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()

                ' Check schema exists
                Dim schemaExists = False
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.schemata WHERE schema_name = @schema", conn)
                    cmd.Parameters.AddWithValue("schema", _schemaDosar)
                    ' COUNT(*) returns a bigint in PostgreSQL, and CInt converts it.
                    schemaExists = CInt(cmd.ExecuteScalar()) > 0
                End Using

                If Not schemaExists Then
                    AppendLog($"ATENTIE: Schema '{_schemaDosar}' nu exista in baza de date!")
                    ' Returning inside the Using still disposes the connection. The case stays
                    ' selected even though its schema is missing.
                    Return
                End If

                AppendLog($"[OK] Schema '{_schemaDosar}' gasita")

                ' Count tables in schema
                Using cmd As New NpgsqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = @schema", conn)
                    cmd.Parameters.AddWithValue("schema", _schemaDosar)
                    Dim tableCount = CInt(cmd.ExecuteScalar())
                    AppendLog($"Numar tabele in schema: {tableCount}")
                End Using

                ' Look up BAL.AN.CURENT section by sectioncode in structure
                AppendLog("")
                Dim balancesId As Integer = -1
                ' Each section's data lives in a table named tbl_<id>, using the id of its
                ' structure row. For example, id 42 in case ABC12 maps to audit_abc12.tbl_42.
                Using cmdBal As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = 'BAL.AN.CURENT'", conn)
                    Dim result = cmdBal.ExecuteScalar()
                    If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                        balancesId = CInt(result)
                    End If
                End Using

                If balancesId < 0 Then
                    AppendLog("EROARE: Nu s-a gasit sectiunea balanta in dosarul selectat!")
                Else
                    Dim balancesTable As String = $"tbl_{balancesId}"
                    WriteDebugLog($"BAL.AN.CURENT gasit: id={balancesId}, tabel={balancesTable}")

                    ' Count balance rows
                    Using cmd As New NpgsqlCommand($"SELECT COUNT(*) FROM {_schemaDosar}.{balancesTable}", conn)
                        Dim count = CLng(cmd.ExecuteScalar())
                        AppendLog($"Numar randuri in {balancesTable}: {count}")
                    End Using
                End If

                conn.Close()
            End Using

        Catch ex As Exception
            ' Errors here are only logged, and the case selection and rights set above remain in
            ' effect.
            AppendLog("EROARE la citirea schemei: " & ex.Message)
        End Try

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Splits a file into records at line feeds outside quoted text, so a quoted field may span
    ''' lines. For example, the text a,"x&lt;LF&gt;y"&lt;LF&gt;b yields the two records
    ''' a,"x&lt;LF&gt;y" and b. Quotes are kept so ParseCsvLine can still tell quoted commas apart.
    ''' </summary>
    Private Shared Function ReadCsvRecords(filePath As String) As List(Of String)
        Dim records As New List(Of String)
        Dim content = File.ReadAllText(filePath, System.Text.Encoding.UTF8)
        ' Strip BOM if present
        If content.Length > 0 AndAlso content(0) = ChrW(&HFEFF) Then content = content.Substring(1)

        Dim sb As New StringBuilder()
        Dim inQuotes As Boolean = False
        For i = 0 To content.Length - 1
            Dim c = content(i)
            If inQuotes Then
                If c = """"c Then
                    ' An escaped quote ("") is copied as both characters and the second is
                    ' skipped. The quoted state stays on, and ParseCsvLine later collapses the
                    ' pair to one quote.
                    If i + 1 < content.Length AndAlso content(i + 1) = """"c Then
                        sb.Append(""""c)
                        sb.Append(""""c)
                        i += 1
                    Else
                        inQuotes = False
                        sb.Append(c)
                    End If
                Else
                    sb.Append(c)
                End If
            Else
                If c = """"c Then
                    inQuotes = True
                    sb.Append(c)
                ElseIf c = ControlChars.Lf Then
                    Dim record = sb.ToString()
                    ' A CR before the line feed is dropped so Windows line endings give the same
                    ' records as Unix ones. Empty lines are skipped.
                    If record.EndsWith(vbCr) Then record = record.Substring(0, record.Length - 1)
                    If record.Length > 0 Then records.Add(record)
                    sb.Clear()
                Else
                    sb.Append(c)
                End If
            End If
        Next
        ' The last record has no terminating line feed, so it is added here. Trailing CR and LF
        ' characters are trimmed first.
        Dim last = sb.ToString().TrimEnd(ControlChars.Cr, ControlChars.Lf)
        If last.Length > 0 Then records.Add(last)
        Return records
    End Function

    ''' <summary>
    ''' Splits one record on commas outside quotes, removes the enclosing quotes and turns "" into a
    ''' single quote. For example, 1,"a,b","say ""hi""" gives 1, a,b and say "hi". An empty line
    ''' yields one empty field, and a trailing comma adds an empty last field.
    ''' </summary>
    Private Shared Function ParseCsvLine(line As String) As String()
        Dim fields As New List(Of String)
        Dim field As New StringBuilder()
        Dim inQuotes As Boolean = False
        Dim i As Integer = 0
        While i < line.Length
            Dim c = line(i)
            If inQuotes Then
                If c = """"c Then
                    If i + 1 < line.Length AndAlso line(i + 1) = """"c Then
                        field.Append(""""c)
                        i += 1
                    Else
                        inQuotes = False
                    End If
                Else
                    field.Append(c)
                End If
            Else
                If c = """"c Then
                    ' A quote anywhere outside quotes opens quoting without being kept, so ab"c,d"
                    ' parses as the single field abc,d.
                    inQuotes = True
                ElseIf c = ","c Then
                    fields.Add(field.ToString())
                    field.Clear()
                Else
                    field.Append(c)
                End If
            End If
            i += 1
        End While
        fields.Add(field.ToString())
        Return fields.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first positive threshold found on the section or, failing that, on its
    ''' ancestors. A result of 0 means none was found or an error occurred. For example, if section
    ''' 15 has threshold 0 and parent 7, and section 7 has threshold 5000, the second iteration
    ''' returns 5000.
    ''' </summary>
    Private Function GetThreshold(conn As NpgsqlConnection, sectionCode As String) As Decimal
        Try
            ' Resolve sectioncode → id in structure using schema
            Dim sectionId As Integer = -1
            Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = @code", conn)
                cmd.Parameters.AddWithValue("code", sectionCode)
                Dim result = cmd.ExecuteScalar()
                If result IsNot Nothing AndAlso Not DBNull.Value.Equals(result) Then
                    sectionId = CInt(result)
                End If
            End Using

            If sectionId < 0 Then
                WriteDebugLog($"GetThreshold: sectioncode '{sectionCode}' nu exista in structure")
                Return 0
            End If

            ' Walk up parent chain looking for first non-zero threshold
            Const maxDepth As Integer = 20
            Dim depth As Integer = 0

            While depth < maxDepth
                depth += 1
                Dim threshold As Decimal = 0
                Dim parentId As Integer = -1

                Using cmd As New NpgsqlCommand($"SELECT threshold, parent FROM {_schemaDosar}.structure WHERE id = @id", conn)
                    cmd.Parameters.AddWithValue("id", sectionId)
                    Using reader As NpgsqlDataReader = cmd.ExecuteReader()
                        If reader.Read() Then
                            If Not reader.IsDBNull(0) Then threshold = reader.GetDecimal(0)
                            ' A NULL parent becomes -1. A missing row leaves threshold at 0 and
                            ' parent at -1, so the root check below ends the walk.
                            parentId = If(reader.IsDBNull(1), -1, reader.GetInt32(1))
                        End If
                    End Using
                End Using

                ' Only positive thresholds count, so a zero or negative value on a section passes
                ' the search up to its parent.
                If threshold > 0 Then
                    WriteDebugLog($"GetThreshold: gasit prag={threshold} la id={sectionId} (iteratie {depth})")
                    Return threshold
                End If

                ' Parent values of 0 or less are treated as the root of the tree.
                If parentId <= 0 Then
                    WriteDebugLog($"GetThreshold: ajuns la radacina fara prag setat (start: '{sectionCode}')")
                    Return 0
                End If
                sectionId = parentId
            End While

            WriteDebugLog($"GetThreshold: depasit limita de iteratii (start: '{sectionCode}')")
            Return 0
        Catch ex As Exception
            WriteDebugLog($"GetThreshold EROARE: {ex}")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' For each processing group, adds up the row counts of all its section tables and returns only
    ''' groups that hold at least one row. Without a connection string or a selected schema it
    ''' returns an empty list without querying.
    ''' </summary>
    Private Function CheckExistingSaftData() As List(Of SectionDataInfo)
        Dim result As New List(Of SectionDataInfo)
        If _connectionString Is Nothing OrElse _schemaDosar Is Nothing Then Return result

        ' Procs grouped by display name (Vanzari and Achizitii have centralizator + facturi)
        Dim grupuri() As (GroupFlag As String, DisplayName As String, SectionCodes As String()) = {
            ("ProcBalante", "Balanta an curent", {"BAL.AN.CURENT"}),
            ("ProcRJ", "Registru jurnal", {"RJ"}),
            ("ProcClienti", "Solduri clienti", {"H.DT.SAFT.1"}),
            ("ProcFurnizori", "Solduri furnizori", {"J.DT.SAFT.1"}),
            ("ProcVanzari", "Vanzari (centralizator + facturi)", {"N.DT.SAFT.1", "N.DT.SAFT.2"}),
            ("ProcAchizitii", "Achizitii (centralizator + facturi)", {"O.DT.SAFT.1", "O.DT.SAFT.2"}),
            ("ProcPlati", "Plati/Incasari (centralizator + detalii)", {"I.DT.SAFT.1", "I.DT.SAFT.2"}),
            ("ProcTaxe", "Taxe/TVA (situatie + detalii)", {"K.DT.SAFT.1", "K.DT.SAFT.2"})
        }

        Try
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()

                For Each grup In grupuri
                    Dim totalRows As Long = 0
                    For Each sectionCode In grup.SectionCodes
                        ' Resolve sectioncode → table name
                        Dim sectionId As Integer = -1
                        Using cmdId As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = @code", conn)
                            cmdId.Parameters.AddWithValue("code", sectionCode)
                            Dim r = cmdId.ExecuteScalar()
                            If r IsNot Nothing AndAlso Not DBNull.Value.Equals(r) Then
                                sectionId = CInt(r)
                            End If
                        End Using
                        ' A section code missing from structure adds nothing to its group's total.
                        If sectionId < 0 Then Continue For

                        Dim tableName As String = $"tbl_{sectionId}"

                        Try
                            Using cmd As New NpgsqlCommand($"SELECT COUNT(*) FROM {_schemaDosar}.{tableName}", conn)
                                Dim count = cmd.ExecuteScalar()
                                If count IsNot Nothing AndAlso Not DBNull.Value.Equals(count) Then
                                    totalRows += CLng(count)
                                End If
                            End Using
                        Catch
                            ' Table might not exist in this dosar
                        End Try
                    Next

                    ' A group counts as having data when the sum over its sections is positive.
                    ' For example, a sales group with 0 rows in N.DT.SAFT.1 and 120 in N.DT.SAFT.2
                    ' is reported with RowCount 120.
                    If totalRows > 0 Then
                        result.Add(New SectionDataInfo With {
                            .GroupFlag = grup.GroupFlag,
                            .DisplayName = grup.DisplayName,
                            .RowCount = totalRows,
                            .SectionCodes = grup.SectionCodes
                        })
                    End If
                Next
            End Using
        Catch
            ' The caller does not start processing when the check fails.
            Throw
        End Try

        Return result
    End Function

End Class
