' Times a processing run split into numbered stages. The constructor starts a total stopwatch and
' opens stage 0, each MarcheazaEtapa call closes the open stage and opens the next, and
' Finalizeaza closes the last one and stops the clock. InregistreazaCalcul adds computation time,
' CPU time and peak memory to whichever stage is open, and MemorieMaxima can supply that memory
' figure through the Windows psapi call. Records are kept in call order, so a stage number met
' again gets a second record; EtapeCumulate merges them by number and feeds both the text summary
' in Rezumat and the CSV written by ScrieCsv. Mutating calls share one lock.
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Masoara durata fiecarei etape a procesarii, grupeaza etapele pe module,
''' calculeaza timpul total si ofera un raport cu duratele in secunde.
''' </summary>
Friend Class DurateProcesare

    ''' <summary>
    ''' One record per opened stage; Durata is wall time accumulated by Inchide, while Calcul,
    ''' Procesor and MemorieMaxBytes change only through InregistreazaCalcul.
    ''' </summary>
    Friend Class Etapa
        Public Nr As Integer
        Public Denumire As String
        Public Modul As String
        ''' <summary>True pentru etapele care incarca tabele in baza SQL de dosar.</summary>
        Public IncarcareDosar As Boolean
        Public Durata As TimeSpan
        ''' <summary>Partea din durata care reprezinta calculul etapei.</summary>
        Public Calcul As TimeSpan
        Public Procesor As TimeSpan
        Public MemorieMaxBytes As Long
    End Class

    ''' <summary>
    ''' Runs from construction until Finalizeaza and is the source of Total.
    ''' </summary>
    Private ReadOnly _swTotal As New Stopwatch
    ''' <summary>
    ''' Measures only the open stage: Deschide restarts it, and Inchide adds its reading to the
    ''' record and resets it.
    ''' </summary>
    Private ReadOnly _swEtapa As New Stopwatch
    ''' <summary>
    ''' Holds records in opening order, including repeated stage numbers.
    ''' </summary>
    Private ReadOnly _etape As New List(Of Etapa)
    ''' <summary>
    ''' Set to Nothing by Finalizeaza, after which InregistreazaCalcul returns without recording.
    ''' </summary>
    Private _curenta As Etapa
    Private ReadOnly _blocare As New Object()

    Public ReadOnly Inceput As Date = Date.Now
    Public Sfarsit As Date

    ' Etapele care incarca tabele in baza SQL de dosar.
    Private Shared ReadOnly EtapeIncarcareDosar As New HashSet(Of Integer) From {
        6, 7, 10, 13, 14, 17, 18, 21, 22, 23,
        26, 27, 28, 31, 32, 33, 34, 38, 42}


    ''' <summary>Grupeaza etapele pe modulele afisate in tabelul de bord.</summary>
    Friend Shared Function ModulEtapa(nr As Integer) As String
        ' For example, ModulEtapa(12) falls in 11 To 14 and returns "Clienti"; any number below 0
        ' or above 46 reaches Case Else.
        Select Case nr
            Case 0 : Return "Pregatire"
            Case 1, 2 : Return "Extragere SAF-T"
            Case 3 To 7 : Return "Balante"
            Case 8 To 10 : Return "Registru jurnal"
            Case 11 To 14 : Return "Clienti"
            Case 15 To 18 : Return "Furnizori"
            Case 19 To 23 : Return "Vanzari"
            Case 24 To 28 : Return "Cumparari"
            Case 29 To 38 : Return "Plati / incasari, cashflow, decontari"
            Case 39 To 42 : Return "Taxe (TVA)"
            Case 43 To 45 : Return "Analize, anomalii, riscuri"
            Case 46 : Return "Fisiere Excel"
            Case Else : Return "Index rapoarte"
        End Select
    End Function

    ''' <summary>
    ''' The total clock starts before stage 0 opens, so preparation time is included in Total.
    ''' </summary>
    Public Sub New()
        _swTotal.Start()
        Deschide(0, "Pregatire procesare (verificari, structura dosarului)")
    End Sub

    Private Sub Deschide(nr As Integer, denumire As String)
        ' Blank names become "Etapa n", so stage 9 with Nothing becomes "Etapa 9". Module and
        ' dosar-loading flag are derived from the number here.
        _curenta = New Etapa With {
            .Nr = nr,
            .Denumire = If(String.IsNullOrWhiteSpace(denumire), $"Etapa {nr}", denumire.Trim),
            .Modul = ModulEtapa(nr),
            .IncarcareDosar = EtapeIncarcareDosar.Contains(nr)}
        _etape.Add(_curenta)
        ' Restart zeroes the stage clock so the new record starts from nothing.
        _swEtapa.Restart()
    End Sub

    Private Sub Inchide()
        ' The reading is added to the open record, and the reset means a second Inchide with no
        ' Deschide in between adds nothing.
        If _curenta IsNot Nothing Then _curenta.Durata += _swEtapa.Elapsed
        _swEtapa.Reset()
    End Sub

    ''' <summary>
    ''' Marcheaza inceputul unei noi etape, de exemplu din
    ''' BgWorkerCuDurate.ReportProgress(nr, denumire). Daca apelul repeta etapa
    ''' curenta nu produce nimic.
    ''' </summary>
    Public Sub MarcheazaEtapa(nr As Integer, denumire As String)
        SyncLock _blocare
            ' A repeated number, such as two reports of 12, keeps the current stage running
            ' instead of splitting it; any different number, even a smaller one, opens a new
            ' record.
            If _curenta IsNot Nothing AndAlso _curenta.Nr = nr Then Return
            ' The open stage must be closed before Deschide replaces _curenta, or its elapsed time
            ' would be lost.
            Inchide()
            Deschide(nr, denumire)
        End SyncLock
    End Sub

    ''' <summary>Cumuleaza in etapa curenta calculul, timpul de procesor si memoria maxima.</summary>
    Public Sub InregistreazaCalcul(durata As TimeSpan, procesor As TimeSpan, memorieMaxBytes As Long)
        SyncLock _blocare
            If _curenta Is Nothing Then Return
            ' Durations sum across calls while memory keeps the largest value seen, so 300 MB
            ' followed by 200 MB leaves 300 MB.
            _curenta.Calcul += durata
            _curenta.Procesor += procesor
            _curenta.MemorieMaxBytes = Math.Max(_curenta.MemorieMaxBytes, memorieMaxBytes)
        End SyncLock
    End Sub

    Public Sub Finalizeaza()
        SyncLock _blocare
            ' Closes the last stage. Once _swTotal stops, Total no longer grows.
            Inchide()
            _curenta = Nothing
            _swTotal.Stop()
            Sfarsit = Date.Now
        End SyncLock
    End Sub

    Public ReadOnly Property Total As TimeSpan
        Get
            Return _swTotal.Elapsed
        End Get
    End Property

    ''' <summary>Cumuleaza etapele repetate (procesare anuala cu mai multi ani), in ordinea crescatoare a numarului.</summary>
    Public Function EtapeCumulate() As List(Of Etapa)
        Dim rez As New List(Of Etapa)
        ' Records sharing a number are merged, so two stage-12 records of 3 s and 5 s yield one of
        ' 8 s. Name, module and flag come from the first record, and memory is the maximum.
        For Each g In _etape.GroupBy(Function(x) x.Nr).OrderBy(Function(x) x.Key)
            rez.Add(New Etapa With {
                .Nr = g.Key,
                .Denumire = g.First.Denumire,
                .Modul = g.First.Modul,
                .IncarcareDosar = g.First.IncarcareDosar,
                .Durata = TimeSpan.FromTicks(g.Sum(Function(x) x.Durata.Ticks)),
                .Calcul = TimeSpan.FromTicks(g.Sum(Function(x) x.Calcul.Ticks)),
                .Procesor = TimeSpan.FromTicks(g.Sum(Function(x) x.Procesor.Ticks)),
                .MemorieMaxBytes = g.Max(Function(x) x.MemorieMaxBytes)})
        Next
        Return rez
    End Function

    Friend Shared Function Format(t As TimeSpan) As String
        ' Hours are floored from TotalHours so whole days fold into hours: 2 h 5 min 3 s gives "2
        ' h 05 min 03 s", 95 s gives "1 min 35 s", 4.26 s gives "4.3 s" with the current culture's
        ' decimal separator.
        If t.TotalHours >= 1 Then Return $"{CInt(Math.Floor(t.TotalHours))} h {t.Minutes:00} min {t.Seconds:00} s"
        If t.TotalMinutes >= 1 Then Return $"{t.Minutes} min {t.Seconds:00} s"
        Return $"{t.TotalSeconds:0.0} s"
    End Function

    ''' <summary>Linii pentru fereastra Informatii despre procesare.</summary>
    Public Function Rezumat(moduleNebifate As IEnumerable(Of String)) As List(Of String)
        Dim rez As New List(Of String)
        Dim etape = EtapeCumulate()
        ' The 1 ms floor keeps the percentage division from dividing by zero.
        Dim totalSec = Math.Max(Total.TotalSeconds, 0.001)

        rez.Add(New String("="c, 50))
        rez.Add("REZUMAT DURATA PROCESARE")
        rez.Add($"Total: {Format(Total)}  (inceput {Inceput:dd.MM.yyyy HH:mm:ss}, sfarsit {Sfarsit:HH:mm:ss})")
        rez.Add("")
        rez.Add($"  {"Modul",-40} {"Durata",14} {"% din total",12}")
        ' Modules are listed in order of their lowest stage number, not alphabetically.
        For Each grp In etape.GroupBy(Function(x) x.Modul).OrderBy(Function(x) x.Min(Function(y) y.Nr))
            Dim durata = TimeSpan.FromTicks(grp.Sum(Function(x) x.Durata.Ticks))
            ' "Pregatire" nu apare in raport cand durata e sub 1 secunda.
            If grp.Key = "Pregatire" AndAlso durata.TotalSeconds < 1 Then Continue For
            ' A module totalling 30 s in a 120 s run shows 25.0%.
            rez.Add($"  {grp.Key,-40} {Format(durata),14} {durata.TotalSeconds * 100 / totalSec,11:0.0}%")
        Next

        Dim nebifate = moduleNebifate.ToList
        If nebifate.Count > 0 Then rez.Add($"  Module nebifate: {String.Join(", ", nebifate)}")


        rez.Add("")
        rez.Add("  Cele mai lente etape:")
        Dim i = 0
        ' Stage 0 is left out, and the five longest are ranked by merged duration.
        For Each e In etape.Where(Function(x) x.Nr > 0).OrderByDescending(Function(x) x.Durata).Take(5)
            i += 1
            rez.Add($"    {i}. {e.Denumire} ({e.Modul}) - {Format(e.Durata)}")
        Next

        rez.Add("  Detaliul pe etape (calcul / incarcare in dosar, procesor, memorie): raportul Informatii despre procesare")
        Return rez
    End Function

    ''' <summary>
    ''' Raport complet al duratei procesarii, pe etape, in format CSV.
    ''' </summary>
    Public Sub ScrieCsv(cale As String)
        Dim inv = CultureInfo.InvariantCulture
        Dim sb As New StringBuilder()
        sb.AppendLine("NR_ETAPA,ETAPA,MODUL,DURATA_SEC,CALCUL_SEC,INCARCARE_DOSAR_SEC,ALTE_OPERATII_SEC,PROCESOR_SEC,MEMORIE_MAX_MB,PROCENT_DIN_TOTAL")
        Dim totalSec = Math.Max(Total.TotalSeconds, 0.001)
        ' Every text field is quoted and embedded quotes are doubled, so commas in names do not
        ' split columns.
        Dim esc = Function(s As String) As String
                      Return """" & s.Replace("""", """""") & """"
                  End Function
        For Each e In EtapeCumulate()
            ' Timpul din afara calculului e incarcare in dosar pentru etapele care
            ' incarca tabele, respectiv alte operatii pentru celelalte.
            Dim alte = Math.Max(0.0, e.Durata.TotalSeconds - e.Calcul.TotalSeconds)
            Dim dosar = If(e.IncarcareDosar, alte, 0.0)
            Dim alteOperatii = If(e.IncarcareDosar, 0.0, alte)
            sb.AppendLine(String.Join(",", {
                e.Nr.ToString(inv), esc(e.Denumire), esc(e.Modul),
                e.Durata.TotalSeconds.ToString("0.00", inv),
                e.Calcul.TotalSeconds.ToString("0.00", inv),
                dosar.ToString("0.00", inv),
                alteOperatii.ToString("0.00", inv),
                e.Procesor.TotalSeconds.ToString("0.00", inv),
                (e.MemorieMaxBytes / 1048576.0).ToString("0.0", inv),
                (e.Durata.TotalSeconds * 100 / totalSec).ToString("0.00", inv)}))
        Next
        ' UTF8Encoding(True) writes a byte order mark. Any existing file at the path is
        ' overwritten.
        File.WriteAllText(cale, sb.ToString(), New UTF8Encoding(True))
    End Sub


    ''' <summary>Memoria maxima (peak working set) a procesului, in octeti; 0 daca nu se poate citi.</summary>
    Friend Shared Function MemorieMaxima(p As Process) As Long
        ' Any exception, such as being refused the process handle, is swallowed, and the function
        ' returns 0.
        Try
            Dim m As New PROCESS_MEMORY_COUNTERS
            ' The native call expects the size field filled in first. The UIntPtr fields make that
            ' size differ between 32-bit and 64-bit processes.
            m.StructSize = CUInt(Marshal.SizeOf(GetType(PROCESS_MEMORY_COUNTERS)))
            If GetProcessMemoryInfo(p.Handle, m, m.StructSize) Then Return CLng(m.PeakWorkingSetSize.ToUInt64)
        Catch
        End Try
        Return 0
    End Function

    ''' <summary>
    ''' Sequential layout keeps the field order identical to the native structure so marshaling
    ''' lines up.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure PROCESS_MEMORY_COUNTERS
        Public StructSize As UInteger
        Public PageFaultCount As UInteger
        Public PeakWorkingSetSize As UIntPtr
        Public WorkingSetSize As UIntPtr
        Public QuotaPeakPagedPoolUsage As UIntPtr
        Public QuotaPagedPoolUsage As UIntPtr
        Public QuotaPeakNonPagedPoolUsage As UIntPtr
        Public QuotaNonPagedPoolUsage As UIntPtr
        Public PagefileUsage As UIntPtr
        Public PeakPagefileUsage As UIntPtr
    End Structure
''' <summary>
''' The structure is passed ByRef so the native call can fill its counters in place.
''' </summary>
<DllImport("psapi.dll", SetLastError:=True)>
Private Shared Function GetProcessMemoryInfo(hProcess As IntPtr, ByRef counters As PROCESS_MEMORY_COUNTERS, size As UInteger) As Boolean
End Function
End Class
