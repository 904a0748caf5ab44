Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32

Partial Public Class frmMain
    Inherits Form

    ' ================================
    ' LICENTIERE PRIRATIA AM (4.9.5 per-utilizator sau HKLM)
    ' ================================

    Private Function VerificaLicenta() As Boolean
        ' Declared outside the Try so the Catch can pass it to RefuzLicenta. It stays Nothing for
        ' any failure that happens before the serial is confirmed, and in that case the Catch
        ' passes Nothing.
        Dim sn As String = Nothing

        Try
            ' Citire valori din registry
            Dim caleaAM As String = PriratiaAmInstalare.Citeste("Calea")
            Dim serialAM As String = PriratiaAmInstalare.Citeste("SN")

            ' Logs whether PriratiaAmInstalare reports a per-user install or a machine-wide one,
            ' and the source of each value. This helps when the two values come from different
            ' places.
            WriteDebugLog($"Licenta: PRIRATIA AM {If(PriratiaAmInstalare.EsteInstalarePerUtilizator(), "4.9.5 per-utilizator", "instalare HKLM")}; " &
                         $"Calea={PriratiaAmInstalare.SursaValorii("Calea")}, SN={PriratiaAmInstalare.SursaValorii("SN")}")

            ' If both values are missing, there is no registry entry at all and the app is treated
            ' as not installed. If only one value is present, the entry is incomplete and the
            ' checks below report which part is missing.
            If caleaAM Is Nothing AndAlso serialAM Is Nothing Then
                Return RefuzLicenta("PRIRATIA Audit Manager nu este instalat pe acest calculator pentru utilizatorul curent (lipseste inregistrarea lui din Windows)." & Environment.NewLine &
                                   "Instalati PRIRATIA Audit Manager cu acest utilizator Windows sau folositi PRIRATIA Audit Manager SAFT pe calculatorul / utilizatorul unde este instalat.", Nothing)
            End If

            ' The path is stored in the field before it is validated, so the field keeps the
            ' registry value even when a later check refuses the license. The serial is checked
            ' before the folder, so a missing serial is reported first.
            _caleaPriratiaAuditManager = caleaAM

            If serialAM Is Nothing Then
                Return RefuzLicenta("Inregistrarea PRIRATIA Audit Manager din Windows este incompleta (lipseste numarul de serie)." & Environment.NewLine &
                                   "Reinstalati PRIRATIA Audit Manager pe acest calculator.", Nothing)
            End If

            ' From here on, the Catch passes the real serial to RefuzLicenta instead of Nothing.
            sn = serialAM

            ' caleaAM can still be Nothing here when only SN exists. IsNullOrEmpty also rejects an
            ' empty string.
            If String.IsNullOrEmpty(_caleaPriratiaAuditManager) Then
                Return RefuzLicenta("Inregistrarea PRIRATIA Audit Manager din Windows este incompleta (lipseste folderul aplicatiei)." & Environment.NewLine &
                                   "Reinstalati PRIRATIA Audit Manager pe acest calculator.", Nothing)
            End If

            If Not Directory.Exists(_caleaPriratiaAuditManager) Then
                Return RefuzLicenta($"Folderul PRIRATIA Audit Manager inregistrat in Windows nu exista sau nu este accesibil: {_caleaPriratiaAuditManager}" & Environment.NewLine &
                                   "Daca aplicatia a fost mutata, reinstalati PRIRATIA Audit Manager in folderul folosit.", Nothing)
            End If

            ' bcmcrypt.dll in folderul aplicatiei
            Dim bcmcryptPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bcmcrypt.dll")
            ' The encryption DLL is looked up next to this executable. It is not looked up in the
            ' registered folder.
            If Not File.Exists(bcmcryptPath) Then
                Return RefuzLicenta("Nu s-a gasit componenta de criptare a aplicatiei (bcmcrypt.dll)." & Environment.NewLine &
                                   "Reinstalati PRIRATIA Audit Manager SAFT.", Nothing)
            End If

            ' Fisier licenta in folderul AM
            Dim licFilePath As String = Path.Combine(_caleaPriratiaAuditManager, sn & ".bky")
            ' The license file name is the serial plus ".bky", inside the registered folder. For
            ' serial S the file is <folder>\S.bky. If the registry serial and the file name
            ' differ, the file is reported as missing.
            If Not File.Exists(licFilePath) Then
                Return RefuzLicenta($"Nu s-a gasit fisierul de licenta in folderul PRIRATIA Audit Manager ({_caleaPriratiaAuditManager})." & Environment.NewLine &
                                   "Activati licenta din PRIRATIA Audit Manager.", Nothing)
            End If

            ' Once the registry, the folder and both files are present, the final result comes
            ' entirely from ValidateLicenseFile and the chain it starts.
            Return ValidateLicenseFile(licFilePath, sn)

        Catch ex As Exception
            WriteDebugLog($"EXCEPTIE in VerificaLicenta: {ex.GetType().Name}")
            WriteDebugLog($"Mesaj: {ex}")
            WriteDebugLog($"StackTrace: {ex.StackTrace}")
            ' The log keeps the type, the full exception and the stack trace. The user only sees
            ' ex.Message.
            Return RefuzLicenta("Eroare la verificarea licentei: " & ex.Message, sn)
        End Try
    End Function

    Private Function ValidateLicenseFile(filePath As String, sn As String) As Boolean
        Try
            Dim lines() As String = File.ReadAllLines(filePath)

            ' At least 15 lines are required, and only indices 0 to 14 are read, so any extra
            ' lines are ignored.
            If lines.Length < 15 Then
                Return RefuzLicenta("Fisierul de licenta PRIRATIA Audit Manager este incomplet." & Environment.NewLine &
                                   "Reactivati licenta din PRIRATIA Audit Manager.", Nothing)
            End If

            ' Decriptare linii licenta, in ordine
            Dim expectedPrefixes() As String = {"PRODUS", "VERSIUNEA", "BUILD", "PRODUCATOR", "WEBSITE PRODUS", "WEBSITE PRODUCATOR",
                                                "TIP LICENTA", "NUME LICENTA", "ADRESA", "E-MAIL", "NUMAR SERIAL",
                                                "COD DE ACTIVARE", "COD DE AUTORIZARE", "DATA ACTIVARE", "DATA EXPIRARE"}
            ' 15 slots, one for each entry in expectedPrefixes, matched by index.
            Dim decrypted(14) As String

            ' Each line is decrypted with the registered serial as the key. The plain text must
            ' start with the prefix at the same index, compared case-insensitively. A file made
            ' for another serial, or lines in another order, fail at the first mismatching line,
            ' and the loop stops there.
            For i As Integer = 0 To 14
                decrypted(i) = AESDecStr(lines(i), sn)
                If decrypted(i) Is Nothing OrElse Not decrypted(i).StartsWith(expectedPrefixes(i), StringComparison.OrdinalIgnoreCase) Then
                    Return RefuzLicenta($"Fisierul de licenta PRIRATIA Audit Manager este eronat sau nu corespunde numarului de serie inregistrat (campul {expectedPrefixes(i)})." & Environment.NewLine &
                                       "Reactivati licenta din PRIRATIA Audit Manager.", Nothing)
                End If
            Next

            ' Extract values
            Dim productName As String = ExtractQuotedValue(decrypted(7))   ' NUME LICENTA
            ' The indices follow expectedPrefixes: 6 is TIP LICENTA, 7 NUME LICENTA, 10 NUMAR
            ' SERIAL, 11 COD DE ACTIVARE and 12 COD DE AUTORIZARE.
            Dim serialNr As String = ExtractQuotedValue(decrypted(10))     ' NUMAR SERIAL
            Dim activKey As String = ExtractQuotedValue(decrypted(11))     ' COD DE ACTIVARE
            Dim authCode As String = ExtractQuotedValue(decrypted(12))     ' COD DE AUTORIZARE

            ' Store for later use
            _numeLicenta = productName
            ' These fields are set only after all 15 lines pass the prefix check, but before
            ' activation is checked. They therefore stay filled even if ValidateActivation then
            ' refuses. TrimiteTelemetrieLicenta reads them later.
            _numarSerial = serialNr
            _codActivare = activKey
            _tipLicenta = ExtractQuotedValue(decrypted(6))  ' TIP LICENTA

            ' Validate activation
            Return ValidateActivation(productName, serialNr, activKey, authCode)

        Catch ex As Exception
            WriteDebugLog($"EXCEPTIE in ValidateLicenseFile: {ex}")
            Return RefuzLicenta("Eroare la citirea fisierului de licenta: " & ex.Message, sn)
        End Try
    End Function

    ''' <summary>
    ''' Returns the text after the first double quote, up to but not including the last character of
    ''' the line. A line shaped KEY: "VALUE" yields VALUE.
    ''' </summary>
    Private Function ExtractQuotedValue(line As String) As String
        ' Extract value between quotes: KEY: "VALUE"  → VALUE
        Dim firstQuote As Integer = line.IndexOf(""""c)
        ' A line without any quote yields an empty string rather than Nothing.
        If firstQuote < 0 Then Return ""
        Dim valueStart As Integer = firstQuote + 1
        ' Worked example with KEY: "VALUE": the length is 12 and firstQuote is 5, so valueLen is
        ' 12-2-5=5 and Substring(6,5) gives VALUE. The closing quote is assumed to be the last
        ' character.
        Dim valueLen As Integer = line.Length - 2 - firstQuote
        ' For K: "" the values are firstQuote 3 and length 5, so valueLen is 0 and an empty string
        ' is returned instead of calling Substring.
        If valueLen <= 0 OrElse valueStart + valueLen > line.Length Then Return ""
        Return line.Substring(valueStart, valueLen)
    End Function

    ''' <summary>
    ''' Recomputes the expected authorization code from this machine and compares it with the code
    ''' stored in the license file. usr receives the NUME LICENTA value and sn receives the NUMAR
    ''' SERIAL value from the file.
    ''' </summary>
    Private Function ValidateActivation(usr As String, sn As String, actkey As String, autcode As String) As Boolean
        Try
            ' Get Volume Serial Number
            Dim volumeSerialNumber As String = GetVolumeSerialNumber()

            ' Expected activation key: AES ← volumeSerial, DES ← result
            Dim aesE As String = AESEncStr(volumeSerialNumber, sn)
            ' Chain of derivation: the volume serial goes through AESEncStr keyed by sn, and that
            ' result goes through DESEncStr keyed by sn. Then AESEncStr keyed by the license name
            ' produces the expected authorization code.
            Dim expectedActKey As String = DESEncStr(aesE, sn)

            ' Expected authorization code: AES ← expectedActKey
            Dim expectedAutCode As String = AESEncStr(expectedActKey, usr)

            ' Plain VB string equality, which is ordinal and case-sensitive.
            If expectedAutCode = autcode Then
                Return True
            Else
                Return RefuzLicenta("Codul de autorizare al licentei nu este valid pe acest calculator (licenta a fost activata pe alt calculator sau discul C: a fost schimbat)." & Environment.NewLine &
                                   "Reactivati licenta din PRIRATIA Audit Manager sau contactati suportul PRIRATIA.", Nothing)
            End If

        Catch ex As Exception
            WriteDebugLog($"EXCEPTIE in ValidateActivation: {ex}")
            Return RefuzLicenta("Eroare la validarea activarii licentei: " & ex.Message, sn)
        End Try
    End Function


    ' ================================
    ' AUTO-UPDATE — verificare versiune noua pe server
    ' ================================

    Private Const UPDATE_JSON_URL As String = "https://vendor.example/am/saft/update/evnoviaupdate.json"

    ''' <summary>
    ''' Blocking update check, run on the calling thread. It fetches the update JSON, compares
    ''' versions, asks the user, downloads and verifies the archive, extracts it, and starts the
    ''' updater. If the updater starts, the application exits. Every failure is either logged or
    ''' shown, and never propagates out of the method.
    ''' </summary>
    Private Sub VerificaActualizare()
        Try
            WriteDebugLog("Verificare actualizare...")
            Dim jsonContent As String = Nothing

            Using http As New HttpClient()
                ' The 5 s client timeout fires before the 6 s Wait. A faulted or cancelled request
                ' makes Wait throw an AggregateException, which the outer Catch handles. The Else
                ' branch is reached only if the task is still pending after 6 s.
                http.Timeout = TimeSpan.FromSeconds(5)
                Dim task = http.GetStringAsync(UPDATE_JSON_URL)
                task.Wait(6000)
                If task.Status = TaskStatus.RanToCompletion Then
                    jsonContent = task.Result
                Else
                    WriteDebugLog("Verificare actualizare: serverul nu a raspuns")
                    Return
                End If
            End Using

            If String.IsNullOrWhiteSpace(jsonContent) Then Return

            ' Parse JSON
            Dim doc As JsonElement = JsonDocument.Parse(jsonContent).RootElement
            ' GetJsonString returns Nothing both for missing keys and for non-string values. A
            ' version written as a JSON number is therefore read as Nothing.
            Dim serverVersion As String = GetJsonString(doc, "version")
            Dim downloadUrl As String = GetJsonString(doc, "download_url")
            Dim changelog As String = GetJsonString(doc, "changelog")
            Dim releaseDate As String = GetJsonString(doc, "release_date")
            Dim mandatory As Boolean = GetJsonBool(doc, "mandatory")
            Dim sha256Dat As String = GetJsonString(doc, "sha256_dat")
            Dim sha256Updater As String = GetJsonString(doc, "sha256_updater")
            Dim minVersion As String = GetJsonString(doc, "min_version")

            WriteDebugLog($"Versiune server: {serverVersion}, mandatory: {mandatory}, min_version: {minVersion}")

            ' Only the version and the download URL are required. Every other field may be absent.
            If String.IsNullOrEmpty(serverVersion) OrElse String.IsNullOrEmpty(downloadUrl) Then Return

            ' Parse versions and compare
            Dim localVersion As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            ' IsNewerVersion returns False for unparsable input, so a malformed server version
            ' also ends up here as "no update".
            If Not IsNewerVersion(serverVersion, localVersion) Then
                WriteDebugLog($"Versiune locala ({localVersion.Major}.{localVersion.Minor}.{localVersion.Build}) >= server ({serverVersion}) — nu e necesara actualizare")
                Return
            End If

            ' Check min_version — daca local < min_version, nu se poate actualiza automat
            If Not String.IsNullOrEmpty(minVersion) Then
                ' Reuses IsNewerVersion to test local < min_version. With min_version "2.0" and
                ' local 1.9.3, it returns True, so the manual-download message is shown and the
                ' method stops.
                If IsNewerVersion(minVersion, localVersion) Then
                    WriteDebugLog($"Versiune locala ({localVersion.Major}.{localVersion.Minor}.{localVersion.Build}) < min_version ({minVersion}) — auto-update indisponibil")
                    MessageBox.Show($"Versiunea curenta ({localVersion.Major}.{localVersion.Minor}.{localVersion.Build}) este prea veche pentru actualizare automata." & Environment.NewLine &
                                   $"Versiunea minima necesara: {minVersion}" & Environment.NewLine &
                                   Environment.NewLine &
                                   "Descarcati manual versiunea noua de pe site.",
                                   "Actualizare indisponibila", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return
                End If
            End If

            WriteDebugLog($"Actualizare disponibila: {serverVersion} (local: {localVersion.Major}.{localVersion.Minor}.{localVersion.Build})")

            ' Convert changelog \n to real newlines
            Dim changelogText As String = (If(changelog, "")).Replace("\n", Environment.NewLine)

            ' Show update dialog with changelog
            If Not ShowUpdateDialog(serverVersion, releaseDate, changelogText, mandatory) Then
                WriteDebugLog("Utilizatorul a amanat actualizarea")
                Return
            End If

            ' Download ZIP
            Dim updateTempDir As String = Path.Combine(Path.GetTempPath(), "priratia_update")
            ' The fixed-name temp folder is wiped first, so leftovers from an earlier attempt
            ' cannot mix with this download.
            If Directory.Exists(updateTempDir) Then Directory.Delete(updateTempDir, True)
            Directory.CreateDirectory(updateTempDir)

            ' The "N" format gives 32 hex digits without hyphens, and the first 12 are kept. The
            ' result is a fresh, empty folder, which ExtractToDirectory needs because it throws
            ' when a target file already exists.
            Dim randomFolder As String = Guid.NewGuid().ToString("N").Substring(0, 12)
            Dim extractDir As String = Path.Combine(updateTempDir, randomFolder)
            Directory.CreateDirectory(extractDir)

            ' ZipFile opens the archive by its content, so the .dat extension does not affect
            ' extraction.
            Dim zipPath As String = Path.Combine(updateTempDir, "evnovia_update.dat")
            Dim downloadOk As Boolean

            WriteDebugLog($"Descarcare update: {downloadUrl}")
            Me.Cursor = Cursors.WaitCursor
            lblEtapa.Text = "Se descarca actualizarea..."
            ' DoEvents lets the label and cursor repaint before the download blocks the UI thread.
            ' DownloadFile catches its own errors, so execution always reaches the cursor reset.
            Application.DoEvents()
            downloadOk = DownloadFile(downloadUrl, zipPath)
            Me.Cursor = Cursors.Default

            If Not downloadOk Then
                WriteDebugLog("Descarcare esuata")
                MessageBox.Show("Nu s-a putut descarca actualizarea. Reincercati mai tarziu.", "Eroare actualizare", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                CleanupUpdateTemp(updateTempDir)
                Return
            End If

            ' Verificare SHA-256 inainte de extragere
            If Not String.IsNullOrEmpty(sha256Dat) Then
                Dim fileHash As String = ComputeFileSha256(zipPath)
                ' ComputeFileSha256 returns lowercase hex, and the comparison ignores case, so an
                ' uppercase hash in the JSON still matches.
                If Not fileHash.Equals(sha256Dat, StringComparison.OrdinalIgnoreCase) Then
                    WriteDebugLog($"SHA-256 .dat invalid! Asteptat: {sha256Dat}, Calculat: {fileHash}")
                    MessageBox.Show("Fisierul descarcat este corupt (SHA-256 invalid). Actualizarea a fost anulata.", "Eroare integritate", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    CleanupUpdateTemp(updateTempDir)
                    Return
                End If
                WriteDebugLog("SHA-256 .dat verificat OK")
            End If

            ' Extract ZIP → subfolder gol
            Try
                ' Extraction runs only after the archive hash step. Failures here clean up the
                ' temp folder before returning.
                ZipFile.ExtractToDirectory(zipPath, extractDir)
                WriteDebugLog($"Extras in: {extractDir}")
            Catch ex As Exception
                WriteDebugLog($"Eroare extractie ZIP: {ex}")
                MessageBox.Show($"Eroare la extragerea actualizarii: {ex.Message}", "Eroare actualizare", MessageBoxButtons.OK, MessageBoxIcon.Error)
                CleanupUpdateTemp(updateTempDir)
                Return
            End Try

            ' The updater executable must sit at the root of the archive, not in a subfolder.
            Dim updaterPath As String = Path.Combine(extractDir, "evnoviaupdate.exe")
            If Not File.Exists(updaterPath) Then
                WriteDebugLog("evnoviaupdate.exe nu exista in arhiva!")
                MessageBox.Show("Arhiva de actualizare este incompleta (lipseste updater-ul).", "Eroare actualizare", MessageBoxButtons.OK, MessageBoxIcon.Error)
                CleanupUpdateTemp(updateTempDir)
                Return
            End If

            ' Verificare SHA-256 updater
            If Not String.IsNullOrEmpty(sha256Updater) Then
                Dim updaterHash As String = ComputeFileSha256(updaterPath)
                If Not updaterHash.Equals(sha256Updater, StringComparison.OrdinalIgnoreCase) Then
                    WriteDebugLog($"SHA-256 updater invalid! Asteptat: {sha256Updater}, Calculat: {updaterHash}")
                    MessageBox.Show("Updater-ul este corupt (SHA-256 invalid). Actualizarea a fost anulata.", "Eroare integritate", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    CleanupUpdateTemp(updateTempDir)
                    Return
                End If
                WriteDebugLog("SHA-256 updater verificat OK")
            End If

            ' Write update_info.txt for the updater
            Try
                ' Written next to the extracted files. If writing fails, it is only logged and the
                ' update still proceeds.
                Dim infoContent As String = $"version={serverVersion}{Environment.NewLine}" &
                                            $"release_date={releaseDate}{Environment.NewLine}" &
                                            $"changelog={(If(changelog, "")).Replace("\n", Environment.NewLine)}"
                File.WriteAllText(Path.Combine(extractDir, "update_info.txt"), infoContent, Encoding.UTF8)
            Catch ex As Exception
                WriteDebugLog($"Nu s-a putut crea update_info.txt: {ex}")
            End Try

            ' Launch updater
            Dim currentPid As Integer = Process.GetCurrentProcess().Id
            ' The trailing separator is trimmed because a path ending in a backslash right before
            ' the closing quote would turn into an escaped quote under Windows command-line
            ' parsing.
            Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
            Dim psi As New ProcessStartInfo()
            psi.FileName = updaterPath
            ' Passes this process id, the extracted folder, the install folder and the main
            ' executable name. Paths are quoted so spaces survive.
            psi.Arguments = $"--pid {currentPid} --source ""{extractDir}"" --target ""{exeDir}"" --exe ""evnovia.exe"""
            psi.UseShellExecute = True
            psi.WorkingDirectory = extractDir

            WriteDebugLog($"Lansare updater: {psi.FileName} {psi.Arguments}")

            Try
                ' If the launch fails, the method returns and the application keeps running. The
                ' temp folder is left in place in that case.
                Process.Start(psi)
            Catch ex As Exception
                WriteDebugLog($"Eroare lansare updater: {ex}")
                MessageBox.Show($"Nu s-a putut lansa actualizatorul: {ex.Message}", "Eroare actualizare", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End Try

            ' Close application for update
            WriteDebugLog("Inchidere aplicatie pentru actualizare...")
            ' The exit happens only after the updater process has started.
            Application.Exit()

        Catch ex As AggregateException
            WriteDebugLog($"Verificare actualizare (aggregate): {ex.InnerException?.Message}")
        Catch ex As Exception
            WriteDebugLog($"Verificare actualizare: {ex}")
        End Try
    End Sub


    ''' <summary>
    ''' Compares the major, minor and build numbers of a dotted string with localVersion, ignoring
    ''' Revision. Examples: "1.4" against 1.3.9 returns True, while "1.3.9" against 1.3.9 returns
    ''' False because the numbers are equal. Non-numeric parts throw, and the Catch turns that into
    ''' False.
    ''' </summary>
    Private Function IsNewerVersion(serverVersionStr As String, localVersion As Version) As Boolean
        Try
            Dim parts() As String = serverVersionStr.Split("."c)
            If parts.Length < 2 Then Return False

            Dim sMajor As Integer = Integer.Parse(parts(0))
            Dim sMinor As Integer = Integer.Parse(parts(1))
            ' A missing third part counts as 0. "2.1" is therefore read as 2.1.0.
            Dim sBuild As Integer = If(parts.Length >= 3, Integer.Parse(parts(2)), 0)

            If sMajor > localVersion.Major Then Return True
            If sMajor < localVersion.Major Then Return False
            If sMinor > localVersion.Minor Then Return True
            If sMinor < localVersion.Minor Then Return False
            If sBuild > localVersion.Build Then Return True
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Downloads the whole file into memory and then writes it to destPath, overwriting any
    ''' existing file. Wait() has no limit of its own and relies on the 60 s client timeout. Any
    ''' failure returns False after logging.
    ''' </summary>
    Private Function DownloadFile(url As String, destPath As String) As Boolean
        Try
            Using http As New HttpClient()
                http.Timeout = TimeSpan.FromSeconds(60)
                Dim task = http.GetByteArrayAsync(url)
                task.Wait()
                File.WriteAllBytes(destPath, task.Result)
                Return True
            End Using
        Catch ex As Exception
            WriteDebugLog($"DownloadFile eroare: {ex}")
            Return False
        End Try
    End Function

    Private Function ComputeFileSha256(filePath As String) As String
        Using sha As SHA256 = SHA256.Create()
            Using stream As FileStream = File.OpenRead(filePath)
                Dim hash As Byte() = sha.ComputeHash(stream)
                ' Produces 64 lowercase hex characters with no hyphens, the form expected when
                ' comparing against the hashes from the JSON.
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    Private Shared Function GetJsonString(element As JsonElement, propertyName As String) As String
        Dim prop As JsonElement
        If element.TryGetProperty(propertyName, prop) AndAlso prop.ValueKind = JsonValueKind.String Then
            Return prop.GetString()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Only JSON literals true or false are honoured. A missing key, a string "true" or a number
    ''' all yield False.
    ''' </summary>
    Private Shared Function GetJsonBool(element As JsonElement, propertyName As String) As Boolean
        Dim prop As JsonElement
        If element.TryGetProperty(propertyName, prop) Then
            If prop.ValueKind = JsonValueKind.True Then Return True
            If prop.ValueKind = JsonValueKind.False Then Return False
        End If
        Return False
    End Function

    ''' <summary>
    ''' Errors are swallowed so that cleanup can never hide the message the user is already seeing.
    ''' </summary>
    Private Shared Sub CleanupUpdateTemp(tempDir As String)
        Try
            If Directory.Exists(tempDir) Then Directory.Delete(tempDir, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Builds a modal dialog in code and returns True only when it closes with DialogResult.Yes.
    ''' When mandatory is set, an extra label is added, the "later" button is disabled, and no
    ''' CancelButton is assigned.
    ''' </summary>
    Private Function ShowUpdateDialog(serverVersion As String, releaseDate As String, changelogText As String, mandatory As Boolean) As Boolean
        ' Returns True if user chose "Actualizare acum"
        Using updateForm As New Form()
            updateForm.Text = "Actualizare disponibila"
            updateForm.Size = New Size(480, 400)
            updateForm.StartPosition = FormStartPosition.CenterParent
            updateForm.FormBorderStyle = FormBorderStyle.FixedDialog
            updateForm.MaximizeBox = False
            updateForm.MinimizeBox = False
            updateForm.ShowInTaskbar = False

            ' Info icon
            Dim iconBox As New PictureBox()
            iconBox.Image = Drawing.SystemIcons.Information.ToBitmap()
            iconBox.Size = New Size(32, 32)
            iconBox.Location = New Point(15, 15)
            iconBox.SizeMode = PictureBoxSizeMode.AutoSize
            updateForm.Controls.Add(iconBox)

            ' Title label
            Dim lblTitle As New Label()
            lblTitle.Text = $"Versiune noua disponibila: {serverVersion}"
            lblTitle.Font = New Drawing.Font(updateForm.Font.FontFamily, 11, Drawing.FontStyle.Bold)
            lblTitle.Location = New Point(55, 15)
            lblTitle.AutoSize = True
            updateForm.Controls.Add(lblTitle)

            ' Date label
            Dim lblDate As New Label()
            lblDate.Text = $"Data publicarii: {releaseDate}"
            lblDate.Location = New Point(55, 40)
            lblDate.AutoSize = True
            lblDate.ForeColor = Drawing.Color.Gray
            updateForm.Controls.Add(lblDate)

            ' Mandatory warning
            If mandatory Then
                Dim lblMandatory As New Label()
                lblMandatory.Text = "Aceasta actualizare este obligatorie!"
                lblMandatory.Location = New Point(55, 58)
                lblMandatory.AutoSize = True
                lblMandatory.ForeColor = Drawing.Color.OrangeRed
                lblMandatory.Font = New Drawing.Font(updateForm.Font, Drawing.FontStyle.Bold)
                updateForm.Controls.Add(lblMandatory)
            End If

            ' Changelog label
            Dim lblChangelog As New Label()
            lblChangelog.Text = "Modificari:"
            lblChangelog.Font = New Drawing.Font(updateForm.Font, Drawing.FontStyle.Bold)
            ' With the mandatory label present, everything below it moves down 14 px: 82 instead
            ' of 68, and 102 instead of 88 for the text box.
            lblChangelog.Location = New Point(15, If(mandatory, 82, 68))
            lblChangelog.AutoSize = True
            updateForm.Controls.Add(lblChangelog)

            ' Changelog textbox (multiline, read-only)
            Dim txtChangelog As New TextBox()
            txtChangelog.Multiline = True
            txtChangelog.ReadOnly = True
            txtChangelog.ScrollBars = ScrollBars.Vertical
            txtChangelog.BackColor = Drawing.Color.White
            txtChangelog.Location = New Point(15, If(mandatory, 102, 88))
            txtChangelog.Size = New Size(435, 200)
            txtChangelog.Text = changelogText
            txtChangelog.Font = New Drawing.Font("Segoe UI", 9)
            updateForm.Controls.Add(txtChangelog)

            ' Update button
            Dim btnUpdate As New Button()
            btnUpdate.Text = "Actualizare acum"
            btnUpdate.Size = New Size(140, 35)
            btnUpdate.Location = New Point(165, 320)
            ' Setting DialogResult on the button makes a click close the modal form with that
            ' result.
            btnUpdate.DialogResult = DialogResult.Yes
            btnUpdate.Font = New Drawing.Font(updateForm.Font.FontFamily, 9, Drawing.FontStyle.Bold)
            updateForm.Controls.Add(btnUpdate)

            ' Later button
            Dim btnLater As New Button()
            btnLater.Text = "Mai tarziu"
            btnLater.Size = New Size(120, 35)
            btnLater.Location = New Point(315, 320)
            btnLater.DialogResult = DialogResult.No
            If mandatory Then btnLater.Enabled = False
            updateForm.Controls.Add(btnLater)

            ' Defaults — Enter declanseaza btnUpdate
            updateForm.AcceptButton = btnUpdate
            If Not mandatory Then
                ' Escape maps to "later" only for optional updates.
                updateForm.CancelButton = btnLater
            End If

            ' If mandatory, check on close
            If mandatory Then
                AddHandler updateForm.FormClosing, Sub(s, ev)
                                                        ' Allow close only via update click
                                                        ' (DialogResult.Yes will close it)
                                                    End Sub
            End If

            ' Passing Me as owner centres the dialog on the main form, as required by
            ' CenterParent.
            Dim result As DialogResult = updateForm.ShowDialog(Me)
            Return (result = DialogResult.Yes)
        End Using
    End Function

    ''' <summary>
    ''' Sends license details as query parameters of a single GET request. The response is ignored.
    ''' Every error, including a faulted request surfacing through Wait, is only logged.
    ''' </summary>
    Private Sub TrimiteTelemetrieLicenta(ver As Version, stareAbonament As String)
        Try
            ' Each null field becomes an empty string before escaping, so the method also works
            ' when no license has been read.
            Dim sn As String = System.Uri.EscapeDataString(If(_numarSerial, ""))
            Dim ca As String = System.Uri.EscapeDataString(If(_codActivare, ""))
            Dim numelic As String = System.Uri.EscapeDataString(If(_numeLicenta, ""))

            ' The second dash-separated part of the serial becomes tiplic. "AB-CD-123" gives "CD",
            ' and a serial without dashes gives an empty string.
            Dim snParts = (If(_numarSerial, "")).Split("-"c)
            Dim tiplic As String = System.Uri.EscapeDataString(If(snParts.Length >= 2, snParts(1), ""))

            Dim aplicatie As String = System.Uri.EscapeDataString(If(_tipLicenta, ""))
            ' A Nothing subscription state is sent as NECUNOSCUT.
            Dim starea As String = System.Uri.EscapeDataString(If(stareAbonament, "NECUNOSCUT"))

            Dim vers As String = System.Uri.EscapeDataString($"{ver.Major}.{ver.Minor}.{ver.Build}")

            Dim url As String = "https://vendor.example/bcommtools/amlog.php" &
                $"?sn={sn}&ca={ca}&numelic={numelic}&tiplic={tiplic}&aplicatie={aplicatie}&starea={starea}&vers={vers}&modul=SAFT1"

            Using http As New System.Net.Http.HttpClient()
                http.Timeout = TimeSpan.FromSeconds(5)
                ' Waits at most 5 s. If the wait times out, the method continues and the client is
                ' disposed.
                http.GetAsync(url).Wait(5000)
            End Using
        Catch ex As Exception
            WriteDebugLog($"Telemetrie licenta: {ex}")
        End Try
    End Sub

End Class
