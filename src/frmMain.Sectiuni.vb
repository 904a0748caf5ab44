' Creates SAF-T report sections in the dossier's PostgreSQL schema and loads CSV exports into
' them. SectiuniSaft is a fixed catalogue of code, name, type and parent code for each group.
' SectiuneDenumire looks up a name in that catalogue by code, and SectiuneEtapa maps a code to the
' processing stage that loads it. IncarcaCsvInSectiune finds a catalogue entry and calls
' EnsureSection, which finds or creates the structure row and its backing table tbl_<id>. It then
' adds any missing CSV columns and replaces the table's rows through COPY. All SQL runs in
' _schemaDosar on the caller's open connection, and progress goes through the supplied
' BackgroundWorker.
Imports Npgsql

Partial Public Class frmMain
    Inherits Form

    ''' <summary>
    ''' Asigura existenta unei sectiuni in structura. Creeaza daca nu exista.
    ''' </summary>
    Private Function EnsureSection(conn As NpgsqlConnection, sectionCode As String, sectionName As String, sectionType As Integer, parentCode As String, bgWorker As System.ComponentModel.BackgroundWorker) As Integer
        ' sectionType: 1=Folder, 2=Nota (rich text), 6=Raport tabelar

        ' Verifica dreptul de scriere pe sectiune inainte de orice actiune
        If Not PoateScrieInDosar(sectionCode, parentCode) Then
            ' The -1 result is the refusal signal: IncarcaCsvInSectiune stops on any negative id,
            ' so no table is created or written.
            bgWorker.ReportProgress(0, $"  [ACCES] Fara drept de scriere pe {sectionCode} - datele nu se incarca in aceasta sectiune")
            ' Null-conditional access lets the refusal still be logged when the rights object or
            ' its user is missing.
            WriteDebugLog($"Acces refuzat: {_drepturi?.Utilizator?.Username} -> {_codDosar} / {sectionCode}")
            Return -1
        End If

        ' Cauta sectiunea existenta
        Dim existingId As Integer = -1
        ' The schema name is interpolated because identifiers cannot be bound as parameters; the
        ' code itself is bound. ExecuteScalar gives Nothing when no row matches, and the DBNull
        ' test covers a null id.
        Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = @code", conn)
            cmd.Parameters.AddWithValue("code", sectionCode)
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso Not DBNull.Value.Equals(r) Then existingId = CInt(r)
        End Using

        ' A found section is returned as is: its table is neither recreated nor checked here, so
        ' it keeps whatever columns and rows it already has.
        If existingId >= 0 Then
            bgWorker.ReportProgress(0, $"  [OK] {sectionCode} exista (id={existingId})")
            Return existingId
        End If

        ' Sectiunea nu exista → creeaza cu parinte existent
        bgWorker.ReportProgress(0, $"  [INFO] {sectionCode} nu exista, se creeaza...")

        ' Gaseste parentId: folosim parentCode daca exista in structura, altfel fallback la "Date SAFT"
        Dim parentId As Integer = -1
        ' Same lookup as above, now for the parent code; the parent is never created from its
        ' code.
        Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = @code", conn)
            cmd.Parameters.AddWithValue("code", parentCode)
            Dim r = cmd.ExecuteScalar()
            If r IsNot Nothing AndAlso Not DBNull.Value.Equals(r) Then parentId = CInt(r)
        End Using

        ' Daca parent nu exista → folosim folder-ul "Date SAFT" (creat daca lipseste)
        If parentId < 0 Then
            ' A missing parent does not fail the call; the new section is attached under the 'Date
            ' SAFT' folder instead.
            bgWorker.ReportProgress(0, $"  [INFO] Parent '{parentCode}' nu exista — se foloseste fallback 'Date SAFT'")
            Dim saftId As Integer = -1
            ' 'SAFT' is also the parent code named directly by the RISC and ANOM catalogue
            ' entries, so those entries land under this folder.
            Using cmd As New NpgsqlCommand($"SELECT id FROM {_schemaDosar}.structure WHERE sectioncode = 'SAFT'", conn)
                Dim r = cmd.ExecuteScalar()
                If r IsNot Nothing AndAlso Not DBNull.Value.Equals(r) Then saftId = CInt(r)
            End Using
            If saftId < 0 Then
                ' The fallback folder is created at the root (parent 0) as type 1, and RETURNING
                ' id yields its key without a second query.
                Using cmd As New NpgsqlCommand($"INSERT INTO {_schemaDosar}.structure (sectioncode, sectionname, sectiontype, parent, createdby) " &
                                               "VALUES ('SAFT', 'Date SAFT', 1, 0, 'Administrator') RETURNING id", conn)
                    saftId = CInt(cmd.ExecuteScalar())
                End Using
                bgWorker.ReportProgress(0, $"  [OK] Creat folder 'Date SAFT' (id={saftId}, parent=0)")
            Else
                bgWorker.ReportProgress(0, $"  [OK] Folder 'Date SAFT' exista deja (id={saftId})")
            End If
            parentId = saftId
        End If

        ' Insereaza sectiunea
        Dim newId As Integer = -1
        ' The new id names the data table below, e.g. id 57 gives tbl_57 and, for type 6, sequence
        ' tbl_57_id_seq.
        Using cmd As New NpgsqlCommand($"INSERT INTO {_schemaDosar}.structure (sectioncode, sectionname, sectiontype, parent, createdby) " &
                                       "VALUES (@code, @name, @type, @parent, 'Administrator') RETURNING id", conn)
            cmd.Parameters.AddWithValue("code", sectionCode)
            cmd.Parameters.AddWithValue("name", sectionName)
            cmd.Parameters.AddWithValue("type", sectionType)
            cmd.Parameters.AddWithValue("parent", parentId)
            newId = CInt(cmd.ExecuteScalar())
        End Using
        bgWorker.ReportProgress(0, $"  [OK] Creat {sectionCode} (id={newId}, type={sectionType}, parent={parentId})")

        ' Daca e type=6 (Raport tabelar) → creaza automat tabel + sequence
        ' Structura: sequence separat, RefName integer, specialdata bigint DEFAULT 0
        Dim tableName As String = $"tbl_{newId}"
        ' Any table or sequence already carrying the derived name is dropped first so the CREATE
        ' statements cannot fail on an existing object; CASCADE also removes objects that depend
        ' on them.
        If sectionType = 6 Then
            Dim seqName As String = $"{tableName}_id_seq"
            Using cmd As New NpgsqlCommand($"DROP TABLE IF EXISTS {_schemaDosar}.{tableName} CASCADE", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"DROP SEQUENCE IF EXISTS {_schemaDosar}.{seqName} CASCADE", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' The sequence must exist before the table, because the id column's default calls
            ' nextval on it.
            Using cmd As New NpgsqlCommand($"CREATE SEQUENCE {_schemaDosar}.{seqName}", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' The table starts with only id, RefName and specialdata; data columns are added later
            ' from the CSV header by IncarcaCsvInSectiune.
            Using cmd As New NpgsqlCommand($"CREATE TABLE {_schemaDosar}.{tableName} (" &
                                           $"id integer NOT NULL DEFAULT nextval('{_schemaDosar}.{seqName}'::regclass), " &
                                           """RefName"" integer, specialdata bigint DEFAULT 0, " &
                                           $"CONSTRAINT {tableName}_pkey PRIMARY KEY (id)) WITH (OIDS = FALSE, autovacuum_enabled = TRUE)", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' Ownership and grants are applied to the table and then the sequence, so both roles
            ' can insert rows that draw ids from the sequence.
            Using cmd As New NpgsqlCommand($"ALTER TABLE {_schemaDosar}.{tableName} OWNER TO priratia", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON TABLE {_schemaDosar}.{tableName} TO priratia", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON TABLE {_schemaDosar}.{tableName} TO priratia_admins WITH GRANT OPTION", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON SEQUENCE {_schemaDosar}.{seqName} TO priratia", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON SEQUENCE {_schemaDosar}.{seqName} TO priratia_admins WITH GRANT OPTION", conn)
                cmd.ExecuteNonQuery()
            End Using
            WriteDebugLog($"  Creat tabel {_schemaDosar}.{tableName} (date + sequence)")
            bgWorker.ReportProgress(0, $"  [OK] Creat sectiune {sectionCode}")
        ElseIf sectionType = 2 Then
            ' Daca e type=2 (Nota) → creaza automat tabel pentru rich text
            Using cmd As New NpgsqlCommand($"DROP TABLE IF EXISTS {_schemaDosar}.{tableName} CASCADE", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' id defaults to 1 and is the primary key, so the note table holds a single text row.
            Using cmd As New NpgsqlCommand($"CREATE TABLE {_schemaDosar}.{tableName} (" &
                                           "id integer NOT NULL DEFAULT 1, " &
                                           "txt text, " &
                                           $"CONSTRAINT {tableName}_pkey PRIMARY KEY (id)) WITH (OIDS = FALSE, autovacuum_enabled = TRUE)", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"ALTER TABLE {_schemaDosar}.{tableName} OWNER TO priratia", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON TABLE {_schemaDosar}.{tableName} TO priratia", conn)
                cmd.ExecuteNonQuery()
            End Using
            Using cmd As New NpgsqlCommand($"GRANT ALL ON TABLE {_schemaDosar}.{tableName} TO priratia_admins WITH GRANT OPTION", conn)
                cmd.ExecuteNonQuery()
            End Using
            ' The single row with id 1 and a null txt is inserted up front, so the note row
            ' already exists when the section is created.
            Using cmd As New NpgsqlCommand($"INSERT INTO {_schemaDosar}.{tableName} (id) VALUES (1)", conn)
                cmd.ExecuteNonQuery()
            End Using
            WriteDebugLog($"  Creat tabel {_schemaDosar}.{tableName} (nota text + rand initial)")
            bgWorker.ReportProgress(0, $"  [OK] Creat sectiune {sectionCode}")
        End If

        ' Folders (type 1) and any type other than 2 or 6 get only the structure row, with no data
        ' table.
        Return newId
    End Function

    ''' <summary>
    ''' Structura sectiuni SAF-T grupate pe cont.
    ''' </summary>
    Private Function SectiuniSaft(group As String) As List(Of (sectioncode As String, sectionname As String, sectiontype As Integer, parent As String))
        ' An unknown group falls through the Select and returns an empty list, which makes
        ' IncarcaCsvInSectiune return False.
        Dim result As New List(Of (String, String, Integer, String))

        ' Within each group a parent entry is listed before the entries that name it as parent. A
        ' child ensured before its parent exists is attached under 'Date SAFT' instead.
        Select Case group
            Case "BAL" ' Balanta
                ' Parent codes such as U.BAL.DT are not in this catalogue, so they must already
                ' exist in structure, or the fallback folder is used.
                result.Add(("BAL.AN.CURENT", "Balanta an curent", 6, "U.BAL.DT"))
                result.Add(("BAL.AN.CURENT.EXTRA", "Balanta an curent - solduri finale declarate si recalculate", 6, "U.BAL.DT"))

            Case "RJ" ' Registru jurnal
                result.Add(("RJ", "Registru jurnal", 6, "U.RJ.DT"))

            Case "H" ' Clienti
                result.Add(("H.DT.SAFT", "SAFT - Date debitori", 1, "H.DT"))
                result.Add(("H.DT.SAFT.1", "Balanta clienti", 6, "H.DT.SAFT"))
                result.Add(("H.DT.SAFT.1.1", "Raport de analiza solduri clienti perioada", 2, "H.DT.SAFT.1"))
                result.Add(("H.DT.SAFT.DECONTARI", "Decontari clienti (DSO) — matching factura<->plata", 6, "H.DT.SAFT"))

            Case "J" ' Furnizori
                result.Add(("J.DT.SAFT", "SAFT - Date furnizori", 1, "J.DT"))
                result.Add(("J.DT.SAFT.1", "Balanta furnizori", 6, "J.DT.SAFT"))
                result.Add(("J.DT.SAFT.1.1", "Raport de analiza furnizori", 2, "J.DT.SAFT.1"))
                result.Add(("J.DT.SAFT.DECONTARI", "Decontari furnizori (DPO) — matching factura<->plata", 6, "J.DT.SAFT"))

            Case "N" ' Vanzari
                result.Add(("N.DT.SAFT", "SAFT - Date vanzari", 1, "N.DT"))
                result.Add(("N.DT.SAFT.1", "Centralizator vanzari perioada", 6, "N.DT.SAFT"))
                result.Add(("N.DT.SAFT.1.1", "Raport de analiza vanzari", 2, "N.DT.SAFT.1"))
                result.Add(("N.DT.SAFT.2", "Facturi vanzare", 6, "N.DT.SAFT"))
                result.Add(("N.DT.SAFT.3", "TVA colectat prin taxare inversa (facturi de cumparare)", 6, "N.DT.SAFT"))

            Case "O" ' Achizitii
                result.Add(("O.DT.SAFT", "SAFT - Date achizitii", 1, "O.DT"))
                result.Add(("O.DT.SAFT.1", "Centralizator achizitii perioada", 6, "O.DT.SAFT"))
                result.Add(("O.DT.SAFT.1.1", "Raport de analiza achizitii", 2, "O.DT.SAFT.1"))
                result.Add(("O.DT.SAFT.2", "Facturi achizitie", 6, "O.DT.SAFT"))

            Case "I" ' Banci / plati si incasari
                result.Add(("I.DT.SAFT", "SAFT - Date plati/incasari", 1, "I.DT"))
                result.Add(("I.DT.SAFT.1", "Centralizator plati/incasari perioada", 6, "I.DT.SAFT"))
                result.Add(("I.DT.SAFT.1.1", "Raport de analiza plati/incasari", 2, "I.DT.SAFT.1"))
                result.Add(("I.DT.SAFT.2", "Detalii plati/incasari", 6, "I.DT.SAFT"))
                result.Add(("I.DT.SAFT.INCASARI", "Registru incasari (toate lunile)", 6, "I.DT.SAFT"))
                result.Add(("I.DT.SAFT.PLATI", "Registru plati (toate lunile)", 6, "I.DT.SAFT"))
                result.Add(("I.DT.SAFT.CASHFLOW", "Cashflow lunar pe conturi de trezorerie", 6, "I.DT.SAFT"))

            Case "K" ' TVA
                ' This group also declares its own K.DT folder under K, so the chain K.DT ->
                ' K.DT.SAFT -> children can be built from this list.
                result.Add(("K.DT", "Date si teste – Taxe", 1, "K"))
                result.Add(("K.DT.SAFT", "SAFT - Date taxe/TVA", 1, "K.DT"))
                result.Add(("K.DT.SAFT.1", "Situatie TVA pe coduri si cote", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.1.1", "Raport de analiza TVA", 2, "K.DT.SAFT.1"))
                result.Add(("K.DT.SAFT.2", "Detalii TVA per tranzactie", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.D300", "Decont TVA simulat (D300)", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.OPERATII", "Operatiuni TVA pe facturi (zona, regim, exigibilitate)", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.ZONE", "TVA pe zone (RO / UE / non-UE) si regim", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.D390", "Declaratie recapitulativa simulata (D390)", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.VERIF", "Verificari TVA pe zone si exigibilitate", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.EXIG", "Exigibilitate TVA - miscarile contului 4428", 6, "K.DT.SAFT"))
                result.Add(("K.DT.SAFT.EXIG.FACTURI", "TVA neexigibil pe facturi (TVA la incasare)", 6, "K.DT.SAFT.EXIG"))
                result.Add(("K.DT.SAFT.ANOMALII", "Coduri TVA cu anomalii - documente de clarificat", 6, "K.DT.SAFT"))

            Case "RISC" ' Raport risc (sinteza)
                result.Add(("SAFT.RISCURI", "Analiza riscurilor de audit — sinteza (SAF-T)", 6, "SAFT"))

            Case "ANOM" ' Anomalii (exceptii de structura si date)
                result.Add(("SAFT.ANOMALII", "Anomalii SAF-T — exceptii de structura si date (sinteza)", 6, "SAFT"))

        End Select

        Return result
    End Function

    ''' <summary>Etapa procesarii care incarca sectiunea; 0 pentru o sectiune pe care procesarea nu o incarca.</summary>
    Private Shared Function SectiuneEtapa(cod As String) As Integer
        ' Exact codes are matched first; B.5.1 has a stage here although no catalogue group
        ' defines it.
        Select Case cod
            Case "BAL.AN.CURENT" : Return 6
            Case "BAL.AN.CURENT.EXTRA" : Return 7
            Case "RJ" : Return 10
            Case "H.DT.SAFT.1" : Return 13
            Case "H.DT.SAFT.1.1" : Return 14
            Case "J.DT.SAFT.1" : Return 17
            Case "J.DT.SAFT.1.1" : Return 18
            Case "N.DT.SAFT.1", "N.DT.SAFT.1.1" : Return 21
            Case "N.DT.SAFT.2" : Return 22
            Case "N.DT.SAFT.3" : Return 23
            Case "O.DT.SAFT.1", "O.DT.SAFT.1.1" : Return 26
            Case "O.DT.SAFT.2" : Return 27
            Case "I.DT.SAFT.1", "I.DT.SAFT.1.1" : Return 31
            Case "I.DT.SAFT.2" : Return 32
            Case "I.DT.SAFT.INCASARI" : Return 33
            Case "I.DT.SAFT.PLATI" : Return 34
            Case "I.DT.SAFT.CASHFLOW", "H.DT.SAFT.DECONTARI", "J.DT.SAFT.DECONTARI" : Return 38
            Case "B.5.1" : Return 43
            Case "SAFT.RISCURI" : Return 45
        End Select
        ' Any code starting with "K." that was not matched above gets stage 42, including the K.DT
        ' and K.DT.SAFT folders.
        If cod.StartsWith("K.") Then Return 42
        ' SAFT.RISCURI was matched exactly above, so only codes starting with SAFT.ANOMALII reach
        ' 44; everything else, e.g. the H.DT.SAFT folder, returns 0.
        If cod.StartsWith("SAFT.ANOMALII") Then Return 44
        Return 0
    End Function

    ''' <summary>Denumirea sectiunii din SectiuniSaft; "" pentru un cod din afara grupurilor.</summary>
    Private Function SectiuneDenumire(cod As String) As String
        ' Each call rebuilds every group's list and returns the first match. No code appears in
        ' two groups, so the group order does not change the result.
        For Each grup In {"BAL", "RJ", "H", "J", "N", "O", "I", "K", "RISC", "ANOM"}
            Dim def = SectiuniSaft(grup).FirstOrDefault(Function(s) s.sectioncode = cod)
            ' FirstOrDefault on a tuple list returns a tuple with Nothing fields when there is no
            ' match, so a Nothing code means not found.
            If def.sectioncode IsNot Nothing Then Return def.sectionname
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Incarca un CSV in tabela dedicata sectiunii. Auto-ALTER pentru coloane noi.
    ''' </summary>
    Private Function IncarcaCsvInSectiune(conn As NpgsqlConnection, csvFile As String, grup As String, sectionCode As String, numericCols As String(), bgWorker As System.ComponentModel.BackgroundWorker) As Boolean
        ' Gaseste structura sectiunii
        Dim def = SectiuniSaft(grup).FirstOrDefault(Function(s) s.sectioncode = sectionCode)
        ' The lookup is limited to the given group, so a valid code passed with the wrong group is
        ' treated as undefined.
        If def.sectioncode Is Nothing Then Return False ' Sectiune nedefinita

        ' EnsureSection
        Dim sectionId As Integer = EnsureSection(conn, def.sectioncode, def.sectionname, def.sectiontype, def.parent, bgWorker)
        ' A negative id comes only from the write-rights check in EnsureSection.
        If sectionId < 0 Then Return False

        ' The name is derived the same way as in EnsureSection, so it points to the table that was
        ' found or created there.
        Dim tableName As String = $"tbl_{sectionId}"

        ' Citeste CSV și mapează header cu originally case
        Dim csvRecords = ReadCsvRecords(csvFile)
        ' A file with no records returns False; a header-only file continues and ends with zero
        ' rows loaded.
        If csvRecords.Count < 1 Then Return False
        ' Trimmed header names serve both as column names to add and as the COPY column list, so
        ' their order must match the field order of every record.
        Dim csvHeaders = ParseCsvLine(csvRecords(0)).Select(Function(h) h.Trim()).ToArray()

        ' Asigură că toate coloanele CSV există in tabel (case-sensitive cu quotes)
        Dim existingCols As New HashSet(Of String)(StringComparer.Ordinal)
        ' Column names are collected exactly as stored and compared ordinally, so "Sold" and
        ' "sold" count as different columns.
        Using cmd As New NpgsqlCommand("SELECT column_name FROM information_schema.columns WHERE table_schema = @s AND table_name = @t", conn)
            cmd.Parameters.AddWithValue("s", _schemaDosar)
            cmd.Parameters.AddWithValue("t", tableName)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read() : existingCols.Add(rdr.GetString(0)) : End While
            End Using
        End Using

        For Each col In csvHeaders
            If Not existingCols.Contains(col) Then
                ' The upper-cased header is checked against numericCols with a case-sensitive
                ' Contains, so numericCols must list upper-case names; e.g. header "Sold" is
                ' numeric only if "SOLD" is listed.
                Dim colType As String = If(numericCols.Contains(col.ToUpperInvariant()), "numeric(18,2) DEFAULT 0", "text")
                ' The name is quoted to keep its case, and embedded double quotes are doubled.
                ' These ALTERs run outside the transaction below, so added columns remain even if
                ' the import fails.
                Using alterCmd As New NpgsqlCommand($"ALTER TABLE {_schemaDosar}.{tableName} ADD COLUMN ""{col.Replace("""", """""")}"" {colType}", conn)
                    alterCmd.ExecuteNonQuery()
                End Using
                existingCols.Add(col)
                WriteDebugLog($"{sectionCode}: adaugata coloana ""{col}"" ({colType})")
            End If
        Next

        ' Import direct din CSV original (nu re-serializă).
        ' Filtreaza linia TOTAL (prima coloana = TOTAL) ca sa nu
        ' dubleze randurile in tabela sectiunii.
        Dim importedCount As Integer = 0
        ' The DELETE and COPY share one transaction, so a failure before Commit rolls back and
        ' leaves the previous rows in place.
        Using tx = conn.BeginTransaction()
            Using delCmd As New NpgsqlCommand($"DELETE FROM {_schemaDosar}.{tableName}", conn, tx)
                delCmd.ExecuteNonQuery()
            End Using
            ' Records are written as read from the file, so their CSV quoting passes straight to
            ' COPY. Columns not in the header take their defaults: id from the sequence,
            ' specialdata 0, RefName null.
            Using writer = conn.BeginTextImport($"COPY {_schemaDosar}.{tableName} ({String.Join(",", csvHeaders.Select(Function(c) $"""{c.Replace("""", """""")}"""))}) FROM STDIN WITH (FORMAT csv, DELIMITER ',')")
                ' records(0) e header, sarim
                For Each rec In csvRecords.Skip(1)
                    ' Skip rand TOTAL (prima coloana = TOTAL)
                    Dim fields = ParseCsvLine(rec)
                    ' Only the first field is tested for TOTAL, without regard to case. Such a row
                    ' is left out of both the table and importedCount.
                    If fields.Length > 0 AndAlso fields(0).Trim().Equals("TOTAL", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    ' Disposing the writer at the end of the Using block completes the COPY, which
                    ' must happen before Commit.
                    writer.WriteLine(rec)
                    importedCount += 1
                Next
            End Using
            tx.Commit()
        End Using

        ' Verificare post-import: numaram randurile efectiv scrise in tabela
        ' si le comparam cu numarul randurilor CSV (dupa ce am filtrat TOTAL).
        ' Reporting mesaj diferit in functie de match.
        Dim dbCount As Long = 0
        ' The count is taken after Commit on the same connection, so it reflects the committed
        ' table.
        Using chk As New NpgsqlCommand($"SELECT COUNT(*) FROM {_schemaDosar}.{tableName}", conn)
            dbCount = CLng(chk.ExecuteScalar())
        End Using
        ' On a mismatch the rows stay committed; only the message and the False result report the
        ' difference, e.g. CSV=120, DB=119.
        If dbCount = importedCount Then
            bgWorker.ReportProgress(0, $"[OK] {def.sectionname} ({sectionCode}): {dbCount} randuri")
        Else
            bgWorker.ReportProgress(0, $"[X] {sectionCode}: CSV={importedCount}, DB={dbCount}")
        End If
        Return (dbCount = importedCount)
    End Function

End Class
