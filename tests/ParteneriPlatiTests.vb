''' <summary>
''' Checks that processing the sample files loads the client, supplier, payment and settlement
''' sections of dossier A1, and that a user without write rights on the payments group gets none of
''' the payment sections.
''' </summary>
Public Class ParteneriPlatiTests

    Public Sub New()
        ReseteazaBaza()
    End Sub

    <Fact>
    Public Sub ProcesareaIncarcaClientiiFurnizoriiPlatileSiDecontarile()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, FolderDate(), {"chkClienti", "chkFurnizori", "chkPlati"})

        ' For the client, SFD = SID + RULAJ_DEBIT − RULAJ_CREDIT: 2000 + 2264 − 1190 = 3074; for
        ' the supplier, SFC = 1500 − 695 + 833 = 1638.
        Assert.Equal("2000.00|2264.00|1190.00|3074.00", Sql($"SELECT concat_ws('|', ""SID"", ""RULAJ_DEBIT"", ""RULAJ_CREDIT"", ""SFD"") FROM {Tabel("H.DT.SAFT.1")} WHERE ""CLIENT"" = 'Client Unu SRL'"))
        Assert.Equal("1500.00|695.00|833.00|1638.00", Sql($"SELECT concat_ws('|', ""SIC"", ""RULAJ_DEBIT"", ""RULAJ_CREDIT"", ""SFC"") FROM {Tabel("J.DT.SAFT.1")} WHERE ""FURNIZOR"" = 'Furnizor Unu SRL'"))
        ' The note is stored as RTF text with a table row for each client.
        Dim nota = CStr(Sql($"SELECT txt FROM {Tabel("H.DT.SAFT.1.1")} WHERE id = 1"))
        Assert.StartsWith("{\rtf1", nota)
        Assert.Contains("\intbl Client Unu SRL\cell", nota)
        ' Receipts total 1190, matching the client credit turnover, and payments total 695,
        ' matching the supplier debit turnover.
        Assert.Equal("1190.00|695.00", Sql($"SELECT concat_ws('|', SUM(""INCASARI""), SUM(""PLATI"")) FROM {Tabel("I.DT.SAFT.1")}"))
        Assert.Equal(3L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("I.DT.SAFT.2")}")))
        Assert.Equal("9905.00", Sql($"SELECT ""SOLD_FINAL"" FROM {Tabel("I.DT.SAFT.CASHFLOW")} WHERE ""LUNA"" = '202503' AND ""CONT"" = '5121'").ToString())
        ' F001 was paid in full; F003 has no payment and keeps its whole total as REST.
        Dim decontari = Tabel("H.DT.SAFT.DECONTARI")
        ' F001 was settled after 10 days with nothing left to pay.
        Assert.Equal("1190.00|10|0.00", Sql($"SELECT concat_ws('|', ""SUMA"", ""ZILE"", ""REST"") FROM {decontari} WHERE ""NR_FACTURA"" = 'F001'"))
        Assert.Equal("0.00|595.00", Sql($"SELECT concat_ws('|', ""SUMA"", ""REST"") FROM {decontari} WHERE ""NR_FACTURA"" = 'F003'"))
        Assert.Equal(2L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("J.DT.SAFT.DECONTARI")}")))
    End Sub

    <Fact>
    Public Sub FaraDreptPeGrupulIPlatileNuSeIncarca()
        Dim f = FormularConectat("auditor", "auditor123", "A1")
        ' The missing right is logged when the dossier is selected, before any processing runs.
        Assert.Contains("[ACCES] Plati / incasari: fara drept de scriere", f.txtLog.Text)
        Proceseaza(f, FolderDate(), {"chkClienti", "chkFurnizori"})

        Assert.Equal(2L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("H.DT.SAFT.1")}")))
        ' After the run, no I.DT.SAFT section exists in the dossier structure.
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM audit_a1.structure WHERE sectioncode LIKE 'I.DT.SAFT%'")))
    End Sub

End Class
