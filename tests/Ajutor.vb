Imports System.Reflection
Imports Npgsql

''' <summary>Test helpers: the stub database, reflection on frmMain and closing modal dialogs.</summary>
Friend Module Ajutor

    Friend ReadOnly RadacinaProiect As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Friend Const ConexiuneStub As String = "Host=127.0.0.1;Port=5432;Database=priratia;Username=priratia;Password=priratia"

    ''' <summary>Reloads stubs/priratia_db.sql as the postgres superuser.</summary>
    Friend Sub ReseteazaBaza()
        NpgsqlConnection.ClearAllPools()
        Dim psi As New ProcessStartInfo("runuser", "-u postgres -- psql -q -v ON_ERROR_STOP=1") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            p.StandardInput.Write(File.ReadAllText(Path.Combine(RadacinaProiect, "stubs", "priratia_db.sql")))
            p.StandardInput.Close()
            Dim erori = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("psql: " & erori)
        End Using
        NpgsqlConnection.ClearAllPools()
    End Sub

    Friend Function Sql(text As String) As Object
        Using conn As New NpgsqlConnection(ConexiuneStub)
            conn.Open()
            Using cmd As New NpgsqlCommand(text, conn)
                Return cmd.ExecuteScalar()
            End Using
        End Using
    End Function

    Friend Function Invoca(obj As Object, nume As String, ParamArray args() As Object) As Object
        Dim t = If(TypeOf obj Is Type, CType(obj, Type), obj.GetType())
        Dim m = t.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).
            First(Function(x) x.Name = nume AndAlso x.GetParameters().Length = args.Length)
        Try
            Return m.Invoke(If(TypeOf obj Is Type, Nothing, obj), args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>A private field, or the property that stands for a WithEvents field.</summary>
    Friend Function Camp(obj As Object, nume As String) As Object
        Const flags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim c = obj.GetType().GetField(nume, flags)
        Return If(c IsNot Nothing, c.GetValue(obj), obj.GetType().GetProperty(nume, flags).GetValue(obj))
    End Function

    Friend Sub SeteazaCamp(obj As Object, nume As String, valoare As Object)
        obj.GetType().GetField(nume, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(obj, valoare)
    End Sub

    ''' <summary>
    ''' While the next call runs, each form opened over the others that matches is handed to the
    ''' action (which closes it), so a modal dialog never blocks a test.
    ''' </summary>
    Friend Function LaDialog(potrivire As Func(Of Form, Boolean), actiune As Action(Of Form)) As Timer
        Dim tratate As New HashSet(Of Form)
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                   If f.Visible AndAlso Not tratate.Contains(f) AndAlso potrivire(f) Then
                                       tratate.Add(f)
                                       actiune(f)
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Closes every message box that opens until the timer is stopped; returns their texts.</summary>
    Friend Function InchideMesaje(texte As List(Of String)) As Timer
        Return LaDialog(Function(f) f.GetType().Name.Contains("MessageBox"),
                        Sub(f)
                            texte.Add(String.Join(" ", f.GetType().GetFields(BindingFlags.Instance Or BindingFlags.NonPublic).
                                Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) c.GetValue(f))) & " " & f.Text)
                            f.Close()
                        End Sub)
    End Function

    ''' <summary>Signs in through frmAutentificare, opened by the next call, with these credentials.</summary>
    Friend Function Autentificare(utilizator As String, parola As String) As Timer
        Return LaDialog(Function(f) TypeOf f Is evnovia.frmAutentificare,
                        Sub(f)
                            CType(Camp(f, "_txtUtilizator"), TextBox).Text = utilizator
                            CType(Camp(f, "_txtParola"), TextBox).Text = parola
                            CType(Camp(f, "_btnOk"), Button).PerformClick()
                        End Sub)
    End Function

    ''' <summary>A main form behind the licence checks: connected as the given user, dossier selected.</summary>
    Friend Function FormularConectat(utilizator As String, parola As String, Optional dosar As String = Nothing) As evnovia.frmMain
        Dim f As New evnovia.frmMain()
        ' What frmMain_Load does after the licence and subscription checks.
        Dim worker = CType(Camp(f, "bgWorker"), ComponentModel.BackgroundWorker)
        worker.WorkerReportsProgress = True
        worker.WorkerSupportsCancellation = True
        Using Autentificare(utilizator, parola)
            Invoca(f, "ConecteazaLaDB")
        End Using
        If dosar IsNot Nothing Then
            Dim cmb = f.cmbCodDosar
            cmb.SelectedItem = cmb.Items.Cast(Of Object)().FirstOrDefault(Function(d) d.ToString().StartsWith(dosar & " "))
            Assert.True(cmb.SelectedItem IsNot Nothing, f.txtLog.Text)
        End If
        Return f
    End Function

End Module

''' <summary>Runs the processing job ("Procesare date") on a copy of tests/date and waits for its end.</summary>
Friend Module Procesare

    ''' <summary>A new folder holding the sample SAF-T files.</summary>
    Friend Function FolderDate() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "evnovia_" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        For Each f In Directory.GetFiles(Path.Combine(RadacinaProiect, "tests", "date"))
            File.Copy(f, Path.Combine(folder, Path.GetFileName(f)))
        Next
        Return folder
    End Function

    ''' <summary>
    ''' Checks only the named modules, clicks "Procesare date" and pumps messages until
    ''' RunWorkerCompleted has run. The overwrite dialog, if it opens, is handed to confirmare
    ''' (default: Continua); message boxes are closed and returned.
    ''' </summary>
    Friend Function Proceseaza(f As evnovia.frmMain, folder As String, moduleBifate As String(), Optional excel As Boolean = False,
                               Optional suprascriere As Boolean = True, Optional confirmare As Action(Of Form) = Nothing) As List(Of String)
        f.txtFolder.Text = folder
        f.txtCUI.Text = "RO100"
        f.chkExcel.Checked = excel
        f.chkSuprascriere.Checked = suprascriere
        For Each c In f.grpEtape.Controls.OfType(Of CheckBox)()
            c.Checked = moduleBifate.Contains(c.Name)
        Next
        Dim mesaje As New List(Of String)
        Dim worker = CType(Camp(f, "bgWorker"), ComponentModel.BackgroundWorker)
        Using t1 = InchideMesaje(mesaje),
              t2 = LaDialog(Function(d) TypeOf d Is evnovia.frmConfirmOverwrite,
                            If(confirmare, Sub(d As Form) d.DialogResult = DialogResult.OK))
            Invoca(f, "btnProcesare_Click", f, EventArgs.Empty)
            Dim limita = DateTime.Now.AddMinutes(5)
            While (worker.IsBusy OrElse Not f.btnProcesare.Enabled) AndAlso DateTime.Now < limita
                Application.DoEvents()
                Threading.Thread.Sleep(20)
            End While
        End Using
        Assert.True(f.lblEtapa.Text = "100% - Procesare completa!", f.txtLog.Text)
        Return mesaje
    End Function

    ''' <summary>The id of a dossier section, for reading its tbl_&lt;id&gt;.</summary>
    Friend Function Tabel(cod As String, Optional schema As String = "audit_a1") As String
        Return $"{schema}.tbl_{Sql($"SELECT id FROM {schema}.structure WHERE sectioncode = '{cod}'")}"
    End Function

End Module
