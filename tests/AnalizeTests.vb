''' <summary>
''' Runs the processing job on the sample SAF-T files against a freshly reset stub database and
''' checks what it writes into dossier A1: the B.5.1 materiality worksheet, the anomaly summary and
''' its detail sections, the risk table and the Excel output. The later tests run the job twice on
''' one form and change data in between, to see what a second run keeps, empties or adds. Tables are
''' read through Tabel, which resolves a section code to its tbl_&lt;id&gt;.
''' </summary>
Public Class AnalizeTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test starts from the reloaded stub
    ''' database.
    ''' </summary>
    Public Sub New()
        ReseteazaBaza()
    End Sub

    ''' <summary>
    ''' These are the names of every module checkbox; Proceseaza ticks only the names it is given.
    ''' </summary>
    Private Shared ReadOnly Toate As String() = {"chkBalante", "chkRJ", "chkClienti", "chkFurnizori", "chkVanzari", "chkAchizitii", "chkPlati", "chkTaxe"}

    ''' <summary>
    ''' Joins An_curent by row number, with '-' for nulls, so a single string comparison covers
    ''' every row of B.5.1.
    ''' </summary>
    Private Shared Function B51() As String
        Return CStr(Sql($"SELECT string_agg(COALESCE(""An_curent""::text, '-'), '|' ORDER BY ""Nr"") FROM {Tabel("B.5.1")}"))
    End Function

    <Fact>
    Public Sub ProcesareaCompletaCalculeazaMaterialitateaAnomaliileRiscurileSiFisiereleExcel()
        ' The risk threshold is set on the folder that holds SAFT.RISCURI.
        Sql("INSERT INTO audit_a1.structure (sectioncode, sectionname, sectiontype, parent, threshold) VALUES ('SAFT', 'Date SAFT', 1, 0, 150)")
        Dim folder = FolderDate()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, Toate, excel:=True)

        ' These are the three B.5.1 rows in Nr order.
        Assert.Equal("15302.00|3900.00|2100.00", B51())
        Dim sinteza = Tabel("SAFT.ANOMALII")
        Assert.Equal("001|002|003|004", Sql($"SELECT string_agg(""COD"", '|' ORDER BY ""COD"") FROM {sinteza}"))
        Assert.Equal(100D, CDec(Sql($"SELECT ""VALOARE"" FROM {sinteza} WHERE ""COD"" = '002'")))
        Assert.Equal("T4", Sql($"SELECT DISTINCT ""NR"" FROM {Tabel("SAFT.ANOMALII.001")}"))
        Assert.Equal("A999", Sql($"SELECT ""DOCUMENT"" FROM {Tabel("SAFT.ANOMALII.004")}"))
        Assert.Equal(2L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("SAFT.ANOMALII.003")}")))
        Assert.Equal("Anomalii:RIDICAT|Balante:MEDIU|Decontari:RIDICAT|Registru jurnal:SCAZUT|TVA:SCAZUT",
                     Sql($"SELECT string_agg(""ZONA"" || ':' || ""NIVEL"", '|' ORDER BY ""ZONA"") FROM {Tabel("SAFT.RISCURI")}"))
        ' The output folder name carries the CUI RO100 that Proceseaza types in.
        Dim an = Path.Combine(folder, "RO100_date_2025")
        For Each modul In {"Balante", "RegistruJurnal", "Clienti", "Furnizori", "Vanzari", "Cumparari", "PlatiIncasari", "TVA", "Analize"}
            Dim xlsx = Path.Combine(an, $"RO100_{modul}.xlsx")
            Assert.True(File.Exists(xlsx), xlsx)
            ' An xlsx file is a zip package, so the "PK" signature shows a real workbook was
            ' written rather than an empty file.
            Assert.Equal("PK", Text.Encoding.ASCII.GetString(File.ReadAllBytes(xlsx), 0, 2))
        Next
        Assert.DoesNotContain("EROARE", f.txtLog.Text)
    End Sub

    <Fact>
    Public Sub ORulareUlterioaraPastreazaB51GoloesteAnomaliaDisparutaSiFaraExcelNuScrieXlsx()
        Dim folder = FolderDate()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, {"chkRJ"}, excel:=True)
        ' The first run, with Excel on, must produce files; otherwise the empty check at the end
        ' would prove nothing.
        Assert.NotEmpty(Directory.GetFiles(folder, "*.xlsx", SearchOption.AllDirectories))
        For Each xlsx In Directory.GetFiles(folder, "*.xlsx", SearchOption.AllDirectories)
            File.Delete(xlsx)
        Next
        ' An auditor entered a value of his own; the payment to A999 is booked on invoice A001 instead.
        Sql($"UPDATE {Tabel("B.5.1")} SET ""An_curent"" = 123 WHERE ""Nr"" = 10")
        Dim februarie = Path.Combine(folder, "D406_RO100_202502.xml")
        File.WriteAllText(februarie, File.ReadAllText(februarie).Replace("A999", "A001"))

        ' The second run leaves Excel off by default, and a message box mentioning worksheet B.5.1
        ' is expected.
        Dim mesaje = Proceseaza(f, folder, {"chkRJ"})
        Assert.Contains(mesaje, Function(m) m.Contains("Foaia de lucru B.5.1"))
        ' The hand-entered 123 survives in place of the computed 15302.00, and the other rows keep
        ' their values.
        Assert.Equal("123.00|3900.00|2100.00", B51())
        ' Anomaly 004 leaves the summary, but its detail section keeps a row whose INFORMATIE says
        ' the anomaly no longer appears.
        Assert.Equal("001|002|003", Sql($"SELECT string_agg(""COD"", '|' ORDER BY ""COD"") FROM {Tabel("SAFT.ANOMALII")}"))
        Assert.StartsWith("Anomalia nu mai apare", CStr(Sql($"SELECT ""INFORMATIE"" FROM {Tabel("SAFT.ANOMALII.004")}")))
        Assert.Empty(Directory.GetFiles(folder, "*.xlsx", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub OAnomalieAparutaDupaOSintezaFaraRanduriSeIncarcaCuCodulScris()
        Dim folder = FolderDate()
        ' Removing the February and March files leaves January as the only month in both runs.
        File.Delete(Path.Combine(folder, "D406_RO100_202502.xml"))
        File.Delete(Path.Combine(folder, "D406_RO100_202503.pdf"))
        Dim ianuarie = Path.Combine(folder, "D406_RO100_202501.xml")
        Dim original = File.ReadAllText(ianuarie)
        ' Note T4 balanced at 90 (and account 628 declared so): January alone then has no anomaly.
        File.WriteAllText(ianuarie, original.Replace("<Amount>100.00</Amount></DebitAmount>", "<Amount>90.00</Amount></DebitAmount>").
                                             Replace("<ClosingDebitBalance>100.00<", "<ClosingDebitBalance>90.00<"))
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, {"chkRJ"})
        ' With T4 balanced, the first run leaves the anomaly summary with no rows.
        Assert.Equal(0L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("SAFT.ANOMALII")}")))

        ' Restoring the 100.00 amounts brings back the unbalanced note.
        File.WriteAllText(ianuarie, original)
        Proceseaza(f, folder, {"chkRJ"})
        ' The row loaded into the previously empty summary must carry both code 001 and its
        ' description.
        Assert.Equal("001|Note contabile neechilibrate (debit diferit de credit)",
                     Sql($"SELECT concat_ws('|', ""COD"", ""ANOMALIE"") FROM {Tabel("SAFT.ANOMALII")}"))
    End Sub

End Class
