' Brings a group's predefined command sections into a PostgreSQL dossier schema, using JSON and
' text files embedded in the assembly. Aplica opens one transaction and checks that the SAF-T
' source section has the required columns and that the journal section has the expected structure.
' For each configured section it then creates the structure row and its tbl_<id> table, recreates
' a missing table or row, updates text whose MD5 matches a known earlier version, or leaves the
' section alone. Afterwards it applies text corrections to tests. The nested Context carries the
' connection, schema, result list and callbacks through these steps. Changes are committed only
' when at least one result altered the database; any failure rolls back and replaces the results
' with a single SARIT entry.
Imports System.IO
Imports System.Reflection
Imports System.Text.Json

Public NotInheritable Class ComenziDosarSaft
    ''' <summary>
    ''' Parsed configuration shared by every call in the process; DateComenzi loads it on first use
    ''' and it is kept for the process lifetime.
    ''' </summary>
    Private Shared _date As JsonDocument
    Private Shared ReadOnly _blocare As New Object

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Reads a UTF-8 resource under the "comenzi_dosar/" prefix and strips every carriage return,
    ''' so text compares the same whatever line endings the resource had. Md5Text strips CR the same
    ''' way, which keeps the hashes comparable. A missing resource throws FileNotFoundException,
    ''' which Aplica reports as a generic failure.
    ''' </summary>
    Private Shared Function Resursa(nume As String) As String
        Using f As Stream = Assembly.GetExecutingAssembly.GetManifestResourceStream("comenzi_dosar/" & nume)
            If f Is Nothing Then Throw New FileNotFoundException("Resursa lipsa: comenzi_dosar/" & nume)
            Using r As New StreamReader(f, System.Text.Encoding.UTF8)
                Resursa = r.ReadToEnd.Replace(vbCr, "")
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The JSON is parsed only once, under the lock. Later calls reuse the cached document, and
    ''' RootElement is read after the lock is released.
    ''' </summary>
    Private Shared Function DateComenzi() As JsonElement
        SyncLock _blocare
            If _date Is Nothing Then _date = JsonDocument.Parse(Resursa("comenzi_dosar.json"))
        End SyncLock
        Return _date.RootElement
    End Function

    ''' <summary>
    ''' Null is hashed as an empty string. CR is removed before UTF-8 encoding, and the result is
    ''' lowercase hex without dashes (32 characters). The md5_* values and the keys of
    ''' versiuni_anterioare_* in the JSON must use this same form.
    ''' </summary>
    Public Shared Function Md5Text(t As String) As String
        Return BitConverter.ToString(System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(If(t, "").Replace(vbCr, "")))).Replace("-", "").ToLowerInvariant
    End Function

    ''' <summary>Aduce in dosar comenzile predefinite ale grupului, fie ca sectiunile respective lipsesc
    ''' sau dateaza din versiuni anterioare, la versiunea din acest assembly. Comenzile modificate in
    ''' dosar sunt pastrate. Modificarile se fac intr-o singura tranzactie.
    ''' </summary>
    Public Shared Function Aplica(conn As Npgsql.NpgsqlConnection, schema As String, grup As String, poateScrie As Func(Of String, String, Boolean), mesaj As Action(Of String), debug As Action(Of String)) As List(Of Actiune)
        Dim ctx As Context
        Dim rez As New List(Of Actiune)
        Dim tx As Npgsql.NpgsqlTransaction = Nothing
        Try
            ' An unknown group makes GetProperty throw before the transaction starts; tx is still
            ' Nothing, so the general Catch only records the failure.
            Dim gr = DateComenzi.GetProperty("grupuri").GetProperty(grup)
            tx = conn.BeginTransaction
            ' SET LOCAL lasts only for this transaction. A lock wait longer than 5 seconds raises
            ' SQLSTATE 55P03, which the first Catch handles.
            Exec(conn, "SET LOCAL lock_timeout = '5s'")
            ctx = New Context With {
                .Conn = conn, .Schema = schema, .Rez = rez, .PoateScrie = poateScrie, .Debug = debug
            }
            Dim sursa = gr.GetProperty("sursa_saft").GetString, idSursa = ctx.IdSectiune(sursa)
            ' A missing source section yields an empty dictionary, so every required column counts
            ' as missing and the group is skipped.
            Dim colSursa = If(idSursa.HasValue, ctx.Coloane($"tbl_{idSursa.Value}"), New Dictionary(Of String, String))
            Dim lipsaSaft = gr.GetProperty("coloane_sursa_saft").EnumerateArray.
                Select(Function(x) x.GetString()).Where(Function(c) Not colSursa.ContainsKey(c)).ToList
            If lipsaSaft.Count > 0 Then
                ctx.Adauga(sursa, "SARIT", $"centralizatorul SAF-T nu are toate coloanele folosite de comenzi ({lipsaSaft.Count} lipsa) - comenzile nu au fost create")
                ' Nothing has been written at this point. Exit Try jumps to the reporting code,
                ' which then sees only the SARIT entry.
                tx.Rollback()
                Exit Try
            End If
            Dim jurnal = gr.GetProperty("jurnal").GetString,
                avertJurnal = ctx.VerificaJurnal(jurnal, gr.GetProperty("coloana_partener").GetString)
            Dim comandaPreluare = gr.GetProperty("comanda_preluare").GetString
            For Each sectiune In gr.GetProperty("sectiuni").EnumerateArray
                Dim cod = sectiune.GetProperty("cod").GetString
                If cod = comandaPreluare AndAlso avertJurnal <> "" Then
                    ctx.Adauga(cod, "SARIT", avertJurnal)
                Else
                    ctx.AsiguraSectiune(sectiune)
                End If
            Next
            For Each test In DateComenzi.GetProperty("corectii_teste").EnumerateArray
                ' The match requires the group code followed by a dot, so group "A" matches "A.1"
                ' but not "AB.1".
                If test.GetProperty("cod").GetString.StartsWith(grup & ".") Then ctx.CorecteazaTest(test)
            Next
            ' When nothing changed, the transaction is rolled back. Otherwise the sequence is
            ' synchronised before commit, because new structure rows are inserted with explicit
            ' ids that do not advance it.
            If rez.Any(Function(a) EsteModificare(a.Rezultat)) Then
                ctx.SincronizeazaSecventa()
                tx.Commit()
            Else
                tx.Rollback()
            End If
        Catch ex As Npgsql.PostgresException When ex.SqlState = "55P03"
            ' Partial results are discarded because the rollback undid all of them.
            Rollback(tx) : rez.Clear()
            rez.Add(New Actiune With {
                .Sectiune = grup, .Rezultat = "SARIT", .Detaliu = "o sectiune din dosar este deschisa in PRIRATIA Audit Manager - comenzile nu au fost actualizate (nimic modificat)"})
            If debug IsNot Nothing Then debug.Invoke($"Comenzi dosar {grup}: tabel blocat: {ex}")
        Catch ex As Exception
            Rollback(tx) : rez.Clear()
            rez.Add(New Actiune With {.Sectiune = grup, .Rezultat = "SARIT", .Detaliu = "actualizarea comenzilor a esuat - nimic modificat in dosar"})
            If debug IsNot Nothing Then debug.Invoke($"Comenzi dosar {grup}: {ex}")
        End Try
        ' Reporting also runs after the failure paths. LA_ZI entries with no detail are merged
        ' into one "[OK] la zi" line; every other entry gets its own line with underscores shown
        ' as spaces, e.g. "[LA ZI] X - descrierea ...".
        Dim laZi = rez.Where(Function(a) a.Rezultat = "LA_ZI" AndAlso String.IsNullOrEmpty(a.Detaliu)).ToList
        For Each r In rez.Where(Function(a) Not (a.Rezultat = "LA_ZI" AndAlso String.IsNullOrEmpty(a.Detaliu)))
            If mesaj IsNot Nothing Then mesaj.Invoke($"  [{r.Rezultat.Replace("_", " ")}] {r.Sectiune}{If(String.IsNullOrEmpty(r.Detaliu), "", " - " & r.Detaliu)}")
        Next
        If laZi.Count > 0 AndAlso mesaj IsNot Nothing Then mesaj.Invoke($"  [OK] la zi: {String.Join(", ", laZi.Select(Function(a) a.Sectiune))}")
        Return rez
    End Function

    ''' <summary>Rezultatele care schimba baza de date.</summary>
    Public Shared Function EsteModificare(rezultat As String) As Boolean
        ' LA_ZI, NEATINS, SARIT and ACCES do not count as changes, so a run producing only these
        ' ends in a rollback.
        Return rezultat = "CREAT" OrElse rezultat = "ACTUALIZAT" OrElse rezultat = "CORECTAT" OrElse rezultat = "RECREAT"
    End Function

    ''' <summary>
    ''' Errors from the rollback itself are ignored so that the Catch handlers can still record
    ''' their result.
    ''' </summary>
    Private Shared Sub Rollback(tx As Npgsql.NpgsqlTransaction)
        Try
            If tx IsNot Nothing Then tx.Rollback()
        Catch : End Try
    End Sub

    Private Shared Sub Exec(conn As Npgsql.NpgsqlConnection, sql As String, ParamArray p() As Object)
        Using cmd As New Npgsql.NpgsqlCommand(sql, conn)
            For i As Integer = 0 To p.Length - 1 : cmd.Parameters.AddWithValue($"p{i}", If(p(i), DBNull.Value)) : Next
            cmd.ExecuteNonQuery
        End Using
    End Sub

    ''' <summary>
    ''' Both DBNull and an empty result come back as Nothing, and callers test for Nothing rather
    ''' than DBNull.
    ''' </summary>
    Private Shared Function Scalar(conn As Npgsql.NpgsqlConnection, sql As String, ParamArray p() As Object) As Object
        Using cmd As New Npgsql.NpgsqlCommand(sql, conn)
            For i As Integer = 0 To p.Length - 1 : cmd.Parameters.AddWithValue($"p{i}", If(p(i), DBNull.Value)) : Next
            Dim v = cmd.ExecuteScalar
            Return If(v Is DBNull.Value, Nothing, v)
        End Using
    End Function

    ''' <summary>
    ''' Per-call state shared by the checks and writes of one Aplica run; it exists only for that
    ''' run.
    ''' </summary>
    Private NotInheritable Class Context
        Public Conn As Npgsql.NpgsqlConnection
        Public Schema As String
        Public Rez As List(Of Actiune)
        Public PoateScrie As Func(Of String, String, Boolean)
        Public Debug As Action(Of String)

        Public Sub Adauga(sectiune As String, rezultat As String, detaliu As String)
            Rez.Add(New Actiune With {.Sectiune = sectiune, .Rezultat = rezultat, .Detaliu = detaliu})
        End Sub

        Public Function IdSectiune(cod As String) As Integer?
            ' If a code appears more than once, the lowest id wins; AsiguraSectiune rejects such
            ' duplicates separately.
            Dim v = Scalar(Conn, $"SELECT id FROM {Schema}.structure WHERE sectioncode = @p0 ORDER BY id LIMIT 1", cod)
            Return If(v Is Nothing, CType(Nothing, Integer?), CType(v, Integer))
        End Function

        Public Function TabelExista(tabel As String) As Boolean
            ' Counts ordinary and partitioned tables, views, materialized views and foreign tables
            ' with the exact name in the schema.
            Return CLng(Scalar(Conn, "SELECT COUNT(*) FROM pg_class c JOIN pg_namespace n ON n.oid = c.relnamespace " &
                "WHERE n.nspname = @p0 AND c.relname = @p1 AND c.relkind IN ('r', 'p', 'v', 'm', 'f')", Schema, tabel)) > 0
        End Function

        ''' <summary>
        ''' Maps column names to type names. Passing NULL as the typmod makes format_type drop
        ''' modifiers, so numeric(18,2) is reported as "numeric". System and dropped columns are
        ''' excluded, and a missing table gives an empty dictionary.
        ''' </summary>
        Public Function Coloane(tabel As String) As Dictionary(Of String, String)
            Dim col As New Dictionary(Of String, String)
            Using cmd As New Npgsql.NpgsqlCommand("SELECT a.attname, format_type(a.atttypid, NULL) FROM pg_attribute a " &
                "JOIN pg_class c ON c.oid = a.attrelid JOIN pg_namespace n ON n.oid = c.relnamespace " &
                "WHERE n.nspname = @s AND c.relname = @t AND a.attnum > 0 AND NOT a.attisdropped", Conn)
                cmd.Parameters.AddWithValue("s", Schema)
                cmd.Parameters.AddWithValue("t", tabel)
                Using r = cmd.ExecuteReader
                    Do While r.Read : col(r.GetString(0)) = r.GetString(1) : Loop
                End Using
            End Using
            Return col
        End Function

        ''' <summary>Avertisment daca sectiunea jurnalului lipseste sau nu are coloanele asteptate
        ''' (DATA, NR, coloana de partener, CUI si coloanele numerice, cu tipurile lor); "" daca e in regula.</summary>
        Public Function VerificaJurnal(codJurnal As String, colPartener As String) As String
            ' The checks run in a fixed order (section and table, missing columns, numeric types,
            ' DATA type), and only the first problem found is returned.
            Dim idJ = IdSectiune(codJurnal)
            If Not idJ.HasValue OrElse Not TabelExista($"tbl_{idJ.Value}") Then Return $"dosarul nu are sectiunea {codJurnal}"
            Dim colJurnal = Coloane($"tbl_{idJ.Value}")
            Dim coloaneNumericeJurnal = DateComenzi.GetProperty("coloane_jurnal_numerice").EnumerateArray.Select(Function(x) x.GetString).ToList
            Dim lipsa = {"DATA", "NR", colPartener, "CUI"}.Concat(coloaneNumericeJurnal).Where(Function(c) Not colJurnal.ContainsKey(c)).ToList
            If lipsa.Count > 0 Then
                Return $"{codJurnal} are alta structura in acest dosar (lipsesc: {String.Join(", ", lipsa)})"
            End If
            ' The indexer cannot miss here, because any absent column already caused a return
            ' above.
            Dim nenum = coloaneNumericeJurnal.Where(Function(c) colJurnal(c) <> "numeric").ToList
            If nenum.Count > 0 Then
                Return $"{codJurnal}: coloane care nu sunt numerice: {String.Join(", ", nenum)}"
            End If
            If Not {"timestamp with time zone", "timestamp without time zone", "date", "text"}.Contains(colJurnal("DATA")) Then
                Return $"{codJurnal}: coloana DATA are alt tip ({colJurnal("DATA")})"
            End If
            Return ""
        End Function

        'Urmatorul id liber din structure: peste maximul existent, peste secventa
        'si peste tabelele tbl_ ramase fara sectiune
        Private Function UrmatorulId() As Integer
            ' Example: max id 40 and a sequence whose last_value is 45 with is_called true give
            ' 46; if tbl_46 already exists, the result is 47.
            UrmatorulId = CInt(Scalar(Conn, $"SELECT COALESCE(MAX(id), 0) + 1 FROM {Schema}.structure"))
            Dim seq = Secventa()
            ' When is_called is false, last_value has not been handed out yet, so it is itself the
            ' next free value.
            If seq IsNot Nothing Then UrmatorulId = Math.Max(UrmatorulId, CInt(CLng(Scalar(Conn, $"SELECT last_value + CASE WHEN is_called THEN 1 ELSE 0 END FROM {seq}"))))
            ' Orphan tbl_ tables are kept and their ids skipped, so CreeazaTabel never has to
            ' reject an existing name.
            Do While TabelExista($"tbl_{UrmatorulId}")
                If Debug IsNot Nothing Then Debug.Invoke($"Comenzi dosar: tbl_{UrmatorulId} exista fara sectiune - pastrat, se foloseste id-ul urmator")
                UrmatorulId += 1
            Loop
        End Function

        Private Function Secventa() As String
            ' Reads the default of structure.id and takes the sequence name from nextval('…').
            ' Appending "" turns Nothing into an empty string for the regex, and a column without
            ' a nextval default yields Nothing.
            Dim m = System.Text.RegularExpressions.Regex.Match(CStr(Scalar(Conn, "SELECT column_default FROM information_schema.columns WHERE table_schema = @p0 AND table_name = 'structure' AND column_name = 'id'", Schema)) & "", "nextval\('([^']+)'")
            Return If(m.Success, m.Groups(1).Value, Nothing)
        End Function

        ''' <summary>
        ''' Only moves the sequence forward. Example: last_value 45 and max id 47 lead to setval 47,
        ''' so the next nextval returns 48; a sequence already ahead is left unchanged.
        ''' </summary>
        Public Sub SincronizeazaSecventa()
            Dim seq = Secventa()
            If seq Is Nothing Then Return
            Dim ultim = CLng(Scalar(Conn, $"SELECT last_value FROM {seq}")), maxId = CLng(Scalar(Conn, $"SELECT COALESCE(MAX(id), 0) FROM {Schema}.structure"))
            If ultim < maxId Then
                Scalar(Conn, "SELECT setval(@p0::regclass, @p1)", seq, maxId)
                If Debug IsNot Nothing Then Debug.Invoke($"Comenzi dosar: secventa structure sincronizata {ultim} -> {maxId}")
            End If
        End Sub

        'Drepturile pe tabel (si pe secventa) pentru rolurile aplicatiei; un drept care nu
        'se poate aplica este sarit, fara sa anuleze restul tranzactiei
        Private Sub Drepturi(tbl As String, seq As String)
            Dim cmds As New List(Of String) From {
                $"ALTER TABLE {Schema}.{tbl} OWNER TO priratia",
                $"GRANT ALL ON TABLE {Schema}.{tbl} TO priratia",
                $"GRANT ALL ON TABLE {Schema}.{tbl} TO priratia_admins WITH GRANT OPTION"
            }
            If seq IsNot Nothing Then
                cmds.Add($"GRANT ALL ON SEQUENCE {Schema}.{seq} TO priratia")
                cmds.Add($"GRANT ALL ON SEQUENCE {Schema}.{seq} TO priratia_admins WITH GRANT OPTION")
            End If
            For Each c In cmds
                ' Each command gets its own savepoint, so a failed grant rolls back only that
                ' statement instead of aborting the whole transaction.
                Exec(Conn, "SAVEPOINT sp_drept")
                Try
                    Exec(Conn, c)
                    Exec(Conn, "RELEASE SAVEPOINT sp_drept")
                Catch ex As Npgsql.PostgresException When ex.SqlState <> "55P03"
                    Exec(Conn, "ROLLBACK TO SAVEPOINT sp_drept")
                    If Debug IsNot Nothing Then Debug.Invoke($"Comenzi dosar: drept neaplicat ({c}): {ex.MessageText}")
                End Try
            Next
        End Sub

        Private Sub CreeazaTabel(s As JsonElement, tbl As String)
            ' The exception aborts the whole run, so an existing table is never overwritten.
            If TabelExista(tbl) Then Throw New InvalidOperationException($"{tbl} exista deja - nu se suprascrie")
            ' Type 8 sections get a table whose single row has id 1, holding the command text read
            ' from the resource named by "fisier".
            If s.GetProperty("tip").GetInt32 = 8 Then
                'sectiune de tip comanda: un singur rand cu textul comenzii
                Exec(Conn, $"CREATE TABLE {Schema}.{tbl} (id integer NOT NULL DEFAULT 1, command text, " &
                    $"description text, comments text, CONSTRAINT {tbl}_pkey PRIMARY KEY (id))")
                Drepturi(tbl, Nothing)
                Exec(Conn, $"INSERT INTO {Schema}.{tbl} (id, command, description) VALUES (1, @p0, @p1)", Resursa(s.GetProperty("fisier").GetString), s.GetProperty("descriere").GetString)
            Else
                ' The optional "coloane_foaie" string is inserted verbatim as column definitions,
                ' followed by ", ", before the primary key constraint.
                Dim seq = $"{tbl}_id_seq", cf As String = If(s.TryGetProperty("coloane_foaie", Nothing) AndAlso s.GetProperty("coloane_foaie").ValueKind = JsonValueKind.String, s.GetProperty("coloane_foaie").GetString & ", ", "")
                ' IF NOT EXISTS means a leftover sequence with this name is reused.
                Exec(Conn, $"CREATE SEQUENCE IF NOT EXISTS {Schema}.{seq}")
                Exec(Conn, $"CREATE TABLE {Schema}.{tbl} (id integer NOT NULL DEFAULT nextval('{Schema}.{seq}'::regclass), " &
                    $"""RefName"" integer, specialdata bigint DEFAULT 0, {cf}" &
                    $"CONSTRAINT {tbl}_pkey PRIMARY KEY (id)) WITH (OIDS = FALSE, autovacuum_enabled = TRUE)")
                Drepturi(tbl, seq)
            End If
        End Sub

        ''' <summary>
        ''' The order of decisions is: write permission, duplicate code, existing section (type
        ''' check, then missing table, non-command or command update), missing parent, and finally
        ''' creation of a new section.
        ''' </summary>
        Public Sub AsiguraSectiune(s As JsonElement)
            Dim cod = s.GetProperty("cod").GetString, tip = s.GetProperty("tip").GetInt32,
                parinte = s.GetProperty("parinte").GetString
            ' Permission is checked before anything in the dossier is read.
            If Not PoateScrie(cod, parinte) Then Adauga(cod, "ACCES", "fara drept de scriere - comanda nu a fost creata / actualizata") : Return
            If CLng(Scalar(Conn, $"SELECT COUNT(*) FROM {Schema}.structure WHERE sectioncode = @p0", cod)) > 1 Then
                Adauga(cod, "NEATINS", "sectiunea apare de mai multe ori in dosar; verificati manual") : Return
            End If
            Dim idSect = IdSectiune(cod)
            If idSect.HasValue Then
                Dim tipDosar = Scalar(Conn, $"SELECT sectiontype FROM {Schema}.structure WHERE id = @p0", idSect.Value)
                If tipDosar Is Nothing OrElse CInt(tipDosar) <> tip Then Adauga(cod, "NEATINS", "sectiunea exista in dosar cu alt tip; verificati manual") : Return
                Dim tbl = $"tbl_{idSect.Value}"
                If Not TabelExista(tbl) Then
                    CreeazaTabel(s, tbl)
                    Adauga(cod, "RECREAT", "sectiunea exista, tabelul ei lipsea")
                ElseIf tip <> 8 Then
                    Adauga(cod, "LA_ZI", "")
                Else
                    ActualizeazaComanda(s, cod, tbl)
                End If
                Return
            End If
            Dim idParinte = IdSectiune(parinte)
            If Not idParinte.HasValue Then Adauga(cod, "SARIT", $"dosarul nu are sectiunea {parinte}") : Return
            'flexible, subsections, threshold, samplesize, referencepath
            Dim setari() As Object = {True, True, Nothing, 0, 0}
            Using cmd As New Npgsql.NpgsqlCommand($"SELECT flexible, subsections, threshold, samplesize, referencepath FROM {Schema}.structure " &
                "WHERE sectioncode = @c ORDER BY id LIMIT 1", Conn)
                cmd.Parameters.AddWithValue("c", s.GetProperty("model_setari").GetString)
                Using r = cmd.ExecuteReader
                    If r.Read Then
                        For i As Integer = 0 To 4 : setari(i) = If(r.IsDBNull(i), Nothing, r.GetValue(i)) : Next
                    End If
                End Using
            End Using
            ' The new section is placed after its siblings: siblings with display 1 to 3 give 4.
            Dim disp = CInt(Scalar(Conn, $"SELECT COALESCE(MAX(display), 0) + 1 FROM {Schema}.structure WHERE parent = @p0", idParinte.Value)), idNou = UrmatorulId()
            ' The literal "now()" marks values written as the SQL now() function instead of a
            ' parameter.
            Dim vals As New List(Of KeyValuePair(Of String, Object)) From {
                New KeyValuePair(Of String, Object)("id", idNou), New KeyValuePair(Of String, Object)("sectioncode", cod),
                New KeyValuePair(Of String, Object)("sectionname", s.GetProperty("nume").GetString),
                New KeyValuePair(Of String, Object)("flexible", setari(0)), New KeyValuePair(Of String, Object)("subsections", setari(1)),
                New KeyValuePair(Of String, Object)("threshold", setari(2)), New KeyValuePair(Of String, Object)("samplesize", setari(3)),
                New KeyValuePair(Of String, Object)("sectiontype", tip), New KeyValuePair(Of String, Object)("parent", idParinte.Value),
                New KeyValuePair(Of String, Object)("referencepath", setari(4)),
                New KeyValuePair(Of String, Object)("added", "now()"), New KeyValuePair(Of String, Object)("modified", "now()"),
                New KeyValuePair(Of String, Object)("display", disp),
                New KeyValuePair(Of String, Object)("completedpercentage", 0), New KeyValuePair(Of String, Object)("createdby", "Administrator"),
                New KeyValuePair(Of String, Object)("truemodified", "now()")
            }
            Dim colSect = Coloane("structure")
            ' Only columns that exist in this dossier's structure table are inserted, so a table
            ' lacking, say, truemodified still accepts the row.
            Dim valsPrezente = vals.Where(Function(v) colSect.ContainsKey(v.Key)).ToList
            Using cmd As New Npgsql.NpgsqlCommand($"INSERT INTO {Schema}.structure ({String.Join(", ", valsPrezente.Select(Function(v) v.Key))}) " &
                "VALUES (" & String.Join(", ", valsPrezente.Select(Function(v, i) If(TypeOf v.Value Is String AndAlso CStr(v.Value) = "now()", "now()", $"@v{i}"))) & ")", Conn)
                For i As Integer = 0 To valsPrezente.Count - 1
                    If TypeOf valsPrezente(i).Value Is String AndAlso CStr(valsPrezente(i).Value) = "now()" Then Continue For
                    cmd.Parameters.AddWithValue($"v{i}", If(valsPrezente(i).Value, DBNull.Value))
                Next
                cmd.ExecuteNonQuery()
            End Using
            ' The table is created after the structure row and in the same transaction, so a
            ' failure removes both.
            CreeazaTabel(s, $"tbl_{idNou}")
            Adauga(cod, "CREAT", s.GetProperty("nume").GetString)
        End Sub

        ''' <summary>
        ''' Decides by comparing MD5 hashes of the dossier text against the current hash and the
        ''' known earlier versions from the JSON.
        ''' </summary>
        Private Sub ActualizeazaComanda(s As JsonElement, cod As String, tbl As String)
            Dim text = Resursa(s.GetProperty("fisier").GetString), descriere = s.GetProperty("descriere").GetString
            Dim colCmd = Coloane(tbl)
            ' Both columns must exist, since the updates below write them.
            If Not (colCmd.ContainsKey("command") AndAlso colCmd.ContainsKey("description")) Then
                Adauga(cod, "NEATINS", "tabelul comenzii are alta structura; verificati manual") : Return
            End If
            Dim areId = False, textDosar As String = Nothing, descrDosar As String = Nothing
            Using cmd As New Npgsql.NpgsqlCommand($"SELECT command, description FROM {Schema}.{tbl} WHERE id = 1", Conn)
                Using r = cmd.ExecuteReader
                    If r.Read Then areId = True : textDosar = If(r.IsDBNull(0), Nothing, r.GetString(0)) : descrDosar = If(r.IsDBNull(1), Nothing, r.GetString(1))
                End Using
            End Using
            ' A table without row id 1 gets the current command and description.
            If Not areId Then
                Exec(Conn, $"INSERT INTO {Schema}.{tbl} (id, command, description) VALUES (1, @p0, @p1)", text, descriere)
                Adauga(cod, "RECREAT", "comanda lipsea din sectiune") : Return
            End If
            Dim mdText = Md5Text(textDosar), mdDescr = Md5Text(descrDosar)
            Dim versiuniComanda = s.GetProperty("versiuni_anterioare_comanda"), versiuniDescriere = s.GetProperty("versiuni_anterioare_descriere")
            ' The description may be replaced when it is blank or its hash is a key of
            ' versiuni_anterioare_descriere; any other text counts as a local edit.
            Dim descrInlocuibila = String.IsNullOrWhiteSpace(descrDosar) OrElse versiuniDescriere.TryGetProperty(mdDescr, Nothing)
            Dim descrLaZi = (mdDescr = s.GetProperty("md5_descriere").GetString)
            ' The command is current, so only the description can still need updating.
            If mdText = s.GetProperty("md5_comanda").GetString Then
                If descrLaZi OrElse Not descrInlocuibila Then
                    Adauga(cod, "LA_ZI", If(descrLaZi, "", "descrierea modificata in dosar a fost pastrata"))
                Else
                    Exec(Conn, $"UPDATE {Schema}.{tbl} SET description = @p0 WHERE id = 1", descriere)
                    Adauga(cod, "ACTUALIZAT", "descrierea comenzii adusa la versiunea curenta")
                End If
            ElseIf String.IsNullOrWhiteSpace(textDosar) OrElse versiuniComanda.TryGetProperty(mdText, Nothing) Then
                Dim pastrDescr = Not descrLaZi AndAlso Not descrInlocuibila
                If Debug IsNot Nothing Then
                    Debug.Invoke($"Comenzi dosar: {cod} - text anterior (md5 {mdText}) inlocuit; descriere (md5 {mdDescr}): " &
                        If(descrLaZi, "la zi", If(pastrDescr, "modificata local - pastrata", "inlocuita")))
                End If
                ' The description is written only when it is outdated and not locally edited.
                If descrLaZi OrElse pastrDescr Then
                    Exec(Conn, $"UPDATE {Schema}.{tbl} SET command = @p0 WHERE id = 1", text)
                Else
                    Exec(Conn, $"UPDATE {Schema}.{tbl} SET command = @p0, description = @p1 WHERE id = 1", text, descriere)
                End If
                Adauga(cod, "ACTUALIZAT", "comanda adusa la versiunea curenta" & If(pastrDescr, " (descrierea modificata in dosar a fost pastrata)", ""))
            Else
                ' An unknown hash means the command was edited in the dossier, so it is left
                ' unchanged.
                Adauga(cod, "NEATINS", "comanda a fost modificata in dosar fata de versiunile PRIRATIA - ramane neschimbata; verificati manual")
            End If
        End Sub

        ''' <summary>
        ''' Replaces the single occurrence of "vechi" with "nou" in a section's command text.
        ''' </summary>
        Public Sub CorecteazaTest(c As JsonElement)
            Dim cod = c.GetProperty("cod").GetString, vechi = c.GetProperty("vechi").GetString, nou = c.GetProperty("nou").GetString
            Dim idSect = IdSectiune(cod)
            ' Returns without a result entry when the section or its table is missing.
            If Not idSect.HasValue OrElse Not TabelExista($"tbl_{idSect.Value}") Then Return  'lipseste sectiunea - o creeaza preluarea
            Dim text = CStr(Scalar(Conn, $"SELECT command FROM {Schema}.tbl_{idSect.Value} WHERE id = 1"))
            If text Is Nothing Then Return  'fara comanda - ramane asa
            ' Text that already contains the new fragment counts as corrected.
            If text.Contains(nou) Then Adauga(cod, "LA_ZI", "") : Return
            ' Counts occurrences from the length difference: text of length 100 with a
            ' 10-character "vechi" occurring twice shrinks to 80, and (100-80)\10 = 2, which is
            ' not 1, so the section is NEATINS.
            If (text.Length - text.Replace(vechi, "").Length) \ Math.Max(1, vechi.Length) <> 1 Then
                Adauga(cod, "NEATINS", "testul a fost modificat in dosar fata de sablon; reconcilierea cu balanta se verifica manual") : Return
            End If
            ' Permission is checked only once a correction is actually needed, and the parent is
            ' passed as Nothing.
            If Not PoateScrie(cod, Nothing) Then Adauga(cod, "ACCES", "fara drept de scriere - testul nu a fost corectat") : Return
            If Debug IsNot Nothing Then Debug.Invoke($"Comenzi dosar: {cod} - linia de reconciliere corectata (text anterior md5 {Md5Text(text)})")
            ' Replace changes every occurrence, but the check above guarantees exactly one.
            Exec(Conn, $"UPDATE {Schema}.tbl_{idSect.Value} SET command = @p0 WHERE id = 1", text.Replace(vechi, nou))
            Adauga(cod, "CORECTAT", "reconcilierea cu balanta compara acum cu totalul cu TVA din jurnal")
        End Sub
    End Class

    ''' <summary>
    ''' One result per section. Rezultat is one of CREAT, ACTUALIZAT, CORECTAT, RECREAT, LA_ZI,
    ''' NEATINS, SARIT or ACCES, and Detaliu is empty for a plain LA_ZI.
    ''' </summary>
    Public Structure Actiune
        Public Sectiune As String, Rezultat As String, Detaliu As String
    End Structure
End Class
