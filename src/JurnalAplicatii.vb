Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Npgsql

''' <summary>
''' Jurnal de audit pentru actiunile din aplicatie, in tabela comuna cu jurnalul motorului SQL.
'''
''' Fiecare rand pastreaza hash-ul randului precedent ((hash_anterior, hash) in baza de date),
''' formand un lant verificabil. Marcajul de aplicatie (aplicatie='PRIRATIA SAFT') separa randurile
''' aplicatiei de celelalte din aceeasi tabela - ordinea totala vine dintr-o
''' comanda pg_advisory_xact_lock.
''' </summary>
Public NotInheritable Class JurnalAplicatii

    ' --- Configurare / stare (valori implicite sigure pana la configurare) ----------
    Public Shared Property ConnectionString As String
    ''' <summary>
    ''' A new value is generated for each process run, and every row written by that run carries it.
    ''' </summary>
    Public Shared ReadOnly Property Sesiune As String = Guid.NewGuid().ToString("N")
    Public Shared Property Versiune As String = ""
    Public Shared Property Utilizator As String = ""
    Public Shared ReadOnly Property Statie As String = Environment.MachineName
    Public Shared ReadOnly Property UtilizatorWindows As String = Environment.UserName
    Public Shared Property UltimaEroare As String = ""

    ' --- Jurnal unic, comun cu motorul SQL ------------------------------------------
    Public Const APLICATIE As String = "PRIRATIA SAFT"
    Private Const TABEL As String = "public.priratia_jurnal_aplicatii"
    ''' <summary>
    ''' Every writer to the table must take this same key. A writer that does not can interleave
    ''' with others and fork the chain.
    ''' </summary>
    Private Const CHEIE_BLOCARE As Long = 8442715906213L
    ''' <summary>
    ''' Fields are joined in a fixed order by U+001F. Changing the separator or the field order
    ''' invalidates every stored hash.
    ''' </summary>
    Private Shared ReadOnly Separator As String = ChrW(&H1F)

    Private Sub New()
    End Sub

    ''' <summary>Creeaza tabela + index + grant-uri daca lipsesc (idempotent).</summary>
    ''' <param name="conn">Conexiune deschisa la Postgres.</param>
    Public Shared Sub AsiguraTabel(conn As NpgsqlConnection)
        Using cmd = New NpgsqlCommand($"CREATE TABLE IF NOT EXISTS {TABEL} (" &
                                      "id bigserial PRIMARY KEY, moment timestamptz NOT NULL, " &
                                      "aplicatie text NOT NULL, versiune text, sesiune text, utilizator text, statie text, " &
                                      "utilizator_windows text, eveniment text NOT NULL, rezultat text, dosar text, detalii text, " &
                                      "hash_anterior text, hash text NOT NULL)", conn)
            cmd.ExecuteNonQuery()
        End Using
        ' Failures here are ignored so that logging goes on without the index or the grants.
        For Each sql As String In {$"CREATE INDEX IF NOT EXISTS priratia_jurnal_aplicatii_moment_idx ON {TABEL} (moment)",
                         $"GRANT ALL ON TABLE {TABEL} TO priratia_admins",
                         "GRANT ALL ON SEQUENCE public.priratia_jurnal_aplicatii_id_seq TO priratia_admins"}
            Try
                Using cmd = New NpgsqlCommand(sql, conn)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
            End Try
        Next
    End Sub

    ''' <summary>Amprenta momentului (UTC, precizie de microsecunda).</summary>
    Private Shared Function MomentText(m As DateTime) As String
        ' Six fractional digits match the microsecond truncation in Scrie and the precision stored
        ' in Postgres.
        Return m.ToUniversalTime().ToString("yyyy-MM-dd'T'HH:mm:ss.ffffff'Z'",
                                            Globalization.CultureInfo.InvariantCulture)
    End Function

    ' sha256 al randului (hex, litere mici).
    Public Shared Function CalculeazaHash(hashAnterior As String, moment As DateTime, aplicatie As String,
                                          versiune As String, sesiune As String, utilizator As String,
                                          statie As String, utilizatorWindows As String, eveniment As String,
                                          rezultat As String, dosar As String, detalii As String) As String
        ' Nothing becomes "", so a null field and an empty one hash the same. The stored NULLs
        ' that VerificaLant reads back hash the same way.
        Dim continut = String.Join(Separator, If(hashAnterior, ""), MomentText(moment), If(aplicatie, ""), If(versiune, ""), If(sesiune, ""),
                                   If(utilizator, ""), If(statie, ""), If(utilizatorWindows, ""), If(eveniment, ""), If(rezultat, ""), If(dosar, ""), If(detalii, ""))
        Using sha = SHA256.Create()
            ' The result is 64 lowercase hex characters.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(continut))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ''' <summary>
    ''' Scrie un bloc jurnal pentru o actiune, sigur concurent. Daca scrierea
    ''' esueaza, randul este pierdut si eroarea e in UltimaEroare.
    ''' </summary>
    ''' <param name="eveniment">Codul actiunii.</param>
    ''' <param name="rezultat">OK / ERROR / ... (orice valoare, trece in hash).</param>
    ''' <param name="dosar">Unitatea raportata (optional).</param>
    ''' <param name="detalii">Context serializat JSON (optional).</param>
    ''' <param name="utilizatorExplicit">
    ''' Utilizatorul efectiv al actiunii, cand se cunoaste exact - Nothing = Utilizator (proprietatea publica).
    ''' </param>
    Public Shared Function Scrie(eveniment As String, rezultat As String, Optional dosar As String = Nothing,
                                   Optional detalii As Object = Nothing, Optional utilizatorExplicit As String = Nothing) As Boolean
        If String.IsNullOrEmpty(ConnectionString) Then
            UltimaEroare = "fara conexiune la baza de date"
            Return False
        End If
        Try
            ' Camp optional: sir gol daca nu e nimic.
            Dim detaliiJson = If(detalii Is Nothing, "", JsonSerializer.Serialize(detalii))
            ' Only Nothing falls back to Utilizator. An explicit empty string is kept.
            Dim user = If(utilizatorExplicit, Utilizator) ' utilizatorul efectiv (explicit sau curent)
            Using conn = New NpgsqlConnection(ConnectionString)
                conn.Open()
                AsiguraTabel(conn) ' idempotent - creeaza tabela/index daca lipsesc
                ' Serializare GLOBALA: lock + citire ultimul hash + INSERT in aceeasi
                ' tranzactie -> randurile se ancoreaza concurent intr-un lant unic.
                Using tx = conn.BeginTransaction()
                    ' The lock is held until the transaction commits or rolls back, and it blocks
                    ' every other writer that uses the key.
                    Using cmd = New NpgsqlCommand("SELECT pg_advisory_xact_lock(@k)", conn, tx)
                        cmd.Parameters.AddWithValue("k", CHEIE_BLOCARE)
                        cmd.ExecuteNonQuery()
                    End Using
                    Dim hashAnterior = ""
                    ' This takes the latest row of the whole table, from every application, so
                    ' there is a single chain.
                    Using cmd = New NpgsqlCommand($"SELECT hash FROM {TABEL} ORDER BY id DESC LIMIT 1", conn, tx)
                        Dim v = cmd.ExecuteScalar()
                        ' On an empty table the first row gets "" as its previous hash, which is
                        ' what VerificaLant expects.
                        If v IsNot Nothing AndAlso Not IsDBNull(v) Then hashAnterior = CType(v, String)
                    End Using
                    ' Precizie de microsecunda: Postgres stocheaza timestamptz cu 6 zecimale -
                    ' taiem aici la fel, ca hash-ul sa se calculeze pe aceeasi valoare ca la citire.
                    Dim moment = DateTime.UtcNow
                    ' A tick is 100 ns, so dropping the last digit truncates to whole
                    ' microseconds. For example, 1237 ticks becomes 1230.
                    moment = New DateTime(moment.Ticks - moment.Ticks Mod 10, DateTimeKind.Utc)
                    Dim hash = CalculeazaHash(hashAnterior, moment, APLICATIE, Versiune, Sesiune, user,
                                              Statie, UtilizatorWindows, eveniment, rezultat, dosar, detaliiJson)
                    Using cmd = New NpgsqlCommand($"INSERT INTO {TABEL} (moment, aplicatie, versiune, sesiune, utilizator, statie, " &
                                                  "utilizator_windows, eveniment, rezultat, dosar, detalii, hash_anterior, hash) " &
                                                  "VALUES (@m, @a, @v, @s, @u, @st, @uw, @e, @r, @d, @det, @ha, @h)", conn, tx)
                        cmd.Parameters.AddWithValue("m", moment)
                        cmd.Parameters.AddWithValue("a", APLICATIE)
                        ' These fields are stored as "" rather than NULL, matching the
                        ' null-to-empty rule in the hash.
                        cmd.Parameters.AddWithValue("v", If(Versiune, ""))
                        cmd.Parameters.AddWithValue("s", Sesiune)
                        cmd.Parameters.AddWithValue("u", If(user, ""))
                        cmd.Parameters.AddWithValue("st", If(Statie, ""))
                        cmd.Parameters.AddWithValue("uw", If(UtilizatorWindows, ""))
                        cmd.Parameters.AddWithValue("e", eveniment)
                        cmd.Parameters.AddWithValue("r", If(rezultat, ""))
                        cmd.Parameters.AddWithValue("d", If(dosar, ""))
                        cmd.Parameters.AddWithValue("det", detaliiJson)
                        cmd.Parameters.AddWithValue("ha", hashAnterior)
                        cmd.Parameters.AddWithValue("h", hash)
                        cmd.ExecuteNonQuery()
                    End Using
                    ' If anything throws before this point, disposing the transaction rolls it
                    ' back and frees the lock, and the row is lost.
                    tx.Commit()
                End Using
            End Using
            UltimaEroare = ""
            Return True
        Catch ex As Exception
            UltimaEroare = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recalculeaza amprentele intregului jurnal in ordine si verifica lantul.
    ''' Intoarce validitatea, numarul de randuri citite si descrierea primei rupturi.
    ''' </summary>
    Public Shared Function VerificaLant() As (Valid As Boolean, Randuri As Long, EroareLant As String)
        ' Unlike Scrie, this catches nothing, so connection and query errors reach the caller.
        Using conn = New NpgsqlConnection(ConnectionString)
            conn.Open()
            AsiguraTabel(conn) ' idempotent - jurnalul exista inainte de prima scriere
            ' Rows of every application are read in id order, the same order in which Scrie
            ' chained them.
            Using cmd = New NpgsqlCommand("SELECT id, moment, aplicatie, versiune, sesiune, utilizator, statie, utilizator_windows, eveniment, " +
                                          $"rezultat, dosar, detalii, hash_anterior, hash FROM {TABEL} ORDER BY id", conn)
                Using reader = cmd.ExecuteReader()
                    Dim prev = ""
                    Dim n As Long = 0
                    While reader.Read()
                        n += 1
                        ' NULL becomes "", as in CalculeazaHash.
                        Dim col = Function(i As Integer) If(reader.IsDBNull(i), "", reader.GetValue(i).ToString())
                        Dim id = reader.GetInt64(0)
                        ' The first row must have an empty previous hash. A deleted row breaks the
                        ' link of the row after it, and n includes the failing row.
                        If col(12) <> prev Then Return (False, n, $"randul {id}: nu continua randul anterior (randuri sterse sau modificate inaintea lui)")
                        ' The timestamp read back must format to the same microsecond text that
                        ' was hashed when the row was written.
                        If CalculeazaHash(col(12), reader.GetDateTime(1), col(2), col(3), col(4), col(5),
                                          col(6), col(7), col(8), col(9), col(10), col(11)) <> col(13) Then
                            Return (False, n, $"randul {id}: continutul a fost modificat dupa scriere")
                        End If
                        ' The chain continues from the stored hash, which has just been checked.
                        prev = col(13)
                    End While
                    ' An empty table is reported as valid with 0 rows.
                    Return (True, n, "")
                End Using
            End Using
        End Using
    End Function

End Class
