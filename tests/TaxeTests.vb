''' <summary>
''' These tests check that running only the tax module for dossier A1 fills the VAT analysis tables,
''' and that the ledger-versus-invoice check reacts to changed amounts. Each test starts from the
''' database reset done in the constructor, logs in, runs the processing, and then queries the
''' generated section tables through Tabel and Sql. The second test edits the January SAF-T file
''' before the run, so its expected differences come only from those edits.
''' </summary>
Public Class TaxeTests

    Public Sub New()
        ReseteazaBaza()
    End Sub

    <Fact>
    Public Sub ProcesareaIncarcaSituatiaSiDeclaratiileTva()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, FolderDate(), {"chkTaxe"})

        Dim situatie = Tabel("K.DT.SAFT.1")
        Assert.Equal("1300.00|250.00|2", Sql($"SELECT concat_ws('|', ""BAZA"", ""TVA"", ""NR_DOCUMENTE"") FROM {situatie} WHERE ""TIP"" = 'COLECTAT' AND ""COD_TVA"" = 'S19'"))
        Assert.Equal("700.00|133.00", Sql($"SELECT concat_ws('|', ""BAZA"", ""TVA"") FROM {situatie} WHERE ""TIP"" = 'DEDUCTIBIL' AND ""COD_TVA"" = 'S19'"))
        Assert.Equal(8L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("K.DT.SAFT.2")}")))
        Assert.Equal(136D, CDec(Sql($"SELECT ""TVA"" FROM {Tabel("K.DT.SAFT.D300")} WHERE ""DENUMIRE"" = 'TVA de plata'")))
        Assert.Equal("L|DE|DE123|2000.00", Sql($"SELECT concat_ws('|', ""TIP"", ""TARA"", ""COD_TVA_PARTENER"", ""BAZA"") FROM {Tabel("K.DT.SAFT.D390")} WHERE ""PARTENER"" = 'Kunde GmbH'"))
        Assert.Equal("UE|TAXARE INVERSA", Sql($"SELECT concat_ws('|', ""ZONA"", ""REGIM"") FROM {Tabel("K.DT.SAFT.OPERATII")} WHERE ""NR"" = 'A002'"))
        Assert.Equal("F003|95.00", Sql($"SELECT concat_ws('|', ""NR"", ""TVA_NEEXIGIBIL"") FROM {Tabel("K.DT.SAFT.EXIG.FACTURI")}"))
        ' Every row of the ledger-versus-invoice check must balance on unchanged data; the second
        ' test breaks this on purpose.
        Assert.Equal(0L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("K.DT.SAFT.VERIF")} WHERE ""DIFERENTA"" <> 0")))
        Dim anomalii = Tabel("K.DT.SAFT.ANOMALII")
        ' F004 is flagged because its VAT does not match base times rate; StartsWith allows
        ' further text after that reason.
        Assert.StartsWith("TVA diferit de baza x cota", CStr(Sql($"SELECT ""PROBLEMA"" FROM {anomalii} WHERE ""NR"" = 'F004'")))
        ' F005 uses the code X99, which the tax table does not have.
        Assert.Equal("X99|cod TVA inexistent in tabela de coduri", Sql($"SELECT concat_ws('|', ""COD_TVA"", ""PROBLEMA"") FROM {anomalii} WHERE ""NR"" = 'F005'"))
        Assert.Contains("Raport de analiza TVA", CStr(Sql($"SELECT txt FROM {Tabel("K.DT.SAFT.1.1")} WHERE id = 1")))
    End Sub

    <Fact>
    Public Sub VerificareaArataDiferentaCandContabilitateaDifereDeFacturi()
        Dim folder = FolderDate()
        Dim ianuarie = Path.Combine(folder, "D406_RO100_202501.xml")
        ' The ledger books 10 more VAT and 10 less revenue for F001 than the invoice says.
        File.WriteAllText(ianuarie, File.ReadAllText(ianuarie).
            Replace("<SourceDocumentID>F001</SourceDocumentID><CreditAmount><Amount>190.00", "<SourceDocumentID>F001</SourceDocumentID><CreditAmount><Amount>200.00").
            Replace("<SourceDocumentID>F001</SourceDocumentID><CreditAmount><Amount>1000.00", "<SourceDocumentID>F001</SourceDocumentID><CreditAmount><Amount>990.00"))
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, {"chkTaxe"})

        Dim verif = Tabel("K.DT.SAFT.VERIF")
        ' Each difference is the invoice side minus the ledger side: VAT 190 minus the booked 200
        ' gives -10, revenue 1000 minus the booked 990 gives 10, and deductible VAT, left
        ' untouched, gives 0.
        Assert.Equal(-10D, CDec(Sql($"SELECT ""DIFERENTA"" FROM {verif} WHERE ""VERIFICARE"" LIKE 'TVA colectat%'")))
        Assert.Equal(10D, CDec(Sql($"SELECT ""DIFERENTA"" FROM {verif} WHERE ""VERIFICARE"" LIKE 'Baza vanzarilor%'")))
        Assert.Equal(0D, CDec(Sql($"SELECT ""DIFERENTA"" FROM {verif} WHERE ""VERIFICARE"" LIKE 'TVA deductibil%'")))
    End Sub

End Class
