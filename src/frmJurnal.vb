' Shows rows of an activity log kept in PostgreSQL, filtered by date range, user, case, event and
' application, and can export them to CSV or check the log's hash chain. When the form is first
' shown, it fills the two drop-downs with distinct values from the table and then runs the search.
' Each search replaces _tabel, which is both the grid's data source and what the export writes, so
' an export contains the result of the last query. The integrity check is handed to
' JurnalAplicatii, and its outcome is written back to the log.
Imports System.IO
Imports System.Text
Imports Npgsql

''' <summary>
''' Vizualizarea jurnalului de activitate: filtrare pe perioada / utilizator /
''' dosar / eveniment / aplicatie, export CSV si verificarea integritatii
''' lantului de amprente.
''' </summary>
Friend Class frmJurnal
    Inherits Form

    ''' <summary>
    ''' Row cap for one query; the status label warns when a result reaches it.
    ''' </summary>
    Private Const MAX_RANDURI As Integer = 5000

    Private ReadOnly _connectionString As String
    Private _dtDe, _dtPana As DateTimePicker
    Private _txtUtilizator, _txtDosar As TextBox
    Private _cmbEveniment, _cmbAplicatie As ComboBox
    Private _grid As DataGridView
    Private _lblStare As Label
    ''' <summary>
    ''' Holds the last query result. It is Nothing until the first search, and the export refuses to
    ''' run while it is Nothing or empty.
    ''' </summary>
    Private _tabel As DataTable

    Public Sub New(connectionString As String)
        _connectionString = connectionString
        InitializeComponents()
    End Sub

    Private Sub InitializeComponents()
        Text = "Jurnalul operatiilor utilizatorilor - aplicatiile PRIRATIA"
        Size = New Size(1150, 650)
        StartPosition = FormStartPosition.CenterParent
        Font = New Font("Segoe UI", 9.0!)
        MinimumSize = New Size(800, 400)

        Dim y As Integer = 12

        Controls.Add(New Label With {.Text = "De la:", .Location = New Point(12, y + 4), .AutoSize = True})
        _dtDe = New DateTimePicker With {.Location = New Point(55, y), .Width = 110, .Format = DateTimePickerFormat.Short, .Value = Date.Today.AddDays(-30)}
        Controls.Add(_dtDe)
        Controls.Add(New Label With {.Text = "Pana la:", .Location = New Point(175, y + 4), .AutoSize = True})
        _dtPana = New DateTimePicker With {.Location = New Point(230, y), .Width = 110, .Format = DateTimePickerFormat.Short, .Value = Date.Today}
        Controls.Add(_dtPana)

        Controls.Add(New Label With {.Text = "Utilizator:", .Location = New Point(350, y + 4), .AutoSize = True})
        _txtUtilizator = New TextBox With {.Location = New Point(415, y), .Width = 110}
        Controls.Add(_txtUtilizator)
        Controls.Add(New Label With {.Text = "Dosar:", .Location = New Point(535, y + 4), .AutoSize = True})
        _txtDosar = New TextBox With {.Location = New Point(580, y), .Width = 100}
        Controls.Add(_txtDosar)

        Controls.Add(New Label With {.Text = "Eveniment:", .Location = New Point(690, y + 4), .AutoSize = True})
        _cmbEveniment = New ComboBox With {.Location = New Point(760, y), .Width = 170, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(_cmbEveniment)
        Controls.Add(New Label With {.Text = "Aplicatie:", .Location = New Point(940, y + 4), .AutoSize = True})
        _cmbAplicatie = New ComboBox With {.Location = New Point(1000, y), .Width = 120, .DropDownStyle = ComboBoxStyle.DropDownList}
        Controls.Add(_cmbAplicatie)
        y += 32

        Dim btn As New Button With {.Text = "Cauta", .Location = New Point(12, y), .Size = New Size(90, 28)}
        AddHandler btn.Click, Sub() Incarca()
        Controls.Add(btn)

        Dim btnExport As New Button With {.Text = "Export CSV", .Location = New Point(108, y), .Size = New Size(100, 28)}
        AddHandler btnExport.Click, Sub() Exporta()
        Controls.Add(btnExport)

        Dim btnVerifica As New Button With {.Text = "Verifica integritatea", .Location = New Point(214, y), .Size = New Size(150, 28)}
        AddHandler btnVerifica.Click, Sub() Verifica()
        Controls.Add(btnVerifica)

        _lblStare = New Label With {.Location = New Point(375, y + 6), .AutoSize = True}
        Controls.Add(_lblStare)

        _grid = New DataGridView With {
            .Location = New Point(12, 80), .Size = New Size(1110, 520),
            .Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right Or AnchorStyles.Bottom,
            .ReadOnly = True, .AllowUserToAddRows = False, .AllowUserToDeleteRows = False,
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect, .RowHeadersVisible = False,
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells
        }
        Controls.Add(_grid)

        AddHandler Shown, Sub()
                              IncarcaListe()
                              Incarca()
                          End Sub
    End Sub

    Private Sub IncarcaListe()
        Try
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()
                JurnalAplicatii.AsiguraTabel(conn)
                For Each it In {
                    (_cmbEveniment, "eveniment"),
                    (_cmbAplicatie, "aplicatie")}
                    it.Item1.Items.Clear()
                    it.Item1.Items.Add("(toate)")
                    ' The column name is inserted into the SQL text because an identifier cannot
                    ' be a parameter; it only ever comes from the two fixed pairs above.
                    Using cmd As New NpgsqlCommand($"SELECT DISTINCT {it.Item2} FROM public.priratia_jurnal_aplicatii ORDER BY 1", conn)
                        Using rdr = cmd.ExecuteReader()
                            While rdr.Read()
                                ' NULL values are skipped, so the list holds "(toate)" followed by
                                ' strings only.
                                If Not rdr.IsDBNull(0) Then it.Item1.Items.Add(rdr.GetString(0))
                            End While
                        End Using
                    End Using
                    ' Selects "(toate)". Incarca filters only when SelectedIndex is above 0, so
                    ' this entry means no filter.
                    it.Item1.SelectedIndex = 0
                Next
            End Using
        Catch ex As Exception
            _lblStare.Text = "Eroare la citirea jurnalului: " & ex.Message
        End Try
    End Sub

    Private Sub Incarca()
        Try
            Dim sql As New StringBuilder("SELECT id AS ""Nr"", moment AS ""Moment"", aplicatie AS ""Aplicatie"", utilizator AS ""Utilizator"", statie AS ""Statie"", eveniment AS ""Eveniment"", rezultat AS ""Rezultat"", dosar AS ""Dosar"", detalii AS ""Detalii"", versiune AS ""Versiune"", utilizator_windows AS ""Utilizator Windows"" FROM public.priratia_jurnal_aplicatii WHERE moment >= @de AND moment < @pana")
            Using conn As New NpgsqlConnection(_connectionString)
                conn.Open()
                Using cmd As New NpgsqlCommand()
                    cmd.Connection = conn
                    cmd.Parameters.AddWithValue("de", _dtDe.Value.Date.ToUniversalTime())
                    ' The upper bound is exclusive and falls at midnight after the chosen end day.
                    ' For example, 1 Mar to 31 Mar becomes moment >= 1 Mar 00:00 and moment < 1
                    ' Apr 00:00 in local time, and both bounds are converted to UTC before they
                    ' are sent.
                    cmd.Parameters.AddWithValue("pana", _dtPana.Value.Date.AddDays(1).ToUniversalTime())
                    If _txtUtilizator.Text.Trim() <> "" Then
                        ' Wrapping the text in % makes this a case-insensitive substring match, so
                        ' "ion" also finds "Simion".
                        sql.Append(" AND utilizator ILIKE @u") : cmd.Parameters.AddWithValue("u", "%" & _txtUtilizator.Text.Trim() & "%")
                    End If
                    If _txtDosar.Text.Trim() <> "" Then
                        sql.Append(" AND dosar ILIKE @d") : cmd.Parameters.AddWithValue("d", "%" & _txtDosar.Text.Trim() & "%")
                    End If
                    If _cmbEveniment.SelectedIndex > 0 Then
                        sql.Append(" AND eveniment = @e") : cmd.Parameters.AddWithValue("e", _cmbEveniment.SelectedItem.ToString())
                    End If
                    If _cmbAplicatie.SelectedIndex > 0 Then
                        sql.Append(" AND aplicatie = @a") : cmd.Parameters.AddWithValue("a", _cmbAplicatie.SelectedItem.ToString())
                    End If
                    ' Sorting by id descending means the LIMIT keeps the highest ids and drops
                    ' older rows.
                    sql.Append($" ORDER BY id DESC LIMIT {MAX_RANDURI}")

                    cmd.CommandText = sql.ToString()
                    _tabel = New DataTable()
                    Using da = New NpgsqlDataAdapter(cmd)
                        da.Fill(_tabel)
                    End Using
                End Using
            End Using
            For Each dr As DataRow In _tabel.Rows
                ' Converts stored moments to local time in the table itself, so both the grid and
                ' the CSV export show local times.
                If Not IsDBNull(dr("Moment")) Then dr("Moment") = CDate(dr("Moment")).ToLocalTime()
            Next
            _grid.DataSource = _tabel
            ' A count equal to the cap may mean rows were cut off, so exactly 5000 matches also
            ' triggers the hint.
            _lblStare.Text = $"{_tabel.Rows.Count} inregistrari" & If(_tabel.Rows.Count >= MAX_RANDURI, $" (primele {MAX_RANDURI} - restrangeti filtrele)", "")
        Catch ex As Exception
            _lblStare.Text = "Eroare la citirea jurnalului: " & ex.Message
        End Try
    End Sub

    Private Sub Exporta()
        If _tabel Is Nothing OrElse _tabel.Rows.Count = 0 Then
            _lblStare.Text = "Nu exista inregistrari de exportat." : Return
        End If
        Using sfd As New SaveFileDialog With {.Filter = "CSV (*.csv)|*.csv", .FileName = $"jurnal_priratia_{Date.Now:yyyyMMdd_HHmm}.csv"}
            If sfd.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim sb As New StringBuilder()
            ' Every field is quoted and inner quotes are doubled: a"b becomes "a""b", and NULL
            ' becomes "".
            Dim campCsv = Function(v As Object) As String
                           Dim s = If(IsDBNull(v) OrElse v Is Nothing, "", v.ToString())
                           Return """" & s.Replace("""", """""") & """"
                       End Function
            sb.AppendLine(String.Join(",", _tabel.Columns.Cast(Of DataColumn)().Select(Function(c) campCsv(c.ColumnName))))
            For Each dr As DataRow In _tabel.Rows
                sb.AppendLine(String.Join(",", dr.ItemArray.Select(Function(v) campCsv(v))))
            Next
            Try
                ' UTF8Encoding(True) writes a byte order mark at the start of the file.
                File.WriteAllText(sfd.FileName, sb.ToString(), New UTF8Encoding(True))
                _lblStare.Text = "Exportat: " & sfd.FileName
            Catch ex As Exception
                _lblStare.Text = "Eroare la export: " & ex.Message
            End Try
        End Using
    End Sub

    Private Sub Verifica()
        Try
            ' The Finally block restores the cursor even when the check throws.
            Cursor = Cursors.WaitCursor
            Dim rez = JurnalAplicatii.VerificaLant()
            If rez.Valid Then
                MessageBox.Show($"Jurnalul este intact: {rez.Randuri} inregistrari verificate, lantul de amprente este continuu.", "Integritatea jurnalului", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("ATENTIE: jurnalul a fost modificat in afara aplicatiilor PRIRATIA." & Environment.NewLine & rez.EroareLant, "Integritatea jurnalului", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            ' The check's result is itself recorded in the log with the row count and the problem
            ' text. If this write fails after the result message, the error dialog appears as
            ' well.
            JurnalAplicatii.Scrie("JURNAL_VERIFICARE", If(rez.Valid, "OK", "ALTERAT"), Nothing,
                New Dictionary(Of String, Object) From {{"randuri", rez.Randuri}, {"problema", rez.EroareLant}}, Nothing)
        Catch ex As Exception
            MessageBox.Show("Verificarea nu a putut fi facuta: " & ex.Message, "Integritatea jurnalului", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            Cursor = Cursors.Default
        End Try
    End Sub
End Class
