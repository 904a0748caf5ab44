Imports System.IO
Imports System.Net.Http
Imports System.Text.Json

Public Class AbonamentManager

    ' ======================================================================
    '  CONSTANTE
    ' ======================================================================
    Private Const DefaultGracePeriodDays As Integer = 15
    Private Const ServerTimeoutSeconds As Integer = 5
    Private Const ServerUrl As String = "https://licente.example/verificare_abonament.php"
    Private Const ModulAplicatie As String = "SAFT1"

    ' ======================================================================
    '  TIP RETURN
    ' ======================================================================

    Public Enum StareAbonament
        ACTIV
        GRATIE
        EXPIRAT
        NECUNOSCUT
        BLOCAT
        NEGASIT
        NEAUTORIZAT
    End Enum

    Public Class DateAbonament
        Public Property Activ As Boolean
        Public Property DataStart As Date
        Public Property DataExpirare As Date
        Public Property TipAbonament As String
        Public Property DataUltimaVerificare As Date
        Public Property SerialNumber As String
        Public Property CodActivare As String
        Public Property Blocat As Boolean
        Public Property ZileGratie As Integer = DefaultGracePeriodDays
        Public Property EroareServer As String
        ' S6: modul autorizat pentru acest produs. Default True pentru
        ' compatibilitate cu raspunsuri din cache fara campul nou.
        Public Property ModulAutorizat As Boolean = True
    End Class

    ' ======================================================================
    '  CITIRE CACHE LOCAL
    '  Format: fisier .bkc criptat AES-256
    ' ======================================================================
    Public Shared Function CitesteCacheLocal(caleaFolder As String,
                                              sn As String,
                                              codActivare As String) As DateAbonament
        Try
            If String.IsNullOrEmpty(caleaFolder) OrElse String.IsNullOrEmpty(sn) Then
                Return Nothing
            End If

            Dim fisierCache As String = AbonamentCrypto.GetCacheFileName(sn)
            Dim caleCache As String = IO.Path.Combine(caleaFolder, fisierCache)

            If Not IO.File.Exists(caleCache) Then
                Return Nothing
            End If

            Dim data As Byte() = IO.File.ReadAllBytes(caleCache)

            Dim passphrase As String = AbonamentCrypto.ComputeSha256Hex(sn)
            Dim content As String = AbonamentCrypto.Decripteaza(data, passphrase)

            If String.IsNullOrEmpty(content) Then
                Return Nothing
            End If

            Return ParseazaCache(content, sn, codActivare)

        Catch
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    '  SCRIERE CACHE LOCAL
    '  Criptare AES-256 a blocului cache, scris in fisier dedicat per SN.
    ' ======================================================================
    Public Shared Sub ScrieCacheLocal(caleaFolder As String,
                                       sn As String,
                                       codActivare As String,
                                       dateAbonament As DateAbonament)
        Try
            If String.IsNullOrEmpty(caleaFolder) OrElse String.IsNullOrEmpty(sn) Then Return

            ' Format cache bloc - 10 campuri separate prin "|".
            ' Ultimul camp (ModulAutorizat) a fost adaugat pentru S6 (gating per produs);
            ' centralizat lista o singura data pentru a evita drift intre scriere si parsare.
            Dim mr As String = String.Join("|", {
                If(dateAbonament.Activ, "ACTIV", "EXPIRAT"),
                dateAbonament.DataStart.ToString("yyyy-MM-dd"),
                dateAbonament.DataExpirare.ToString("yyyy-MM-dd"),
                If(dateAbonament.TipAbonament, ""),
                dateAbonament.DataUltimaVerificare.ToString("yyyy-MM-dd"),
                If(sn, ""),
                If(codActivare, ""),
                If(dateAbonament.Blocat, "1", "0"),
                dateAbonament.ZileGratie.ToString(),
                If(dateAbonament.ModulAutorizat, "1", "0")
            })

            ' Derivare cheie AES determinista din SN (pentru a putea decripta ulterior)
            ' Fiecare SN are un fisier cache dedicat cu header salt+hmac
            Dim passphrase As String = AbonamentCrypto.ComputeSha256Hex(sn)

            ' Criptare: produce blocul complet independent
            Dim cacheCriptat As Byte() = AbonamentCrypto.Cripteaza(mr, passphrase)

            ' Scriere fisier dedicat per SN
            Dim fisierCache As String = AbonamentCrypto.GetCacheFileName(sn)
            Dim caleCache As String = IO.Path.Combine(caleaFolder, fisierCache)
            IO.File.WriteAllBytes(caleCache, cacheCriptat)

        Catch
        End Try
    End Sub

    ' ======================================================================
    '  VERIFICARE PE SERVER
    '  GET cu query string (sn, ca, modul).
    ' ======================================================================
    Public Shared Function VerificaPeServer(sn As String,
                                             codActivare As String) As DateAbonament
        Try
            Dim snEsc As String = System.Uri.EscapeDataString(If(sn, ""))
            Dim caEsc As String = System.Uri.EscapeDataString(If(codActivare, ""))
            Dim url As String = $"{ServerUrl}?sn={snEsc}&ca={caEsc}&modul={ModulAplicatie}"

            Using client As New HttpClient()
                client.Timeout = TimeSpan.FromSeconds(ServerTimeoutSeconds)

                Dim t = client.GetStringAsync(url)
                t.Wait()
                Dim responseJson As String = t.Result

                Return ParseazaRaspunsServer(responseJson)
            End Using

        Catch
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    '  EVALUARE STARE
    ' ======================================================================
    Public Shared Function EvalueazaStare(dateAbonament As DateAbonament) As StareAbonament
        If dateAbonament Is Nothing Then
            Return StareAbonament.NECUNOSCUT
        End If

        If Not String.IsNullOrEmpty(dateAbonament.EroareServer) Then
            Return StareAbonament.NEGASIT
        End If

        ' Operatie admin: utilizatorul a fost blocat
        If dateAbonament.Blocat Then
            Return StareAbonament.BLOCAT
        End If

        ' S6: modulul nu are licenta pentru acest produs (SAFT)
        If Not dateAbonament.ModulAutorizat Then
            Return StareAbonament.NEAUTORIZAT
        End If

        Dim today As Date = Date.Today

        If dateAbonament.DataExpirare >= today Then
            Return StareAbonament.ACTIV
        End If

        ' Grace: foloseste ZileGratie din server cand disponibil
        ' (altfel DefaultGracePeriodDays)
        Dim grace As Integer = If(dateAbonament.ZileGratie > 0, dateAbonament.ZileGratie, DefaultGracePeriodDays)
        Dim limitaGrace As Date = dateAbonament.DataExpirare.AddDays(grace)
        If today <= limitaGrace Then
            Return StareAbonament.GRATIE
        End If

        Return StareAbonament.EXPIRAT
    End Function

    ' ======================================================================
    '  PARSARE CACHE
    ' ======================================================================
    Private Shared Function ParseazaCache(content As String,
                                           expectedSn As String,
                                           expectedCa As String) As DateAbonament
        Try
            Dim fields As String() = content.Split("|"c)
            If fields.Length < 7 Then Return Nothing

            Dim rez As New DateAbonament
            rez.Activ = fields(0).Equals("ACTIV", StringComparison.OrdinalIgnoreCase)
            rez.DataStart = Date.ParseExact(fields(1), "yyyy-MM-dd", Nothing)
            rez.DataExpirare = Date.ParseExact(fields(2), "yyyy-MM-dd", Nothing)
            rez.TipAbonament = fields(3)
            rez.DataUltimaVerificare = Date.ParseExact(fields(4), "yyyy-MM-dd", Nothing)
            rez.SerialNumber = fields(5)
            rez.CodActivare = fields(6)

            ' Camp #8: Blocat (optional, default False pentru compat vechi)
            If fields.Length >= 8 Then
                rez.Blocat = fields(7).Equals("1")
            End If

            ' Camp #9: ZileGratie sincronizat cu server (fallback pe DefaultGracePeriodDays)
            Dim zileGratieTemp As Integer
            If fields.Length >= 9 AndAlso Integer.TryParse(fields(8), zileGratieTemp) AndAlso zileGratieTemp > 0 Then
                rez.ZileGratie = zileGratieTemp
            End If

            ' Camp #10: ModulAutorizat (S6 gating) - cache vechi (9 campuri) ramane
            ' cu default = True (autorizat). Cache nou (10 campuri) > actualizam.
            If fields.Length >= 10 Then
                rez.ModulAutorizat = fields(9).Equals("1")
            End If

            ' Validare: SN din cache trebuie sa corespunda SN-ului local
            If Not String.Equals(rez.SerialNumber, expectedSn, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            ' Validare anti-modificare: codul de activare trebuie sa corespunda
            If Not String.Equals(rez.CodActivare, expectedCa, StringComparison.OrdinalIgnoreCase) Then
                Return Nothing
            End If

            Return rez

        Catch
            Return Nothing
        End Try
    End Function

    ' ======================================================================
    '  PARSARE RASPUNS SERVER
    ' ======================================================================
    Private Shared Function ParseazaRaspunsServer(json As String) As DateAbonament
        Try
            If String.IsNullOrWhiteSpace(json) Then Return Nothing

            Using doc As JsonDocument = JsonDocument.Parse(json)
                Dim root As JsonElement = doc.RootElement

                ' Eroare server
                Dim eroare As JsonElement
                If root.TryGetProperty("error", eroare) Then
                    Return New DateAbonament With {
                        .EroareServer = eroare.GetString
                    }
                End If

                Dim rez As New DateAbonament

                ' Blocat (verificat primul - returneaza direct daca e blocat)
                Dim blocat As JsonElement
                If root.TryGetProperty("blocat", blocat) Then
                    rez.Blocat = blocat.GetBoolean()
                    If rez.Blocat Then
                        Return rez
                    End If
                End If

                ' Activ
                Dim activ As JsonElement
                If root.TryGetProperty("activ", activ) Then
                    rez.Activ = activ.GetBoolean()
                End If

                ' Data start
                Dim dataStart As JsonElement
                If root.TryGetProperty("data_start", dataStart) Then
                    rez.DataStart = Date.ParseExact(dataStart.GetString(), "yyyy-MM-dd", Nothing)
                End If

                ' Data expirare
                Dim dataExpirare As JsonElement
                If root.TryGetProperty("data_expirare", dataExpirare) Then
                    rez.DataExpirare = Date.ParseExact(dataExpirare.GetString(), "yyyy-MM-dd", Nothing)
                End If

                ' Tip abonament
                Dim tip As JsonElement
                If root.TryGetProperty("tip_abonament", tip) Then
                    rez.TipAbonament = tip.GetString()
                End If

                ' Grace period sincronizat cu server (fallback pe DefaultGracePeriodDays)
                Dim gratie As JsonElement
                If root.TryGetProperty("gratie", gratie) Then
                    Dim zileGratieServer As Integer = gratie.GetInt32()
                    If zileGratieServer > 0 Then
                        rez.ZileGratie = zileGratieServer
                    End If
                End If

                ' S6: gating per modul. Default True daca campul lipseste (compat
                ' cu server vechi pre-S6).
                Dim modulAutorizat As JsonElement
                If root.TryGetProperty("modul_autorizat", modulAutorizat) Then
                    rez.ModulAutorizat = modulAutorizat.GetBoolean()
                End If

                Return rez
            End Using

        Catch
            Return Nothing
        End Try
    End Function

End Class
