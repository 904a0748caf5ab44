' Finds a working Python 3 executable once and caches its path for the rest of the process.
' Candidati collects existing python.exe paths in priority order: the process, machine and user
' PATH, then the PythonCore registry keys, then fixed versioned folders. Cauta tests each
' candidate by running it. It prefers the first one that can import pandas, numpy and xlsxwriter,
' then the first plain Python 3, and falls back to the bare "python" command. EsteScurtaturaStore
' is independent and lets callers classify a failed launch.
Imports Microsoft.Win32
Imports System.IO

''' <summary>
''' Localizeaza o instalare Python functionala (PATH, Registry, directoare standard),
''' evitand alias-urile Windows Store.
''' </summary>
Friend Module PythonLocal

    Private ReadOnly _blocare As New Object
    ''' <summary>
    ''' Nothing means the search has not run yet. It is read and written only under _blocare.
    ''' </summary>
    Private _cale As String

    ''' <summary>
    ''' Both scripts print the major version so that Ruleaza accepts only Python 3. The full script
    ''' also fails if any of the three libraries is missing.
    ''' </summary>
    Const TEST_COMPLET = "import sys, pandas, numpy, xlsxwriter; print(sys.version_info[0])"
    Const TEST_MINIM = "import sys; print(sys.version_info[0])"

    ''' <summary>
    ''' Returneaza calea executabilului Python (cel mai bun candidat gasit).
    ''' Determinarea se face o singura data, in cache.
    ''' Returneaza simplul "python" (comanda din PATH) doar in cazul foarte putin
    ''' probabil in care NICIUN candidat concret nu exista.
    ''' </summary>
    Friend Function Cale(Optional log As Action(Of String) = Nothing) As String
        ' Concurrent first callers wait here, so the slow search runs once. Cauta never returns
        ' Nothing, so later callers get the cached path and their log callback is not used.
        SyncLock _blocare
            If _cale Is Nothing Then _cale = Cauta(log)
            Return _cale
        End SyncLock
    End Function

    ''' <summary>
    ''' True daca pornirea unui executabil Python a esuat deoarece redirectioneaza
    ''' catre App execution alias-ul Windows Store - cand lipseste instalarea reala.
    ''' </summary>
    Friend Function EsteScurtaturaStore(exitCode As Integer, stderr As String) As Boolean
        ' Exit code 9009 alone counts as a Store redirect. Otherwise it is one only if stderr
        ' mentions Microsoft Store, in any letter case.
        If exitCode = 9009 Then Return True
        Return stderr IsNot Nothing AndAlso stderr.IndexOf("Microsoft Store", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ' -------------------------------------------------------------------------

    Private Function Cauta(log As Action(Of String)) As String
        Dim candidati = PythonLocal.Candidati()
        Dim backup As String = Nothing

        For Each exe In candidati
            ' Each candidate may be launched twice. The minimal test runs only until a backup
            ' exists. Example: A lacks pandas but prints 3, so it becomes the backup. B passes the
            ' full test and is returned even though A came first.
            If Ruleaza(exe, TEST_COMPLET) Then
                If log IsNot Nothing Then log($"Python folosit: {exe}")
                Return exe
            End If
            If backup Is Nothing AndAlso Ruleaza(exe, TEST_MINIM) Then backup = exe
        Next

        If backup IsNot Nothing Then
            If log IsNot Nothing Then log($"Python folosit (fara toate bibliotecile verificate): {backup}")
            Return backup
        End If

        ' Reached when no candidate printed 3. The bare command then relies on whatever PATH
        ' resolves at launch time.
        If log IsNot Nothing Then log($"Python: niciun candidat valid dintre {candidati.Count}; se foloseste comanda python")
        Return "python"
    End Function

    Private Function EsteFolderStore(dir As String) As Boolean
        ' Paths under WindowsApps are rejected because they hold the Store aliases, not real
        ' installs.
        Return dir.IndexOf("\Microsoft\WindowsApps", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

    ''' <summary>
    ''' Enumera executabilele Python candidat din
    ''' PATH, Registry si directoare standard (%LOCALAPPDATA%\Programs..., C:\Python312).
    ''' </summary>
    Private Function Candidati() As List(Of String)
        Dim lista As New List(Of String)

        ' Trims spaces and quotes, expands variables and makes the path absolute. It skips empty
        ' paths, Store folders, missing files and case-insensitive duplicates, so the first
        ' occurrence keeps its priority. A malformed path throws and drops only that entry.
        Dim adauga As Action(Of String) =
            Sub(cale)
                Try
                    If String.IsNullOrWhiteSpace(cale) Then Return
                    Dim full = Path.GetFullPath(Environment.ExpandEnvironmentVariables(cale.Trim().Trim(""""c)))
                    If EsteFolderStore(full) OrElse Not File.Exists(full) Then Return
                    If Not lista.Any(Function(x) String.Equals(x, full, StringComparison.OrdinalIgnoreCase)) Then
                        lista.Add(full)
                    End If

                Catch
                End Try
            End Sub

        ' Each ';'-separated folder gets python.exe appended. Blank entries are ignored.
        Dim dinPath As Action(Of String) =
            Sub(cai)
                If String.IsNullOrEmpty(cai) Then Return
                For Each parte In cai.Split(";"c)
                    If String.IsNullOrWhiteSpace(parte) Then Continue For
                    Try
                        adauga(Path.Combine(Environment.ExpandEnvironmentVariables(parte.Trim().Trim(""""c)), "python.exe"))
                    Catch
                    End Try
                Next
            End Sub

        ' The process PATH is scanned first, so its entries outrank the machine and user values
        ' read next.
        dinPath(Environment.GetEnvironmentVariable("PATH"))
        Try
            dinPath(Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.Machine))
        Catch
        End Try
        Try
            dinPath(Environment.GetEnvironmentVariable("PATH", EnvironmentVariableTarget.User))
        Catch
        End Try

        ' All four hive and view combinations are tried. A missing PythonCore key moves on to the
        ' next view, and a registry error skips only that combination.
        For Each hive In {RegistryHive.CurrentUser, RegistryHive.LocalMachine}
            For Each view In {RegistryView.Registry64, RegistryView.Registry32}
                Try
                    Using baza = RegistryKey.OpenBaseKey(hive, view)
                        Using core = baza.OpenSubKey("Software\Python\PythonCore")
                            If core Is Nothing Then Continue For
                            ' Newest first by major and minor number, so "3.12" comes before "3.9".
                            For Each versiune In core.GetSubKeyNames().OrderByDescending(Function(v) Val(v.Split("."c)(0))).ThenByDescending(Function(v) Val(v.Split("."c).ElementAtOrDefault(1)))
                                ' A version without an InstallPath key is skipped. Otherwise
                                ' ExecutablePath is tried first, then python.exe under the key's
                                ' default value.
                                Using instalare = core.OpenSubKey(versiune & "\InstallPath")
                                    If instalare Is Nothing Then Continue For
                                    adauga(TryCast(instalare.GetValue("ExecutablePath"), String))
                                    Dim cale = TryCast(instalare.GetValue(""), String)
                                    If Not String.IsNullOrEmpty(cale) Then
                                        adauga(Path.Combine(cale, "python.exe"))
                                    End If
                                End Using
                            Next
                        End Using
                    End Using
                Catch
                End Try
            Next
        Next

        Dim local = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        Dim p64 = Environment.GetEnvironmentVariable("ProgramW6432")
        ' Fallback folders are used when the environment variables are absent.
        If String.IsNullOrEmpty(p64) Then p64 = "C:\Program Files"
        Dim p86 = Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        If String.IsNullOrEmpty(p86) Then p86 = "C:\Program Files (x86)"

        ' Newest tags come first, and each tag is checked in four locations.
        For Each tag In {"Python312", "Python311", "Python310"}
            adauga(Path.Combine(local, "Programs", "Python", tag, "python.exe"))
            adauga(Path.Combine("C:\", tag, "python.exe"))
            adauga(Path.Combine(p64, tag, "python.exe"))
            adauga(Path.Combine(p86, tag, "python.exe"))
        Next

        Return lista
    End Function

    ' Ruleaza exe -c cod si verifica ca iesirea este versiunea majora 3.
    Private Function Ruleaza(exe As String, cod As String) As Boolean
        Try
            Using p = Process.Start(New ProcessStartInfo() With {
                    .FileName = exe,
                    .Arguments = $"-c ""{cod}""",
                    .UseShellExecute = False,
                    .CreateNoWindow = True,
                    .RedirectStandardOutput = True,
                    .RedirectStandardError = True})
                ' Both pipes are drained asynchronously so that a full stderr buffer cannot stall
                ' the child before WaitForExit.
                Dim stdout = p.StandardOutput.ReadToEndAsync()
                p.StandardError.ReadToEndAsync()
                ' A process still running after 30 seconds is killed and treated as a failure.
                If Not p.WaitForExit(30000) Then
                    Try : p.Kill() : Catch : End Try
                    Return False
                End If
                ' Succeeds only on exit code 0 with stdout that is exactly "3" after trimming.
                Return p.ExitCode = 0 AndAlso stdout.Result.Trim() = "3"
            End Using
        Catch
            ' Any launch error, such as a missing or inaccessible file, counts as a failure.
            Return False
        End Try
    End Function

End Module
