' Authenticates a user against the users and groups tables of the public schema and works out what
' that user may do on a case file (dosar), whose data lives in its own audit_<code> schema.
' Autentifica yields a UtilizatorPriratia. Nivel turns that user plus a case code into an access
' level: admin, manager, assigned user or none. AreScriere checks write rights from that level.
' SesiuneDrepturi calls Nivel once in its constructor, then answers per-section write questions by
' walking the structure table toward the root until a privileges row is found, caching each
' answer. Every schema name placed into SQL text comes through SchemaDosar.
Imports System.Security.Cryptography
Imports System.Text
Imports Npgsql

''' <summary>
''' Model unic de autentificare PRIRATIA + verificare drepturi pe dosar.
'''
''' Cont PRIRATIA:   schema public, tabelele users / groups, parola MD5(hex minuscule).
''' Dosar:        schema audit_&lt;cod&gt;;
'''            drept = manager (files.manager) sau privilegiu care permite scrierea.
''' Administrator PRIRATIA (grup "admin") poate tot.
''' </summary>
Public NotInheritable Class AccesDosare

    ''' <summary>
    ''' Anchored pattern: the whole name must be "audit_" followed by at least one lowercase letter,
    ''' digit or underscore, so codes with spaces, dots, quotes or other characters are rejected.
    ''' </summary>
    Private Shared ReadOnly ReSchema As New System.Text.RegularExpressions.Regex("^audit_[a-z0-9_]+$")

    Private Sub New()
    End Sub

    ''' <summary>Numele schemei unui dosar: audit_&lt;cod_minuscule&gt;.</summary>
    Public Shared Function SchemaDosar(codDosar As String) As String
        ' A null or blank code leaves just "audit_", which fails the pattern because it needs at
        ' least one more character; trimming and lowercasing first turns " AB1 " into "audit_ab1".
        Dim schema = "audit_" & (If(codDosar, "")).Trim().ToLowerInvariant()
        ' Throwing means callers stop before any SQL built from this schema name runs.
        If Not ReSchema.IsMatch(schema) Then Throw New ArgumentException("Cod de dosar invalid")
        Return schema
    End Function

    ' ---------------------------------------------------------------------
    '  Autentificare
    ' ---------------------------------------------------------------------

    Private Shared Function Md5Hex(text As String) As String
        ' Hashes the UTF-8 bytes and writes each of the 16 bytes as two lowercase hex digits,
        ' giving the 32-character form that is compared with the stored value.
        Using algoritm = MD5.Create()
            Dim h = algoritm.ComputeHash(Encoding.UTF8.GetBytes(text))
            Return String.Concat(h.Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    ''' <summary>
    ''' Verifica numele de utilizator PRIRATIA / parola MD5 si, daca reusesc,
    ''' intoarce utilizatorul. Apelul citeste tabelele users / groups.
    ''' </summary>
    Public Shared Function Autentifica(connectionString As String,
                                username As String,
                                parola As String,
                                ByRef utilizator As UtilizatorPriratia) As RezultatAutentificare
        ' Cleared first, so every result other than Ok leaves the ByRef output as Nothing.
        utilizator = Nothing
        Using conn As New NpgsqlConnection(connectionString)
            conn.Open()
            Using cmd As New NpgsqlCommand("SELECT u.id, u.username, COALESCE(u.fullname, ''), COALESCE(u.password, ''), COALESCE(g.txt, '') FROM public.users u LEFT JOIN public.groups g ON g.id = u.usergroup WHERE u.username = @u", conn)
                ' The username is trimmed before the lookup; matching itself uses the database's
                ' equality on u.username.
                cmd.Parameters.AddWithValue("u", (If(username, "").Trim()))
                Using r = cmd.ExecuteReader()
                    ' An unknown username returns Gresit, the same result as a wrong password, so
                    ' the result does not distinguish the two cases.
                    If Not r.Read() Then Return RezultatAutentificare.Gresit
                    Dim pwd = r.GetString(3).Trim()
                    ' A blank stored password gets its own result, FaraParola, before any hash
                    ' comparison.
                    If pwd.Length = 0 Then Return RezultatAutentificare.FaraParola
                    ' Both sides are compared as ASCII bytes of hex text; the stored value is
                    ' lowercased so uppercase hex in the table still matches the lowercase digest.
                    If Not AbonamentCrypto.FixedTimeEquals(Encoding.ASCII.GetBytes(Md5Hex(If(parola, ""))), Encoding.ASCII.GetBytes(pwd.ToLowerInvariant())) Then
                        Return RezultatAutentificare.Gresit
                    End If
                    ' Admin status comes from the group text, trimmed and compared
                    ' case-insensitively with "admin"; a user without a group gets "" through the
                    ' LEFT JOIN's COALESCE and is not admin.
                    utilizator = New UtilizatorPriratia With {
                            .Id = Convert.ToInt32(r.GetValue(0)),
                            .Username = r.GetString(1),
                            .NumeComplet = r.GetString(2),
                            .EsteAdmin = r.GetString(4).Trim().Equals("admin", StringComparison.OrdinalIgnoreCase)
                            }
                    Return RezultatAutentificare.Ok
                End Using
            End Using
        End Using
    End Function

    ' ---------------------------------------------------------------------
    '  Nivel de acces pentru un dosar
    ' ---------------------------------------------------------------------

    Private Shared Function ArePrivileges(conn As NpgsqlConnection, schema As String) As Boolean
        ' to_regclass returns NULL instead of raising when the relation is absent, so a case
        ' schema without a privileges table yields False rather than an error.
        Using cmd As New NpgsqlCommand("SELECT to_regclass(@t) IS NOT NULL", conn)
            cmd.Parameters.AddWithValue("t", schema & ".privileges")
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>
    ''' Determina nivelul maxim de acces al unui utilizator pe un dosar.
    ''' </summary>
    Public Shared Function Nivel(conn As NpgsqlConnection, u As UtilizatorPriratia, codDosar As String) As NivelAcces
        If u Is Nothing Then Return NivelAcces.Niciunul
        ' Admin returns before any query and before SchemaDosar, so an admin gets Admin even for a
        ' code with no files row.
        If u.EsteAdmin Then Return NivelAcces.Admin
        ' manager al dosarului?
        Using cmd As New NpgsqlCommand("SELECT manager FROM public.files WHERE lower(code) = lower(@c)", conn)
            ' Matched case-insensitively on both sides, in line with SchemaDosar lowercasing the
            ' code.
            cmd.Parameters.AddWithValue("c", codDosar)
            Dim mgr = cmd.ExecuteScalar()
            ' A missing files row (Nothing) or a NULL manager falls through to the per-schema
            ' check instead of granting anything.
            If mgr IsNot Nothing AndAlso Not IsDBNull(mgr) AndAlso Convert.ToInt32(mgr) = u.Id Then Return NivelAcces.Manager
        End Using
        ' utilizator pus pe dosar in schema dosarului?
        Dim schema = SchemaDosar(codDosar)
        ' Without a privileges table only admins and the manager have access.
        If Not ArePrivileges(conn, schema) Then Return NivelAcces.Niciunul
        Using cmd As New NpgsqlCommand($"SELECT COUNT(*) FROM {schema}.privileges WHERE userid = @id", conn)
            cmd.Parameters.AddWithValue("id", u.Id)
            ' Any privileges row for the user, whatever its section or "full" flag, gives
            ' Utilizator, so read-only rows count as access too.
            Return If(Convert.ToInt64(cmd.ExecuteScalar()) > 0, NivelAcces.Utilizator, NivelAcces.Niciunul)
        End Using
    End Function

    ''' <summary>
    ''' Indica daca utilizatorul poate modifica datele dosarului (managerul
    ''' sau un utilizator cu drept de scriere pe cel putin o sectiune).
    ''' </summary>
    Public Shared Function AreScriere(conn As NpgsqlConnection, u As UtilizatorPriratia, codDosar As String, nivelDosar As NivelAcces) As Boolean
        ' Any level numerically at or above Manager writes without a query.
        If nivelDosar >= NivelAcces.Manager Then Return True
        ' Returning before SchemaDosar means an invalid code can only throw here for the remaining
        ' levels.
        If nivelDosar = NivelAcces.Niciunul Then Return False
        ' utilizator pus pe dosar: verifica daca are drept de scriere macar pe o sectiune
        Dim schema = SchemaDosar(codDosar)
        ' bool_or is true if at least one of the user's rows has "full" = true; with no rows it
        ' yields NULL, which COALESCE turns into false. "full" is quoted because FULL is a
        ' reserved word in PostgreSQL.
        Using cmd As New NpgsqlCommand($"SELECT COALESCE(bool_or(""full""), false) FROM {schema}.privileges WHERE userid = @id", conn)
            cmd.Parameters.AddWithValue("id", u.Id)
            Return CBool(cmd.ExecuteScalar())
        End Using
    End Function

End Class

''' <summary>
''' Clasa de lucru comuna pentru drepturile utilizatorului curent asupra
''' unui dosar (citeste tabelele privileges / structure din schema audit_&lt;cod&gt;).
''' </summary>
Public Class SesiuneDrepturi

    Public ReadOnly Property Utilizator As UtilizatorPriratia
    Public ReadOnly Property CodDosar As String
    ''' <summary>
    ''' Computed once in the constructor and never refreshed for the life of this object.
    ''' </summary>
    Public ReadOnly Property Nivel As NivelAcces

    Private ReadOnly _connectionString As String
    Private ReadOnly _schema As String
    ''' <summary>
    ''' Memo of PoateScrie answers keyed by "section|parent", compared case-insensitively, so keys
    ''' differing only in case share one answer.
    ''' </summary>
    Private ReadOnly _cache As New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Section id to "full" flag from the user's privileges rows; Nothing until IncarcaRanduri
    ''' first runs.
    ''' </summary>
    Private _randuri As Dictionary(Of Integer, Boolean)
    ''' <summary>
    ''' "full" flag of the user's row with a NULL sectionid, used as the default when no section on
    ''' the path has a row; stays Nothing without such a row.
    ''' </summary>
    Private _randRadacina As Boolean?

    ''' <summary>
    ''' Gets a code only when a refusal is first computed, so answers served from the cache are not
    ''' added again.
    ''' </summary>
    Public ReadOnly Property Refuzuri As New List(Of String)

    Public Sub New(connectionString As String, u As UtilizatorPriratia, codulDosarului As String)
        _connectionString = connectionString
        Utilizator = u
        CodDosar = codulDosarului
        ' Validated here, so an invalid case code makes the constructor throw.
        _schema = AccesDosare.SchemaDosar(codulDosarului)
        Using conn As New NpgsqlConnection(connectionString)
            conn.Open()
            Nivel = AccesDosare.Nivel(conn, u, codulDosarului)
        End Using
    End Sub

    ''' <summary>Adevarat daca utilizatorul poate scrie pe toate sectiunile.</summary>
    Public ReadOnly Property ScriereTotala As Boolean
        Get
            ' Admin and manager write everywhere without consulting privileges.
            Return Nivel >= NivelAcces.Manager
        End Get
    End Property

    ''' <summary>Descriere text a nivelului de acces.</summary>
    Public ReadOnly Property DescriereNivel As String
        Get
            Select Case Nivel
                Case NivelAcces.Admin : Return "administrator"
                Case NivelAcces.Manager : Return "manager al dosarului"
                Case NivelAcces.Utilizator : Return "utilizator cu drepturi pe sectiuni"
                Case Else : Return "fara acces"
            End Select
        End Get
    End Property

    Private Sub IncarcaRanduri(conn As NpgsqlConnection)
        ' Loaded once per session; later PoateScrie calls reuse both maps.
        If _randuri IsNot Nothing Then Return
        _randuri = New Dictionary(Of Integer, Boolean)
        ' Rows are read in id order and later rows overwrite earlier ones, so for duplicate rows
        ' on one section, or several NULL-section rows, the one read last decides.
        Using cmd As New NpgsqlCommand($"SELECT sectionid, COALESCE(""full"", false) FROM {_schema}.privileges WHERE userid = @id ORDER BY id", conn)
            cmd.Parameters.AddWithValue("id", Utilizator.Id)
            Using r = cmd.ExecuteReader()
                While r.Read()
                    If r.IsDBNull(0) Then
                        _randRadacina = r.GetBoolean(1)
                    Else
                        _randuri(Convert.ToInt32(r.GetValue(0))) = r.GetBoolean(1)
                    End If
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing when the code is absent from structure or its id is NULL.
    ''' </summary>
    Private Function IdSectiune(conn As NpgsqlConnection, cod As String) As Integer?
        Using cmd As New NpgsqlCommand(Nothing, conn)
            cmd.CommandText = $"SELECT id FROM {_schema}.structure WHERE sectioncode = @c"
            cmd.Parameters.AddWithValue("c", cod)
            Dim v = cmd.ExecuteScalar()
            If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
            Return Convert.ToInt32(v)
        End Using
    End Function

    ''' <summary>Verifica daca utilizatorul are drept de scriere pe sectiunea data.</summary>
    Public Function PoateScrie(codSectiune As String, Optional codParinte As String = Nothing) As Boolean
        If ScriereTotala Then Return True
        If Nivel = NivelAcces.Niciunul Then Return False

        ' With no parent the key ends in "|", e.g. "3.2|", because Nothing interpolates as empty.
        Dim cheie = $"{codSectiune}|{codParinte}"
        Dim dejaCalculat As Boolean
        If _cache.TryGetValue(cheie, dejaCalculat) Then Return dejaCalculat

        Using conn As New NpgsqlConnection(_connectionString)
            conn.Open()
            IncarcaRanduri(conn)

            Dim start = IdSectiune(conn, codSectiune)
            ' The parent is tried only when the section code itself is not found.
            If start Is Nothing AndAlso Not String.IsNullOrEmpty(codParinte) Then start = IdSectiune(conn, codParinte)

            ' cauta codul cel mai lung care exista in structura si urca spre radacina
            Dim candidat As String = If(start IsNot Nothing, Nothing, If(String.IsNullOrEmpty(codParinte), codSectiune, codParinte))
            ' Example: "3.2.7" with no parent and not in structure is tried as "3.2", then "3",
            ' stopping at the first code found; when a parent was given, trimming starts from the
            ' parent's code.
            While start Is Nothing AndAlso candidat IsNot Nothing AndAlso candidat.Contains(".")
                candidat = candidat.Substring(0, candidat.LastIndexOf("."c))
                start = IdSectiune(conn, candidat)
            End While

            Dim rezultat As Boolean? = Nothing
            Dim vizitat As New HashSet(Of Integer)
            ' The walk ends on an id of zero or less, a NULL or missing parent, or an id already
            ' visited, since HashSet.Add returns false on a repeat and so breaks cycles.
            While start IsNot Nothing AndAlso start.Value > 0 AndAlso vizitat.Add(start.Value)
                Dim drept As Boolean
                ' The nearest section on the path that has a row decides, even if its flag is
                ' false, so a false row below a true ancestor denies.
                If _randuri.TryGetValue(start.Value, drept) Then
                    rezultat = drept
                    Exit While
                End If
                Using cmd As New NpgsqlCommand($"SELECT parent FROM {_schema}.structure WHERE id = @id", conn)
                    cmd.Parameters.AddWithValue("id", start.Value)
                    Dim pv = cmd.ExecuteScalar()
                    start = If(pv Is Nothing OrElse IsDBNull(pv), CType(Nothing, Integer?), Convert.ToInt32(pv))
                End Using
            End While

            ' With no row on the path, the root row's flag applies, or false if there is none.
            Dim final = If(rezultat IsNot Nothing, rezultat.Value, _randRadacina.GetValueOrDefault())
            _cache(cheie) = final
            If Not final Then Refuzuri.Add(codSectiune)
            Return final
        End Using
    End Function

End Class
