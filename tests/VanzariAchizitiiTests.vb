Imports Npgsql

Public Class VanzariAchizitiiTests

    Public Sub New()
        ReseteazaBaza()
    End Sub

    ''' <summary>
    ''' Checkbox names for the sales and purchases modules, which are run together so that both
    ''' command sections are created.
    ''' </summary>
    Private Shared ReadOnly Module_ As String() = {"chkVanzari", "chkAchizitii"}

    <Fact>
    Public Sub ProcesareaIncarcaVanzarileAchizitiileSiCreeazaComenzile()
        Dim folder = FolderDate()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, Module_)

        ' February holds two sales invoices; with F002 at 2000 and no VAT, as checked below, the
        ' other invoice carries the remaining 500 of base and all 95 of VAT.
        Assert.Equal("2|2500.00|95.00", Sql($"SELECT concat_ws('|', ""NR_FACTURI"", ""BAZA"", ""TVA"") FROM {Tabel("N.DT.SAFT.1")} WHERE ""LUNA"" = '202502'"))
        Assert.Equal("Kunde GmbH|2000.00|0.00", Sql($"SELECT concat_ws('|', ""CLIENT"", ""BAZA"", ""TVA"") FROM {Tabel("N.DT.SAFT.2")} WHERE ""NR"" = 'F002'"))
        Assert.Equal("A002|Lieferant AG|190.00", Sql($"SELECT concat_ws('|', ""NR"", ""FURNIZOR"", ""TVA_AUTOLICHIDAT"") FROM {Tabel("N.DT.SAFT.3")}"))
        Assert.Equal(3L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("O.DT.SAFT.1")}")))
        ' The repeated number A001 of supplier S1 stays two invoices.
        Assert.Equal(2L, CLng(Sql($"SELECT COUNT(*) FROM {Tabel("O.DT.SAFT.2")} WHERE ""NR"" = 'A001'")))
        Assert.Contains("[CREAT] N.DT.SAFT.CMD.1", f.txtLog.Text)
        Assert.Contains("[CREAT] O.DT.SAFT.CMD.1", f.txtLog.Text)
        ' The first row of the created sales command section holds a statement that clears section
        ' N.JV.
        Assert.Contains("DELETE FROM [N.JV];", CStr(Sql($"SELECT command FROM {Tabel("N.DT.SAFT.CMD.1")} WHERE id = 1")))
        ' The first run records two successful COMENZI_DOSAR events, and the same count is
        ' asserted after the second run, so that run must add none.
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'COMENZI_DOSAR' AND rezultat = 'OK'")))

        ' Again, after the sales command was edited in the dossier: it stays, the other is up to date.
        Sql($"UPDATE {Tabel("N.DT.SAFT.CMD.1")} SET command = 'SELECT 1' WHERE id = 1")
        Proceseaza(f, folder, Module_)
        ' The edited sales command is reported as untouched and keeps its text, while the
        ' unchanged purchases command is only reported as up to date.
        Assert.Contains("[NEATINS] N.DT.SAFT.CMD.1", f.txtLog.Text)
        Assert.Contains("[OK] la zi: O.DT.SAFT.CMD.1", f.txtLog.Text)
        Assert.Equal("SELECT 1", Sql($"SELECT command FROM {Tabel("N.DT.SAFT.CMD.1")} WHERE id = 1"))
        Assert.Equal(2L, CLng(Sql("SELECT COUNT(*) FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'COMENZI_DOSAR' AND rezultat = 'OK'")))
    End Sub

    <Fact>
    Public Sub FaraJurnalulDeVanzariComandaDePreluareSeSare()
        Dim f = FormularConectat("admin", "admin123", "B2")
        Proceseaza(f, FolderDate(), {"chkVanzari"})
        ' Dossier B2 has no N.JV section, so the sales command is skipped with that reason and no
        ' structure row is added for it.
        Assert.Contains("[SARIT] N.DT.SAFT.CMD.1 - dosarul nu are sectiunea N.JV", f.txtLog.Text)
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM audit_b2.structure WHERE sectioncode = 'N.DT.SAFT.CMD.1'")))
    End Sub

    <Fact>
    Public Sub OBlocarePeStructuraAnuleazaComenzileCuOSinguraLinie()
        Dim folder = FolderDate()
        Dim f = FormularConectat("admin", "admin123", "A1")
        Proceseaza(f, folder, {"chkVanzari"})
        ' Dropping the command table and its structure row forces the next run to create the
        ' section again.
        Sql($"DROP TABLE {Tabel("N.DT.SAFT.CMD.1")}; DELETE FROM audit_a1.structure WHERE sectioncode = 'N.DT.SAFT.CMD.1'")

        ' A second connection holds an exclusive lock on audit_a1.structure inside an open
        ' transaction during the run; disposing the uncommitted transaction releases the lock.
        Using blocare As New NpgsqlConnection(ConexiuneStub)
            blocare.Open()
            Using tx = blocare.BeginTransaction()
                Using cmd As New NpgsqlCommand("LOCK TABLE audit_a1.structure IN EXCLUSIVE MODE", blocare, tx)
                    cmd.ExecuteNonQuery()
                End Using
                Proceseaza(f, folder, {"chkVanzari"})
            End Using
        End Using
        Dim linii = f.txtLog.Lines.Where(Function(l) l.Contains("[SARIT]")).ToList()
        ' The blocked run logs exactly one skip line, which names module N and an open section,
        ' and it creates no structure row.
        Assert.Single(linii)
        Assert.Contains("[SARIT] N - o sectiune din dosar este deschisa", linii(0))
        Assert.Equal(0L, CLng(Sql("SELECT COUNT(*) FROM audit_a1.structure WHERE sectioncode = 'N.DT.SAFT.CMD.1'")))
    End Sub

End Class
