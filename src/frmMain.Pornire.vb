' Starts the main form and keeps its diagnostics. Startup runs checks in a fixed order: the native
' crypto library, the license, the subscription state, an update check and the database login. Any
' failure exits the application. Debug messages are timestamped and held in an in-memory buffer
' until ActivateEncryptedLog opens a .bkl file, keyed from the serial number and a random salt.
' After that, each message is written to the file as a length-prefixed encrypted block under
' _debugLogLock. PackageLogs later collects those logs, together with the extraction logs under
' the SAF-T root, into a support folder and a zip archive.
Imports System.IO
Imports System.IO.Compression
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The folder must be set first. While no key exists, WriteDebugLog only buffers its
            ' messages, so the environment lines below are kept and later written once the
            ' encrypted log opens.
            InitializeDebugLog()
            WriteDebugLog("=== PRIRATIA Audit Manager SAFT START " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " ===")

            ' The empty Catch means a failure while reading environment details never stops
            ' startup.
            Try
                WriteDebugLog(String.Format("Mediu: OS={0} | 64bitOS={1} | 64bitProces={2} | .NET={3} | Cultura={4}", _
                                             Environment.OSVersion, Environment.Is64BitOperatingSystem, _
                                             Environment.Is64BitProcess, Environment.Version, _
                                             System.Globalization.CultureInfo.CurrentCulture.Name))
                WriteDebugLog(String.Format("App: versiune={0} | exe={1} | workdir={2}", _
                                             Application.ProductVersion, Application.ExecutablePath, _
                                             Environment.CurrentDirectory))
                WriteDebugLog(String.Format("Statie: masina={0} | utilizator={1} | procesoare={2}", _
                                             Environment.MachineName, Environment.UserName, _
                                             Environment.ProcessorCount))
            Catch
            End Try

            ' Showing the form and pumping messages makes the window visible before any modal
            ' error box below appears.
            Me.Show()
            Application.DoEvents()

            If Not TestBcmcryptDll() Then
                Dim detaliiDll As String = "Componenta de criptare a aplicatiei (bcmcrypt.dll) lipseste " & _
                                            "sau nu functioneaza." & Environment.NewLine & _
                                            "Reinstalati PRIRATIA Audit Manager SAFT."
                MessageBox.Show("Eroare: bcmcrypt.dll nu functioneaza corect!" & _
                                Environment.NewLine & Environment.NewLine & detaliiDll & _
                                TextFisierEroareLicenta(ScrieEroareLicenta(detaliiDll)), _
                                "Eroare DLL", MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Application.Exit does not stop the current method, so each exit path is followed
                ' by Exit Sub to skip the remaining startup steps.
                Application.Exit()
                Exit Sub
            End If

            If Not VerificaLicenta() Then
                WriteDebugLog("EROARE: Validare licenta esuata")
                ' If() keeps _motivLicenta when it is not Nothing. Otherwise the generic text is
                ' shown and also appended to the license error file.
                Dim detaliiLicenta As String = If(_motivLicenta, _
                            "Licenta PRIRATIA Audit Manager nu a putut fi validata pe acest calculator.")
                MessageBox.Show("Licenta eronata!" & _
                                Environment.NewLine & Environment.NewLine & detaliiLicenta & _
                                TextFisierEroareLicenta(ScrieEroareLicenta(detaliiLicenta)), _
                                "Eroare licenta", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Application.Exit()
                Exit Sub
            End If

            ' Runs only after the license step. It returns without opening a file when the log
            ' folder is missing or _numarSerial is empty, and messages then stay buffered.
            ActivateEncryptedLog()

            txtLog.AppendText(New String("="c, 50) & Environment.NewLine)
            txtLog.AppendText("INFORMATII LICENTA" & Environment.NewLine)
            txtLog.AppendText(New String("="c, 50) & Environment.NewLine)
            txtLog.AppendText("Nume posesor licenta: " & _
                              If(String.IsNullOrEmpty(_numeLicenta), "N/A", _numeLicenta) & Environment.NewLine)
            txtLog.AppendText("Numar serial: " & _
                              If(String.IsNullOrEmpty(_numarSerial), "N/A", _numarSerial) & Environment.NewLine)
            txtLog.AppendText("Cod de activare: " & _
                              If(String.IsNullOrEmpty(_codActivare), "N/A", _codActivare) & Environment.NewLine)
            txtLog.AppendText(New String("="c, 50) & Environment.NewLine)
            txtLog.AppendText(Environment.NewLine)

            ' PackageLogs reports through bgWorker.ReportProgress, which needs
            ' WorkerReportsProgress set before the worker runs.
            bgWorker.WorkerReportsProgress = True
            bgWorker.WorkerSupportsCancellation = True

            Dim versiune As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Me.Text = $"PRIRATIA Audit Manager SAFT v{versiune.Major}.{versiune.Minor}.{versiune.Build}"

            Dim stareAbonament As AbonamentManager.StareAbonament = VerificaAbonament()
            ' Telemetry is sent before the subscription gate, so a blocked state is also reported.
            TrimiteTelemetrieLicenta(versiune, stareAbonament.ToString())
            ' Only ACTIV and GRATIE let the application continue.
            If stareAbonament <> AbonamentManager.StareAbonament.ACTIV AndAlso _
               stareAbonament <> AbonamentManager.StareAbonament.GRATIE Then
                Application.Exit()
                Exit Sub
            End If

            VerificaActualizare()

            WriteDebugLog("Conectare la baza de date...")
            ConecteazaLaDB()
            ' This flag is read right after the connection attempt; a cancelled login closes the
            ' application instead of leaving a form with no connection.
            If _autentificareAnulata Then
                WriteDebugLog("Autentificare anulata - aplicatia se inchide")
                Application.Exit()
                Exit Sub
            End If

            WriteDebugLog("Aplicatie pornita cu succes")

        Catch ex As Exception
            ' The whole exception, stack included, goes to the log; the user sees only the message
            ' text.
            WriteDebugLog($"EXCEPTIE CRITICA in frmMain_Load: {ex}")
            MessageBox.Show($"Eroare critica la pornire:{Environment.NewLine}{ex.Message}", _
                          "Eroare", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Application.Exit()
        End Try
    End Sub

    Private Sub InitializeDebugLog()
        Try
            ' Resolves to the per-user local application data folder plus an app folder and
            ' "logs". CreateDirectory does nothing if the folder already exists.
            _debugLogFolder = Path.Combine( _
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), _
                "PRIRATIA Audit Manager", "logs")

            Directory.CreateDirectory(_debugLogFolder)
        Catch
            ' Nothing here disables both the encrypted log and the license error file, since both
            ' check this field and return early.
            _debugLogFolder = Nothing
        End Try
    End Sub

    Private Sub ActivateEncryptedLog()
        Try
            If String.IsNullOrEmpty(_debugLogFolder) OrElse _
               String.IsNullOrEmpty(_numarSerial) Then
                Return
            End If

            ' A new 16-byte salt for each session gives each .bkl file keys of its own, even with
            ' the same serial number.
            Dim salt(15) As Byte
            RandomNumberGenerator.Create().GetBytes(salt)
            ' The serial number enters key derivation only as its SHA-256 hex text. The first
            ' tuple item becomes the AES key and the second the HMAC key.
            Dim keys = AbonamentCrypto.DeriveKeys( _
                AbonamentCrypto.ComputeSha256Hex(_numarSerial), salt)
            _debugAesKey = keys.Item1
            _debugHmacKey = keys.Item2

            Dim numeBkl As String = String.Format("debug_{0:yyyyMMdd_HHmmss}.bkl", DateTime.Now)
            Dim caleBkl As String = Path.Combine(_debugLogFolder, numeBkl)

            ' FileShare.Read lets PackageLogs open the file for reading while this stream keeps
            ' writing.
            _debugLogStream = New FileStream(caleBkl, FileMode.Create, _
                                              FileAccess.Write, FileShare.Read)
            ' File layout: 4 magic bytes, the 16-byte salt, then any number of blocks, each a
            ' 4-byte length followed by the encrypted bytes.
            _debugLogStream.Write(AbonamentCrypto.BklMagic, 0, 4)
            _debugLogStream.Write(salt, 0, 16)
            _debugLogStream.Flush()
            _currentBklPath = caleBkl

            ' The buffer is drained under the same lock WriteDebugLog uses, so a message from
            ' another thread cannot land between the old buffered lines.
            SyncLock _debugLogLock
                For Each mesaj In _debugLogBuffer
                    WriteEncryptedBlock(mesaj)
                Next
                _debugLogBuffer.Clear()
            End SyncLock

        Catch
            ' Clearing the keys makes WriteDebugLog go back to buffering, because it writes only
            ' when both the key and the stream are set.
            _debugAesKey = Nothing
            _debugHmacKey = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Splits the text into top-level objects by counting braces outside quoted values, then
    ''' pulls fields out with regexes. Each regex takes the first match in the object text, nested
    ''' objects included. Objects without "status" are dropped.
    ''' </summary>
    Private Function ParseExtractionLogEntries(ByVal json As String) _
                        As List(Of Dictionary(Of String, String))

        Dim rezultat As New List(Of Dictionary(Of String, String))
        Dim nivelAcolade As Integer = 0
        Dim inSir As Boolean = False, escapat As Boolean = False
        Dim bufferObiect As New System.Text.StringBuilder()

        For i As Integer = 0 To json.Length - 1
            Dim c As Char = json(i)

            ' A brace inside a quoted value, such as an error text, is not an object boundary.
            If escapat Then
                escapat = False
            ElseIf inSir AndAlso c = "\"c Then
                escapat = True
            ElseIf c = """"c Then
                inSir = Not inSir
            ElseIf Not inSir Then
                If c = "{"c Then nivelAcolade += 1
                If c = "}"c Then nivelAcolade -= 1
            End If

            ' Characters between objects, such as commas or an opening "[", also land in the
            ' buffer and become the start of the next object's text. The regexes do not depend on
            ' them.
            bufferObiect.Append(c)

            ' Example: for [{"status":"ok"},{"status":"err"}] this fires twice and yields two
            ' entries.
            If c = "}"c AndAlso nivelAcolade = 0 Then
                Dim obiectText As String = bufferObiect.ToString()
                Dim intrare As New Dictionary(Of String, String)()

                For Each camp In {"fisier_xml", "status", "eroare", "avertisment_excel"}
                    Dim matchCamp = Regex.Match(obiectText, _
                                    """" & camp & """\s*:\s*""((?:[^""\\]|\\.)*)""")
                    If matchCamp.Success Then
                        ' Only \\ and \" are unescaped; any other escape, such as \n, stays as two
                        ' literal characters.
                        intrare(camp) = matchCamp.Groups(1).Value.Replace("\\", "\").Replace("\""", """")
                    End If
                Next

                For Each campNum In {"nr_tabele_asteptate", "nr_tabele_scrise"}
                    Dim matchNum = Regex.Match(obiectText, _
                                    """" & campNum & """\s*:\s*(\d+)")
                    If matchNum.Success Then intrare(campNum) = matchNum.Groups(1).Value
                Next

                Dim matchLipsa = Regex.Match(obiectText, _
                                    """tabele_lipsa""\s*:\s*\[([^\]]*)\]")
                If matchLipsa.Success Then
                    Dim tabele = Regex.Matches(matchLipsa.Groups(1).Value, _
                                    """([^""]+)""")
                    Dim lista As New List(Of String)
                    For Each t As Match In tabele : lista.Add(t.Groups(1).Value) : Next
                    ' Example: ["A","B"] becomes "A, B".
                    intrare("tabele_lipsa") = String.Join(", ", lista)
                End If

                If intrare.ContainsKey("status") Then rezultat.Add(intrare)
                bufferObiect.Clear()
            End If
        Next

        Return rezultat
    End Function

    Private Sub PackageLogs(ByVal saftRoot As String, ByVal cui As String)
        Try
            ' Returns silently without a valid root, so nothing is reported through bgWorker.
            If String.IsNullOrEmpty(saftRoot) OrElse Not Directory.Exists(saftRoot) Then Return

            Dim folderSuport As String = Path.Combine(saftRoot, $"{cui}_logs")

            If Directory.Exists(folderSuport) Then
                ' Removing the folder from an earlier run keeps stale copies out of the new
                ' archive; a failed delete leaves old files in place.
                Try : Directory.Delete(folderSuport, True) : Catch : End Try
            End If
            Directory.CreateDirectory(folderSuport)

            ' Copiem logurile de extragere XML
            Dim patternsLogs As String() = {"*log*.txt", "*log*.json", "*.log", "*_durate_procesare.csv"}
            Dim nrFisiereCopiate As Integer = 0
            Dim fisiereCopiate As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

            For Each pattern In patternsLogs
                Dim gasite As String()
                Try
                    gasite = Directory.GetFiles(saftRoot, pattern, SearchOption.AllDirectories)
                Catch
                    gasite = New String() {}
                End Try

                For Each fisier In gasite
                    ' Copies land inside saftRoot, so later patterns with AllDirectories would
                    ' find them again; this skip prevents recopying.
                    If fisier.StartsWith(folderSuport, StringComparison.OrdinalIgnoreCase) Then Continue For
                    ' A file matched by more than one pattern is copied only once.
                    If fisiereCopiate.Contains(fisier) Then Continue For
                    fisiereCopiate.Add(fisier)

                    ' Target names flatten the tree. With cui "123", root\123_log.txt becomes
                    ' "_root__log.txt" and root\123_run\x\err.log becomes "run__err.log". Middle
                    ' folders are dropped, so the same file name in two subfolders of one top
                    ' folder maps to one target, and the later copy overwrites the earlier one.
                    Dim relative As String = fisier.Substring(saftRoot.Length).TrimStart("\"c, "/"c)
                    Dim segmente As String() = relative.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim numeDest As String
                    If segmente.Length = 1 Then
                        Dim n As String = segmente(0)
                        If n.StartsWith(cui & "_") Then n = n.Substring(cui.Length + 1)
                        numeDest = "_root__" & n
                    Else
                        Dim dir As String = segmente(0)
                        If dir.StartsWith(cui & "_") Then dir = dir.Substring(cui.Length + 1)
                        numeDest = dir & "__" & segmente(segmente.Length - 1)
                    End If

                    Dim destinatie As String = Path.Combine(folderSuport, numeDest)
                    Try
                        File.Copy(fisier, destinatie, True)
                        nrFisiereCopiate += 1
                    Catch
                        ' File copy eșuat (lock exclusiv de procesul log):
                        ' citire FileShare.ReadWrite + rescriere
                        Try
                            ' The fallback opens the source with FileShare.ReadWrite, so a file
                            ' another process keeps open for writing can still be read. A failure
                            ' here skips the file without counting it.
                            Using src = New FileStream(fisier, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                                Using dst = New FileStream(destinatie, FileMode.Create, FileAccess.Write)
                                    src.CopyTo(dst)
                                End Using
                            End Using
                            nrFisiereCopiate += 1
                        Catch
                        End Try
                    End Try
                Next
            Next

            ' ═══ Log criptat .bkl (flush + copie) ═══
            If Not String.IsNullOrEmpty(_currentBklPath) AndAlso File.Exists(_currentBklPath) Then
                Try
                    ' Flush: asiguram ca ultimele intrari ajung pe disc
                    SyncLock _debugLogLock
                        If _debugLogStream IsNot Nothing Then
                            Try : _debugLogStream.Flush() : Catch : End Try
                        End If
                    End SyncLock

                    ' Copiere cu FileShare.ReadWrite (log-ul e deschis pentru scriere de noi)
                    Dim numeBkl As String = Path.GetFileName(_currentBklPath)
                    Dim caleBklDest As String = Path.Combine(folderSuport, "_app__" & numeBkl)
                    ' The source must be opened with FileShare.ReadWrite, because this process
                    ' still holds it open with write access.
                    Using src = New FileStream(_currentBklPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                        Using dst = New FileStream(caleBklDest, FileMode.Create, FileAccess.Write)
                            src.CopyTo(dst)
                        End Using
                    End Using
                    nrFisiereCopiate += 1
                Catch
                End Try
            End If

            ' Determinam sufix din numele log-ului de sesiune (YYYYMMDD_HHMMSS).
            Dim sufix As String = DateTime.Now.ToString("yyyyMMdd_HHmmss")
            ' When the session log name starts with the expected prefix, its remaining text
            ' becomes the zip suffix, so the archive matches that session log; otherwise the
            ' current time is used.
            If _logFilePath IsNot Nothing Then
                Dim baseName As String = Path.GetFileNameWithoutExtension(_logFilePath)
                If baseName.StartsWith("evnovia_log_") Then
                    sufix = baseName.Substring("evnovia_log_".Length)
                End If
            End If

            Dim caleZip As String = Path.Combine(saftRoot, $"{cui}_logs_{sufix}.zip")
            ' CreateFromDirectory throws if the target file exists. An earlier archive with the
            ' same name is deleted first; if the delete fails, the error is reported through the
            ' outer Catch.
            If File.Exists(caleZip) Then
                Try : File.Delete(caleZip) : Catch : End Try
            End If

            ' The archive goes into saftRoot, beside the folder, so it never contains itself.
            ZipFile.CreateFromDirectory(folderSuport, caleZip)

            ' All messages use percent 0; the empty first one sets the summary apart from earlier
            ' output.
            bgWorker.ReportProgress(0, "")
            bgWorker.ReportProgress(0, $"Pachet log-uri pentru suport tehnic ({nrFisiereCopiate} fisiere):")
            bgWorker.ReportProgress(0, $"  Folder: {folderSuport}")
            bgWorker.ReportProgress(0, $"  Arhiva: {caleZip}")

        Catch ex As Exception
            ' Any error outside the per-file handlers becomes this one progress line instead of
            ' ending the worker.
            bgWorker.ReportProgress(0, $"[!] Nu s-a putut crea pachetul de log-uri: {ex.Message}")
        End Try
    End Sub

    Private Sub WriteDebugLog(message As String)
        Try
            Dim timestamp As String = DateTime.Now.ToString("HH:mm:ss.fff")
            Dim mesajComplet As String = $"[{timestamp}] {message}"

            SyncLock _debugLogLock
                ' Writes directly only once both the key and the stream exist; before that,
                ' messages wait in _debugLogBuffer in arrival order.
                If _debugAesKey IsNot Nothing AndAlso _debugLogStream IsNot Nothing Then
                    WriteEncryptedBlock(mesajComplet)
                Else
                    _debugLogBuffer.Add(mesajComplet)
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Callers hold _debugLogLock, which keeps the length prefix and its block next to each other
    ''' in the file.
    ''' </summary>
    Private Sub WriteEncryptedBlock(message As String)
        Try
            Dim blocCriptat As Byte() = AbonamentCrypto.CripteazaBloc( _
                message, _debugAesKey, _debugHmacKey)

            ' BitConverter uses the machine's byte order for the 4-byte length. A reader splits
            ' the blocks by reading 4 bytes, then that many bytes.
            Dim lungime As Byte() = BitConverter.GetBytes(blocCriptat.Length)
            _debugLogStream.Write(lungime, 0, 4)
            _debugLogStream.Write(blocCriptat, 0, blocCriptat.Length)
            ' Each block is flushed at once, so the file holds every message written before a
            ' crash.
            _debugLogStream.Flush()
        Catch
        End Try
    End Sub

    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' The exit entry is written only when a user is logged in. For example, a 95-second
        ' session gives 1.6 minutes after rounding to one decimal.
        If _utilizator IsNot Nothing Then
            JurnalAplicatii.Scrie("IESIRE", "OK", Nothing, _
                New Dictionary(Of String, Object)() From { _
                    {"durata_sesiune_minute", Math.Round((DateTime.Now - _momentStartSesiune).TotalMinutes, 1)} _
                }, Nothing)
        End If

        Try
            ' After the stream is set to Nothing under the lock, later WriteDebugLog calls go back
            ' to buffering in memory instead of writing to a closed stream.
            SyncLock _debugLogLock
                If _debugLogStream IsNot Nothing Then
                    _debugLogStream.Flush()
                    _debugLogStream.Close()
                    _debugLogStream = Nothing
                End If
            End SyncLock
        Catch
        End Try
    End Sub

    Private Function GetVolumeSerialNumber() As String
        Try
            ' Reads the volume serial of drive C: through WMI. Any failure, including a missing
            ' property value, gives "N/A".
            Dim volume As New ManagementObject("Win32_LogicalDisk.DeviceID=""C:""")
            Return volume.Properties("VolumeSerialNumber").Value.ToString()
        Catch ex As Exception
            Return "N/A"
        End Try
    End Function

    Private Function RefuzLicenta(motiv As String, Optional sn As String = Nothing) As Boolean
        ' Every occurrence of the serial number is replaced with "***" before the reason is stored
        ' or logged. The function always returns False, the failed-check result.
        If Not String.IsNullOrEmpty(sn) Then motiv = motiv.Replace(sn, "***")
        _motivLicenta = motiv
        WriteDebugLog("EROARE licenta: " & motiv)
        Return False
    End Function

    Private Function ScrieEroareLicenta(motiv As String) As String
        Try
            If String.IsNullOrEmpty(_debugLogFolder) Then Return Nothing
            Dim caleFisier As String = Path.Combine(_debugLogFolder, "licenta_erori.log")
            ' Newlines in the reason become spaces, so each error stays on one line along with the
            ' time, version and OS.
            Dim linie As String = String.Format("{0:yyyy-MM-dd HH:mm:ss} | v{1} | ", _
                                                 DateTime.Now, Application.ProductVersion) & _
                                  String.Format("OS={0} 64bit={1} | ", _
                                                Environment.OSVersion, _
                                                Environment.Is64BitOperatingSystem) & _
                                  motiv.Replace(Environment.NewLine, " ") & _
                                  Environment.NewLine
            File.AppendAllText(caleFisier, linie)
            ' Returns the file path so the caller can show it; Nothing means the folder was
            ' unavailable or the write failed.
            Return caleFisier
        Catch
            Return Nothing
        End Try
    End Function

    Private Function TextFisierEroareLicenta(cale As String) As String
        ' An empty result adds nothing to the message box text.
        If String.IsNullOrEmpty(cale) Then Return ""
        Return Environment.NewLine & Environment.NewLine & _
               "Detaliile au fost salvate in: " & cale
    End Function

    ''' <summary>
    ''' Ansi marshals both strings as single-byte ANSI text, and the result is read back as an ANSI
    ''' string pointer.
    ''' </summary>
    Private Declare Ansi Function AESEncStr_Raw Lib "bcmcrypt.dll" _
        Alias "aesencstr" (ByVal s1 As String, ByVal s2 As String) As IntPtr

    Private Declare Ansi Function AESDecStr_Raw Lib "bcmcrypt.dll" _
        Alias "aesdecstr" (ByVal s1 As String, ByVal s2 As String) As IntPtr

    Private Declare Ansi Function DESEncStr_Raw Lib "bcmcrypt.dll" _
        Alias "desencstr" (ByVal s1 As String, ByVal s2 As String) As IntPtr

    Private Declare Ansi Function DESDecStr_Raw Lib "bcmcrypt.dll" _
        Alias "desdecstr" (ByVal s1 As String, ByVal s2 As String) As IntPtr

    Private Function ReadDelphiString(ByVal ptr As IntPtr) As String
        ' A null result becomes Nothing instead of throwing.
        If ptr = IntPtr.Zero Then Return Nothing
        Return Marshal.PtrToStringAnsi(ptr)
    End Function

    Private Function AESEncStr(ByVal s1 As String, ByVal s2 As String) As String
        Dim r As IntPtr = AESEncStr_Raw(s1, s2)
        Return ReadDelphiString(r)
    End Function

    Private Function AESDecStr(ByVal s1 As String, ByVal s2 As String) As String
        Dim r As IntPtr = AESDecStr_Raw(s1, s2)
        Return ReadDelphiString(r)
    End Function

    Private Function DESEncStr(ByVal s1 As String, ByVal s2 As String) As String
        Dim r As IntPtr = DESEncStr_Raw(s1, s2)
        Return ReadDelphiString(r)
    End Function

    Private Function DESDecStr(ByVal s1 As String, ByVal s2 As String) As String
        Dim r As IntPtr = DESDecStr_Raw(s1, s2)
        Return ReadDelphiString(r)
    End Function

    ''' <summary>
    ''' Loads bcmcrypt.dll from the application folder, requires its four exports and an AES round
    ''' trip through AESEncStr/AESDecStr. Any failure, a missing library included, gives False.
    ''' </summary>
    Private Function TestBcmcryptDll() As Boolean
        Dim modul As IntPtr = IntPtr.Zero
        Try
            ' Loading by full path checks the copy in the application folder and its four exports.
            ' The round trip below goes through the Declare statements, which the runtime loads on
            ' its own.
            modul = LoadLibrary(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "bcmcrypt.dll"))
            If modul = IntPtr.Zero Then Return False
            For Each functie In {"aesencstr", "aesdecstr", "desencstr", "desdecstr"}
                If GetProcAddress(modul, functie) = IntPtr.Zero Then Return False
            Next
            Const textTest As String = "PRIRATIA SAFT"
            ' Passes only if decrypting the encrypted test text gives back the same text.
            Return AESDecStr(AESEncStr(textTest, "bcmcrypt"), "bcmcrypt") = textTest
        Catch ex As Exception
            WriteDebugLog($"Test bcmcrypt.dll: {ex.GetType().Name}: {ex.Message}")
            Return False
        Finally
            ' The handle is freed on every path, including a failed export lookup.
            If modul <> IntPtr.Zero Then FreeLibrary(modul)
        End Try
    End Function
End Class
