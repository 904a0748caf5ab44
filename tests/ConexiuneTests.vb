Imports evnovia

''' <summary>
''' Checks sign-in and dossier access against the stub database: which dossiers each user sees, how
''' frmAutentificare answers a right, a wrong and a missing password, which module checkboxes a
''' dossier selection disables, and the application journal with its chain check. Every test starts
''' from a reloaded database, so the journal counts asserted here include only the rows written by
''' that test. The forms are driven through reflection helpers that call private handlers and read
''' private fields.
''' </summary>
Public Class ConexiuneTests

    ''' <summary>
    ''' The reload empties the journal, which the counts in these tests rely on.
    ''' </summary>
    Public Sub New()
        ReseteazaBaza()
    End Sub

    ''' <summary>
    ''' Keeps the text before the first space of each combo item, which is the dossier code.
    ''' </summary>
    Private Shared Function Dosare(f As frmMain) As List(Of String)
        Return f.cmbCodDosar.Items.Cast(Of Object)().Select(Function(d) d.ToString().Split(" "c)(0)).ToList()
    End Function

    <Fact>
    Public Sub ConectareaListeazaDosareleCuDreptDeScriere()
        ' The administrator sees every dossier but the template; the auditor only the one he may write.
        Assert.Equal({"A1", "B2"}, Dosare(FormularConectat("admin", "admin123")))
        Assert.Equal({"A1"}, Dosare(FormularConectat("auditor", "auditor123")))
        ' The two sign-ins above must leave exactly two successful AUTENTIFICARE rows.
        Assert.True(CType(Sql("SELECT COUNT(*) FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'AUTENTIFICARE' AND rezultat = 'OK'"), Long) = 2)
    End Sub

    <Fact>
    Public Sub AutentificareaVerificaParolaSiUtilizatorulFaraParola()
        ' Pointing the journal at the stub lets the three attempts below be counted at the end.
        JurnalAplicatii.ConnectionString = ConexiuneStub
        ' Calls BtnOk_Click directly instead of showing the dialog, so no message loop is needed,
        ' and returns the form for inspection.
        Dim incearca = Function(utilizator As String, parola As String) As frmAutentificare
                           Dim f As New frmAutentificare(ConexiuneStub)
                           CType(Camp(f, "_txtUtilizator"), TextBox).Text = utilizator
                           CType(Camp(f, "_txtParola"), TextBox).Text = parola
                           Invoca(f, "BtnOk_Click", f, EventArgs.Empty)
                           Return f
                       End Function

        Dim bun = incearca("manager", "manager123")
        Assert.Equal(DialogResult.OK, bun.DialogResult)
        ' In the stub, manager has id 2 and is not an administrator.
        Assert.Equal(2, bun.Utilizator.Id)
        Assert.False(bun.Utilizator.EsteAdmin)

        Dim gresit = incearca("manager", "altaparola")
        Assert.Null(gresit.Utilizator)
        Assert.Equal("Utilizator sau parola gresita.", CType(Camp(gresit, "_lblMesaj"), Label).Text)

        ' An account without a password is refused with its own message and logged as FARA_PAROLA,
        ' not ESUAT.
        Dim faraParola = incearca("nou", "")
        Assert.Null(faraParola.Utilizator)
        Assert.StartsWith("Utilizatorul nu are parola.", CType(Camp(faraParola, "_lblMesaj"), Label).Text)

        ' Ordering by id shows the attempts were logged in the order they were tried.
        Assert.Equal("OK,ESUAT,FARA_PAROLA", CStr(Sql("SELECT string_agg(rezultat, ',' ORDER BY id) FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'AUTENTIFICARE'")))
    End Sub

    <Fact>
    Public Sub SelectareaDosaruluiDezactiveazaModuleleFaraDrept()
        Dim f = FormularConectat("auditor", "auditor123", "A1")
        ' For auditor on A1, these four modules stay enabled, while the other four are disabled
        ' and unchecked, and their display names appear in the DOSAR_SELECTAT details.
        For Each nume In {"chkBalante", "chkRJ", "chkClienti", "chkFurnizori"}
            Assert.True(CType(Camp(f, nume), CheckBox).Enabled, nume)
        Next
        For Each nume In {"chkVanzari", "chkAchizitii", "chkPlati", "chkTaxe"}
            Assert.False(CType(Camp(f, nume), CheckBox).Enabled, nume)
            Assert.False(CType(Camp(f, nume), CheckBox).Checked, nume)
        Next
        ' Selecting A1 sets the schema audit_a1.
        Assert.Equal("audit_a1", Camp(f, "_schemaDosar"))
        Dim detalii = CStr(Sql("SELECT detalii FROM public.priratia_jurnal_aplicatii WHERE eveniment = 'DOSAR_SELECTAT' AND dosar = 'A1'"))
        Assert.Contains("""module_fara_drept"":[""Vanzari"",""Cumparari"",""Plati / incasari"",""Taxe (TVA)""]", detalii)
    End Sub

    <Fact>
    Public Sub JurnalulAratRandurileSiGasesteRandulModificat()
        Dim principal = FormularConectat("admin", "admin123", "B2")
        Assert.NotNull(Camp(principal, "_btnJurnal"))
        Dim jurnal As New frmJurnal(ConexiuneStub)
        Invoca(jurnal, "IncarcaListe")
        Invoca(jurnal, "Incarca")
        Dim randuri = CType(Camp(jurnal, "_tabel"), DataTable).Rows
        ' The grid holds every journal row, and the chain verifies before any row is altered.
        Assert.Equal(CLng(Sql("SELECT COUNT(*) FROM public.priratia_jurnal_aplicatii")), CLng(randuri.Count))
        Assert.True(JurnalAplicatii.VerificaLant().Valid)

        ' The export goes to a file that another program holds open: the status line says so.
        Dim cale = Path.Combine(Path.GetTempPath(), $"jurnal_{Guid.NewGuid():N}.csv")
        ' FileShare.None keeps the target locked while the export runs, so writing it must fail.
        Using deschis As New FileStream(cale, FileMode.Create, FileAccess.Write, FileShare.None),
              dialog = LaDialog(Function(d) d.GetType().Name = "DialogForm",
                                Sub(d)
                                    ' Mono's file dialog takes any close but its Save button as Cancel unless told otherwise.
                                    Dim salvare = CType(Camp(d, "owner"), FileDialog)
                                    ' The dialog picks the locked file as its target and returns
                                    ' OK, as if Save had been pressed.
                                    salvare.FileName = cale
                                    GetType(FileDialog).GetField("disable_form_closed_event", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(salvare, True)
                                    d.DialogResult = DialogResult.OK
                                End Sub)
            Invoca(jurnal, "Exporta")
        End Using
        Assert.StartsWith("Eroare la export", CType(Camp(jurnal, "_lblStare"), Label).Text)

        ' Changing one logged row directly in the database must break the chain check.
        Sql("UPDATE public.priratia_jurnal_aplicatii SET rezultat = 'MODIFICAT' WHERE eveniment = 'DOSAR_SELECTAT'")
        Dim rez = JurnalAplicatii.VerificaLant()
        Assert.False(rez.Valid)
        Assert.Contains("continutul a fost modificat", rez.EroareLant)
    End Sub

End Class
