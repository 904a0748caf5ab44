Imports System.IO
Imports Npgsql
Imports System.Text
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ' scriere in tabela documentelor
    Private Sub ImportaTranzactiiAnomalii(ByVal conn As NpgsqlConnection, ByVal sinteza As String, ByVal bgWorker As BackgroundWorker)
        ' sinteza = calea catre fisierul export-SAFT-SINTEZA_ANOMALII.csv
        ' Directorul contine fisiere export-SAFT-ANOMALIE_NNN-TRANZACTII.csv pentru fiecare anomalie
        ' cu tranzactiile din spatele anomaliei
        ' Se scot anomaliile in Panou anomalii panou, si tranzactiile din spatele anomaliilor in sectiunile SAFT.ANOMALII.NNN

        Try
            ' Pasul 1: Citeste sinteza - asociaza cod anomalie cu fisierul de tranzactii
            Dim dirSinteza As String = Path.GetDirectoryName(sinteza)
            Dim liniiSinteza() As String = File.ReadAllLines(sinteza)
            ' An empty summary file ends the import here, before any section is created and before
            ' stale sections are emptied.
            If liniiSinteza.Length < 1 Then Exit Sub

            ' Header names are matched exactly after trimming spaces and surrounding quotes, so
            ' the lookups below are case-sensitive: "COD" matches but "cod" does not.
            Dim hdrSinteza() As String = ParseCsvLine(liniiSinteza(0))
            Dim coloaneSinteza As List(Of String) = hdrSinteza.Select(Function(x) x.Trim().Trim(""""c)).ToList
            Dim idxCodSinteza = coloaneSinteza.IndexOf("COD")
            Dim idxAnomSinteza = coloaneSinteza.IndexOf("ANOMALIE")
            Dim idxFisier = coloaneSinteza.IndexOf("FISIER_TRANZACTII")
            ' COD and FISIER_TRANZACTII are required, and without either one the method returns
            ' before touching the database; ANOMALIE is optional and only supplies the
            ' description.
            If idxCodSinteza < 0 OrElse idxFisier < 0 Then Exit Sub

            ' Dictionar: cod_anomalie -> (fisier_tranzactii, anomalie_descr)
            Dim tranzactiiPeAnomalie As New Dictionary(Of String, Tuple(Of String, String))
            ' Each physical line of the summary is treated as one anomaly row, and blank lines are
            ' skipped.
            For Each lineRaw As String In liniiSinteza.Skip(1)
                If String.IsNullOrWhiteSpace(lineRaw) Then Continue For
                Dim cells() As String = ParseCsvLine(lineRaw).Select(Function(x) x.Trim().Trim(""""c)).ToArray()
                ' Rows too short to reach both required columns are skipped. For example, with COD
                ' at index 0 and FISIER_TRANZACTII at index 3, a row needs at least four cells.
                If cells.Length <= Math.Max(idxCodSinteza, idxFisier) Then Continue For
                Dim codA As String = cells(idxCodSinteza)
                Dim fisierTrz As String = cells(idxFisier)
                ' The description falls back to "" when the ANOMALIE column is absent or the row
                ' stops before it.
                Dim anomDesc As String = If(idxAnomSinteza >= 0 AndAlso idxAnomSinteza < cells.Length, cells(idxAnomSinteza), "")
                ' Only the first row for a code is kept, and later duplicates are ignored. A row
                ' with an empty file name registers nothing, so its code counts as absent in the
                ' orphan check of step 4.
                If fisierTrz <> "" AndAlso Not tranzactiiPeAnomalie.ContainsKey(codA) Then
                    tranzactiiPeAnomalie(codA) = Tuple.Create(fisierTrz, anomDesc)
                End If
            Next

            ' Pasul 2: Coloanele de exclus (sume/calcule) — la fel ca in sinteza anomalii
            Dim excludeCols As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
                "SUMA", "SUMA_VALUTA", "DIFERENTA_NOTA", "SID", "SIC", "SFD", "SFC",
                "RULAJ_DEBIT", "RULAJ_CREDIT", "SOLD_FINAL_NET_DECLARAT", "SOLD_FINAL_NET_RECALCULAT",
                "DIFERENTA_SOLD_FINAL", "VALOARE", "VALOARE_CHEIE", "BAZA", "TVA",
                "TVA_AUTOLICHIDAT", "TOTAL_CU_TVA_FACTURAT"
            }


            ' Pasul 3: Creeaza sectiunile de tranzactii pentru anomaliile cu tranzactiiPeAnomalie
            For Each kv In tranzactiiPeAnomalie.OrderBy(Function(x) x.Key)
                ' Codes are handled in sorted order, so tables are rebuilt and progress lines
                ' appear in code order whatever the order of the summary rows.
                Dim codAnomalie As String = kv.Key
                ' The transactions file name is resolved relative to the summary's own directory.
                Dim caleTranzactii As String = Path.Combine(dirSinteza, kv.Value.Item1)
                Dim descAnomalie As String = kv.Value.Item2

                ' A missing transactions file skips this code without creating or emptying its
                ' section. Because the code stays in the dictionary, step 4 also leaves that
                ' section's existing data untouched.
                If Not File.Exists(caleTranzactii) Then Continue For

                ' For example, code "012" gives "SAFT.ANOMALII.012". Step 4 recovers the code by
                ' removing exactly this prefix.
                Dim codSectiuneT As String = String.Format("SAFT.ANOMALII.{0}", codAnomalie)
                Dim numeSectiuneT As String = String.Format("Anomalia {0} - tranzactii: {1}", codAnomalie, descAnomalie)
                ' The display name is cut to 150 characters, so a long description is truncated
                ' rather than rejected.
                If numeSectiuneT.Length > 150 Then numeSectiuneT = numeSectiuneT.Substring(0, 150)

                ' Creeaza sectiunea daca nu exista (type 6 = tabel de date)
                Dim idSectiuneT As Integer = EnsureSection(conn, codSectiuneT, numeSectiuneT, 6, "SAFT.ANOMALII", bgWorker) ' ID-ul sectiunii

                ' EnsureSection is asked for a type 6 section under SAFT.ANOMALII. A negative id
                ' is taken to mean no section is available, and this anomaly is skipped without
                ' importing.
                If idSectiuneT < 0 Then Continue For

                ' The physical table is named after the section id. For example, id 57 in schema
                ' audit_a12 gives audit_a12.tbl_57.
                Dim tableNameT As String = String.Format("{0}.tbl_{1}", _schemaDosar, idSectiuneT)

                ' Citeste antetul CSV al tranzactiilor
                Dim trHeaderCols() As String = ParseCsvLine(File.ReadLines(caleTranzactii).First)
                ' The header is parsed separately to get the column names. An empty transactions
                ' file makes First throw, and the outer Catch then ends the whole import,
                ' including the remaining anomalies and step 4.
                Dim trCols As List(Of String) = trHeaderCols.Select(Function(x) x.Trim().Trim(""""c)).ToList

                ' Drop and recreate
                Using cmdDrop As New NpgsqlCommand(String.Format("DROP TABLE IF EXISTS {0} CASCADE", tableNameT), conn)
                    ' Dropping with CASCADE discards the previous import and anything depending on
                    ' it, so after each run the table holds only the current file's rows.
                    cmdDrop.ExecuteNonQuery()
                End Using

                ' Every CSV column becomes a text column named as in the header, with embedded
                ' quotes doubled for the quoted identifier, and a serial id is added in front. For
                ' example, header COD,DATA gives (id serial PRIMARY KEY, "COD" text, "DATA" text).
                ' A repeated header name makes this statement fail, and the import ends in the
                ' Catch.
                Dim comandaCreare As String = String.Format("CREATE TABLE {0} (id serial PRIMARY KEY", tableNameT) _
                    & String.Concat(trCols.Select(Function(c) String.Format(", ""{0}"" text", c.Replace("""", """""")))) & ")"
                Using cmd As New NpgsqlCommand(comandaCreare, conn)
                    cmd.ExecuteNonQuery()
                End Using

                ' COPY FROM STDIN pentru import rapid
                Using writer = conn.BeginTextImport(String.Format("COPY {0} ({1}) FROM STDIN WITH (FORMAT csv, HEADER true, DELIMITER ',')",
                    tableNameT, String.Join(",", trCols.Select(Function(c) String.Format("""{0}""", c.Replace("""", """"""))))))
                    ' The whole file, header included, is streamed unchanged. HEADER true makes
                    ' the server skip the first line, and the explicit column list maps fields by
                    ' position so that id is filled by its serial default. Closing the writer at
                    ' End Using completes the COPY, and a malformed line makes it fail into the
                    ' Catch.
                    For Each ln In File.ReadLines(caleTranzactii)
                        writer.WriteLine(ln)
                    Next
                End Using

                ' Numara inregistrarile importate
                Dim rowCount As Long = 0
                ' The count is read back from the table rather than from the file, so it reports
                ' the rows the server actually stored. A quoted field spanning two lines still
                ' counts as one row.
                Using nrCmd As New NpgsqlCommand(String.Format("SELECT COUNT(*) FROM {0}", tableNameT), conn)
                    rowCount = Convert.ToInt64(nrCmd.ExecuteScalar())
                End Using
                bgWorker.ReportProgress(0, String.Format("  [OK] {0}: {1} inregistrari din spatele anomaliei importate in dosar", codSectiuneT, rowCount))
            Next
            ' Pasul 4: Verifica sectiunile orfane - anomaliile care apar inca in Panou anomalii
            ' (dar nu mai sunt in sinteza) -> goleste sectiunea

            Dim sectiuniOrfanT As New List(Of Tuple(Of Integer, String))
            ' All anomaly sections are collected and the reader is closed before any other command
            ' runs, because a connection cannot execute new commands while a reader is open on it.
            Using cmdOrphan As New NpgsqlCommand(
                String.Format("SELECT id, sectioncode FROM {0}.structure WHERE sectioncode LIKE 'SAFT.ANOMALII.%'", _schemaDosar), conn)
                Using rdr As NpgsqlDataReader = cmdOrphan.ExecuteReader(CommandBehavior.Default)
                    While rdr.Read()
                        sectiuniOrfanT.Add(Tuple.Create(rdr.GetInt32(0), rdr.GetString(1)))
                    End While
                End Using
            End Using
            ' Only sections whose code is not a key in the dictionary are reset. The sections just
            ' imported, and those whose file was missing, are therefore never emptied here.
            For Each sec In sectiuniOrfanT
                ' Extrage codul anomaliei din sectioncode (SAFT.ANOMALII.NNN)
                Dim codA As String = sec.Item2.Substring("SAFT.ANOMALII.".Length)
                ' The LIKE pattern guarantees the literal prefix, so Substring always leaves the
                ' code. For example, "SAFT.ANOMALII.012" yields "012".
                If Not tranzactiiPeAnomalie.ContainsKey(codA) Then
                    ' Anomalia nu mai e in sinteza -> verifica permisiune si goleste
                    If PoateScrieInDosar(sec.Item2, "SAFT.ANOMALII") Then
                        ' Without write permission the old table is left in place and no progress
                        ' line is reported.
                        Dim tblName As String = String.Format("{0}.tbl_{1}", _schemaDosar, sec.Item1)
                        ' The table is replaced by a single INFORMATIE column holding one
                        ' explanatory row, so the section shows a message instead of transactions
                        ' that no longer apply.
                        Using cmdDrop As New NpgsqlCommand(String.Format("DROP TABLE IF EXISTS {0} CASCADE", tblName), conn)
                            cmdDrop.ExecuteNonQuery()
                        End Using
                        Using cmdCr As New NpgsqlCommand(
                            String.Format("CREATE TABLE {0} (id serial PRIMARY KEY, ""INFORMATIE"" text)", tblName), conn)
                            cmdCr.ExecuteNonQuery()
                        End Using
                        Using cmdIns As New NpgsqlCommand(
                            String.Format("INSERT INTO {0} (""INFORMATIE"") VALUES (@m)", tblName), conn)
                            ' The message carries the local processing time as dd.MM.yyyy HH:mm
                            ' and is passed as a parameter rather than spliced into the SQL.
                            cmdIns.Parameters.AddWithValue("m", String.Format("Anomalia nu mai apare la procesarea SAF-T din {0:dd.MM.yyyy HH:mm}", DateTime.Now))
                            cmdIns.ExecuteNonQuery()
                        End Using
                        bgWorker.ReportProgress(0, String.Format("  [OK] {0}: anomalia nu mai apare - sectiunea golita", sec.Item2))
                    End If
                End If
            Next

        Catch ex As Exception
            ' Any exception from any step ends the method here. It is reported once to the
            ' progress log, with full details in the debug log, and is not rethrown. Tables
            ' already rebuilt for earlier codes keep their new contents.
            bgWorker.ReportProgress(0, String.Format("  [!] Importul tranzactiilor din spatele anomaliilor a esuat: {0}", ex.Message))
            WriteDebugLog("Import tranzactii anomalii: " & ex.ToString())
        End Try
    End Sub

    ' Asigura existenta sectiunilor SAFT in dosar: cod-uri tranzactionale,
    ' balanta, plan conturi si anomalii.
    ' Daca parintele nu exista, foloseste folderul 'Date SAFT' (creat la nevoie).
    Private Function EnsureSaftSections(ByVal conn As NpgsqlConnection, ByVal group As String, ByVal bgWorker As BackgroundWorker) As Boolean
        ' The sections are handled in list order, so a section whose parent appears earlier in the
        ' same list finds that parent once it has been inserted.
        Dim sections As List(Of (code As String, name As String, type As Integer, parent As String)) = SectiuniSaft(group)

        ' Mai intai verifica drepturile de scriere pe ALTE SECTIUNI,
        ' pentru toate sectiunile din grup
        For Each sec In sections
            ' Permission is checked for every section before anything is written, so a denial on
            ' any one returns False with nothing created for the group.
            If Not PoateScrieInDosar(sec.code, sec.parent) Then
                bgWorker.ReportProgress(0, String.Format("  [ACCES] Fara drept de scriere pe {0} - datele nu se incarca in aceasta parte a dosarului", sec.code))
                WriteDebugLog(String.Format("Acces refuzat: {0} -> {1} / {2}", _drepturi?.Utilizator?.Username, _codDosar, sec.code))
                Return False
            End If
        Next

        ' Second pass: each section is looked up by code, created if missing, and given its
        ' physical table.
        For Each sec In sections
            ' Verifica daca sectiunea exista deja
            Dim secId As Integer = -1
            Using cmd As New NpgsqlCommand(
                String.Format("SELECT id FROM {0}.structure WHERE sectioncode = @code", _schemaDosar), conn)
                cmd.Parameters.AddWithValue("code", sec.code)
                Dim result = cmd.ExecuteScalar()
                If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                    secId = CInt(result)
                End If
            End Using

            ' An existing section is kept as it is. Its table is neither dropped nor checked.
            If secId >= 0 Then
                bgWorker.ReportProgress(0, String.Format("  [OK] {0} exista (id={1})", sec.code, secId))
                Continue For
            End If

            ' Cauta id-ul parintelui
            Dim parentId As Integer = -1
            Using cmdParent As New NpgsqlCommand(
                String.Format("SELECT id FROM {0}.structure WHERE sectioncode = @code", _schemaDosar), conn)
                cmdParent.Parameters.AddWithValue("code", sec.parent)
                Dim result = cmdParent.ExecuteScalar()
                If result IsNot Nothing AndAlso Not IsDBNull(result) Then
                    parentId = CInt(result)
                End If
            End Using

            ' A missing parent among the six listed codes falls back to the 'SAFT' folder. Any
            ' other missing parent returns False, and sections already created earlier in this
            ' loop stay in place.
            If parentId < 0 Then
                If sec.parent = "H.DT" OrElse sec.parent = "J.DT" OrElse sec.parent = "N.DT" OrElse sec.parent = "O.DT" OrElse
                   sec.parent = "K" OrElse sec.parent = "SAFT" Then
                    bgWorker.ReportProgress(0, String.Format("  [INFO] Parent '{0}' nu exista — se foloseste fallback 'Date SAFT'", sec.parent))
                    Dim fallbackId As Integer = -1
                    Using cmdFb As New NpgsqlCommand(
                        String.Format("SELECT id FROM {0}.structure WHERE sectioncode = 'SAFT'", _schemaDosar), conn)
                        Dim rFallback = cmdFb.ExecuteScalar()
                        If rFallback IsNot Nothing AndAlso Not IsDBNull(rFallback) Then fallbackId = CInt(rFallback)
                    End Using
                    ' The fallback folder is created at the root (parent 0) as type 1 only when
                    ' absent, so later sections in the same call find it through the SELECT above.
                    If fallbackId < 0 Then
                        Using cmdNewFb As New NpgsqlCommand(
                            String.Format("INSERT INTO {0}.structure (sectioncode, sectionname, sectiontype, parent, createdby) ", _schemaDosar) _
                            & "VALUES ('SAFT', 'Date SAFT', 1, 0, 'Administrator') RETURNING id", conn)
                            fallbackId = CInt(cmdNewFb.ExecuteScalar())
                        End Using
                        bgWorker.ReportProgress(0, String.Format("  [OK] Creat folder 'Date SAFT' (id={0}, parent=0)", fallbackId))
                    Else
                        bgWorker.ReportProgress(0, String.Format("  [OK] Folder 'Date SAFT' exista deja (id={0})", fallbackId))
                    End If
                    parentId = fallbackId
                Else
                    bgWorker.ReportProgress(0, String.Format("  EROARE: Nu s-a gasit parent '{0}' pentru '{1}'!", sec.parent, sec.code))
                    Return False
                End If
            End If

            ' Insereaza in structure
            Using cmdInsert As New NpgsqlCommand(
                String.Format("INSERT INTO {0}.structure (sectioncode, sectionname, sectiontype, parent, createdby) ", _schemaDosar) _
                & "VALUES (@code, @name, @type, @parent, 'Administrator') RETURNING id", conn)
                ' The insert is parameterized, and RETURNING id supplies the new id that names the
                ' physical table below.
                cmdInsert.Parameters.AddWithValue("code", sec.code)
                cmdInsert.Parameters.AddWithValue("name", sec.name)
                cmdInsert.Parameters.AddWithValue("type", sec.type)
                cmdInsert.Parameters.AddWithValue("parent", parentId)
                secId = CInt(cmdInsert.ExecuteScalar())
            End Using
            bgWorker.ReportProgress(0, String.Format("  [OK] Creat {0} (id={1}, type={2}, parent={3})", sec.code, secId, sec.type, parentId))

            ' Creeaza tabelul fizic (table + sequence pentru tabele de date, id=1 pentru note text)
            Dim tabelSectiune As String = String.Format("tbl_{0}", secId)
            ' Type 6 gets a data table with its own sequence and type 2 gets a one-row text note.
            ' Any other type gets only its structure row and no physical table.
            If sec.type = 6 Then
                ' For example, id 57 gives table tbl_57 and sequence tbl_57_id_seq.
                Dim sequenceName As String = String.Format("{0}_id_seq", tabelSectiune)
                ' A leftover table or sequence with the same name is dropped first, so the CREATE
                ' statements cannot fail on a name clash.
                Using cmdDropTbl As New NpgsqlCommand(
                    String.Format("DROP TABLE IF EXISTS {0}.{1} CASCADE", _schemaDosar, tabelSectiune), conn)
                    cmdDropTbl.ExecuteNonQuery()
                End Using
                Using cmdDropSeq As New NpgsqlCommand(
                    String.Format("DROP SEQUENCE IF EXISTS {0}.{1} CASCADE", _schemaDosar, sequenceName), conn)
                    cmdDropSeq.ExecuteNonQuery()
                End Using
                ' The sequence is created before the table because the table's id default calls
                ' nextval on it.
                Using cmdCrSeq As New NpgsqlCommand(
                    String.Format("CREATE SEQUENCE {0}.{1}", _schemaDosar, sequenceName), conn)
                    cmdCrSeq.ExecuteNonQuery()
                End Using
                ' The data table starts with only id, RefName and specialdata; any other columns
                ' have to be added by other code.
                Using cmdTrTbl As New NpgsqlCommand(
                    String.Format("CREATE TABLE {0}.{1} (", _schemaDosar, tabelSectiune) _
                    & String.Format("id integer NOT NULL DEFAULT nextval('{0}.{1}'::regclass), ", _schemaDosar, sequenceName) _
                    & """RefName"" integer, specialdata bigint DEFAULT 0, " _
                    & String.Format("CONSTRAINT {0}_pkey PRIMARY KEY (id)", tabelSectiune) _
                    & ") WITH (OIDS = FALSE, autovacuum_enabled = TRUE)", conn)
                    cmdTrTbl.ExecuteNonQuery()
                End Using
                ' Ownership and grants on both the table and its sequence go to fixed roles, so
                ' every section table gets the same access.
                Using cmdOwn As New NpgsqlCommand(
                    String.Format("ALTER TABLE {0}.{1} OWNER TO priratia", _schemaDosar, tabelSectiune), conn)
                    cmdOwn.ExecuteNonQuery()
                End Using
                Using cmdGr As New NpgsqlCommand(
                    String.Format("GRANT ALL ON TABLE {0}.{1} TO priratia", _schemaDosar, tabelSectiune), conn)
                    cmdGr.ExecuteNonQuery()
                End Using
                Using cmdGrA As New NpgsqlCommand(
                    String.Format("GRANT ALL ON TABLE {0}.{1} TO priratia_admins WITH GRANT OPTION", _schemaDosar, tabelSectiune), conn)
                    cmdGrA.ExecuteNonQuery()
                End Using
                Using cmdGrS As New NpgsqlCommand(
                    String.Format("GRANT ALL ON SEQUENCE {0}.{1} TO priratia", _schemaDosar, sequenceName), conn)
                    cmdGrS.ExecuteNonQuery()
                End Using
                Using cmdGrSa As New NpgsqlCommand(
                    String.Format("GRANT ALL ON SEQUENCE {0}.{1} TO priratia_admins WITH GRANT OPTION", _schemaDosar, sequenceName), conn)
                    cmdGrSa.ExecuteNonQuery()
                End Using
                WriteDebugLog(String.Format("  Creat tabel {0}.{1} (date + sequence)", _schemaDosar, tabelSectiune))
                bgWorker.ReportProgress(0, String.Format("  [OK] Creat sectiune {0}", sec.code))
            ElseIf sec.type = 2 Then
                ' The text note table follows the same drop, create, owner and grant steps as a
                ' data table, but has no sequence.
                Using cmdDropTbl As New NpgsqlCommand(
                    String.Format("DROP TABLE IF EXISTS {0}.{1} CASCADE", _schemaDosar, tabelSectiune), conn)
                    cmdDropTbl.ExecuteNonQuery()
                End Using
                Using cmdCrTbl As New NpgsqlCommand(
                    String.Format("CREATE TABLE {0}.{1} (", _schemaDosar, tabelSectiune) _
                    & "id integer NOT NULL DEFAULT 1, txt text, " _
                    & String.Format("CONSTRAINT {0}_pkey PRIMARY KEY (id)", tabelSectiune) _
                    & ") WITH (OIDS = FALSE, autovacuum_enabled = TRUE)", conn)
                    cmdCrTbl.ExecuteNonQuery()
                End Using
                Using cmdInit As New NpgsqlCommand(
                    String.Format("ALTER TABLE {0}.{1} OWNER TO priratia", _schemaDosar, tabelSectiune), conn)
                    cmdInit.ExecuteNonQuery()
                End Using
                Using cmdGr As New NpgsqlCommand(
                    String.Format("GRANT ALL ON TABLE {0}.{1} TO priratia", _schemaDosar, tabelSectiune), conn)
                    cmdGr.ExecuteNonQuery()
                End Using
                Using cmdGrA As New NpgsqlCommand(
                    String.Format("GRANT ALL ON TABLE {0}.{1} TO priratia_admins WITH GRANT OPTION", _schemaDosar, tabelSectiune), conn)
                    cmdGrA.ExecuteNonQuery()
                End Using
                ' The note starts with one row (id 1, txt NULL). With id defaulting to 1 as the
                ' primary key, it can hold only one row.
                Using cmdInit As New NpgsqlCommand(
                    String.Format("INSERT INTO {0}.{1} (id) VALUES (1)", _schemaDosar, tabelSectiune), conn)
                    cmdInit.ExecuteNonQuery()
                End Using
                WriteDebugLog(String.Format("  Creat tabel {0}.{1} (nota text + rand initial)", _schemaDosar, tabelSectiune))
                bgWorker.ReportProgress(0, String.Format("  [OK] Creat sectiune {0}", sec.code))
            End If
        Next

        ' True means every section in the group either existed already or was created.
        Return True
    End Function

    ''' <summary>
    ''' Converts plain text (with ASCII tables) to an RTF document.
    ''' Tables use \intbl syntax with single-line cell borders.
    ''' Bold column headers use \b/\b0 tags. Column widths are calculated in twips.
    ''' </summary>
    ''' <param name="plainText">Text that may contain ASCII tables</param>
    ''' <returns>Valid RTF document string</returns>
    Private Shared Function TextToRtf(plainText As String) As String
        ' The RTF is built in one pass: fixed header tables first, then each line as a paragraph
        ' or as part of a table, then the closing brace.
        Dim sb As New System.Text.StringBuilder()

        ' RTF document header
        sb.Append("{\rtf1\deff0")
        sb.Append("{\fonttbl{\f0 Times New Roman;}}")
        ' Color 0 is black and is used by \cf0 in paragraphs; color 1 is blue and is used only by
        ' the Hyperlink style.
        sb.Append("{\colortbl\red0\green0\blue0 ;\red0\green0\blue255 ;}")
        sb.Append("{\*\listoverridetable}")
        sb.Append("{\stylesheet {\ql\cf0 Normal;}")
        sb.Append("{\*\cs1\cf0 Default Paragraph Font;}")
        sb.Append("{\*\cs2\sbasedon1\cf0 Line Number;}")
        sb.Append("{\*\cs3\ul\cf1 Hyperlink;}}")
        ' \sectd resets the section formatting to defaults before the body.
        sb.Append("\sectd")

        ' Parse lines and convert ASCII tables to RTF tables on-the-fly
        Dim lines() As String = plainText.Replace(vbCrLf, vbLf).Split(vbLf)
        ' CRLF is normalized to LF before splitting. A lone CR stays inside the line text.
        Dim i As Integer = 0
        ' i is advanced by hand because a table consumes several lines at once.
        While i < lines.Length
            ' Try table detection: a data line followed by a separator line means ASCII table
            If i + 1 < lines.Length AndAlso Not String.IsNullOrWhiteSpace(lines(i)) AndAlso
               IsSeparatorLine(lines(i + 1)) Then
                ' Collect all table lines (header + data until blank line or end)
                Dim headerLine As String = lines(i)
                ' A table needs a non-blank line followed by a separator, and the header must
                ' split into at least two columns. Otherwise the header is written as a paragraph,
                ' and the separator becomes the next paragraph.
                Dim colStarts As List(Of Integer) = DetectColumnPositions(headerLine)
                If colStarts.Count >= 2 Then
                    ' Collect data rows until non-table line
                    Dim dataRows As New List(Of String)
                    ' Data starts after the separator and runs to the first blank or
                    ' whitespace-only line or the end of the text. Separator lines inside the
                    ' table, such as one above a totals row, are dropped.
                    Dim j As Integer = i + 2
                    While j < lines.Length AndAlso Not String.IsNullOrWhiteSpace(lines(j))
                        If IsSeparatorLine(lines(j)) Then
                            j += 1
                            Continue While
                        End If
                        dataRows.Add(lines(j))
                        j += 1
                    End While

                    EmitRtfTable(sb, headerLine, dataRows, colStarts)
                    ' i now points at the line that ended the table, which the next iteration
                    ' writes as an ordinary paragraph.
                    i = j ' Skip past the table lines
                    Continue While
                End If
            End If
            ' Regular text line
            EmitRtfParagraph(sb, lines(i))
            i += 1
        End While

        ' This brace closes the group opened by {\rtf1.
        sb.Append("}")
        Return sb.ToString()
    End Function

    ''' <summary>Detects separator lines (at least 10 characters, at least 80% dashes).</summary>
    Private Shared Function IsSeparatorLine(line As String) As Boolean
        If String.IsNullOrWhiteSpace(line) Then Return False
        Dim t As String = line.Trim()
        ' The line is trimmed first, so indentation counts toward neither the length nor the dash
        ' share.
        If t.Length < 10 Then Return False
        Dim dashCount As Integer = 0
        For Each ch As Char In t
            If ch = "-"c Then dashCount += 1
        Next
        ' CInt rounds the threshold. For example, 10 characters need 8 dashes and 12 characters
        ' need 10 (from 9.6).
        Return dashCount >= CInt(t.Length * 0.8)
    End Function

    ''' <summary>Detects column start positions from a header line (2+ spaces = column boundary).</summary>
    Private Shared Function DetectColumnPositions(headerLine As String) As List(Of Integer)
        Dim result As New List(Of Integer)
        Dim spaceStreak As Integer = 0
        ' Starting with inToken True lets the first non-space character open column 0 even when
        ' the header is indented.
        Dim inToken As Boolean = True ' Start of line is always a column boundary
        For i As Integer = 0 To headerLine.Length - 1
            If headerLine(i) = " "c Then
                spaceStreak += 1
                inToken = True
            Else
                If inToken Then
                    ' Start of a new token: col 0 always, subsequent needs 2+ preceding spaces
                    If result.Count = 0 OrElse spaceStreak >= 2 Then
                        result.Add(i)
                    End If
                End If
                spaceStreak = 0
                inToken = False
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Finds split points between adjacent columns in the header line:
    ''' the position right after the last non-space character of the preceding column's header.
    ''' </summary>
    Private Shared Function FindColumnSplitPoints(headerLine As String, colStarts As List(Of Integer)) As List(Of Integer)
        ' One split is produced per pair of adjacent columns. With starts {0, 6, 22}, column 0's
        ' text ends at index 3 and column 1's at 18, so the splits are {4, 19}.
        Dim splits As New List(Of Integer)
        For ci As Integer = 0 To colStarts.Count - 2
            ' Find the end (last non-space char) of the current column's header text
            Dim colEnd As Integer = colStarts(ci)
            For k As Integer = colStarts(ci) To colStarts(ci + 1) - 1
                If headerLine(k) <> " "c Then colEnd = k
            Next
            ' Split point is right after the last non-space char
            splits.Add(colEnd + 1)
        Next
        Return splits
    End Function

    ''' <summary>
    ''' Emits a table as \trowd/\cell/\row rows.
    ''' Bold header cells use \b/\b0. Column widths in twips (9500 total page width).
    ''' </summary>
    Private Shared Sub EmitRtfTable(sb As System.Text.StringBuilder, headerLine As String, dataRows As List(Of String), colStarts As List(Of Integer))
        ' Calculate max line length for width proportions
        Dim maxLen As Integer = headerLine.Length
        For Each row In dataRows
            If row.Length > maxLen Then maxLen = row.Length
        Next
        If maxLen < 1 Then maxLen = 1

        ' Find column split points between adjacent columns so separator lines align with data
        Dim splits As List(Of Integer) = FindColumnSplitPoints(headerLine, colStarts)

        ' Build extraction ranges for EmitRtfTableRow: both row and header share the same boundaries
        Dim extractStarts As New List(Of Integer) ' char position where each column's text starts
        ' Each column spans from the previous split to the next one, so data that begins left of
        ' its header (such as right-aligned numbers) stays in that column.
        extractStarts.Add(0)
        For Each sp In splits : extractStarts.Add(sp) : Next

        Dim extractEnds As New List(Of Integer) ' char position where each column's text ends
        For Each sp In splits : extractEnds.Add(sp) : Next
        extractEnds.Add(maxLen)

        ' Convert to relative twip widths, normalizing to total page width
        Dim relTwips As New List(Of Integer)
        For j As Integer = 0 To colStarts.Count - 1
            ' \cellx takes absolute right edges, so these values are cumulative positions rather
            ' than widths. For example, with splits {4, 19} and maxLen 30 they are 1267, 6017 and
            ' 9500.
            relTwips.Add(CInt(extractEnds(j) / maxLen * 9500))
        Next

        ' Header row — bold cells
        EmitRtfTableRow(sb, headerLine, extractStarts, extractEnds, relTwips, True)

        ' Data rows — regular cells
        For Each row In dataRows
            EmitRtfTableRow(sb, row, extractStarts, extractEnds, relTwips, False)
        Next
    End Sub

    ''' <summary>Emits a single \trowd/\cell/\row row.</summary>
    Private Shared Sub EmitRtfTableRow(sb As System.Text.StringBuilder, line As String, _
        extractStarts As List(Of Integer), extractEnds As List(Of Integer), _
        twipPositions As List(Of Integer), isHeader As Boolean)
        ' The column count comes from the extraction ranges, so the header and every data row get
        ' the same number of cells.
        Dim nCols As Integer = extractStarts.Count
        sb.Append("\trowd\trgaph70")
        ' Cell definitions
        For j As Integer = 0 To nCols - 1
            ' Every cell gets a single 10-twip border on all four sides.
            sb.Append("\clbrdrt\brdrs\brdrw10")
            sb.Append("\clbrdrb\brdrs\brdrw10")
            sb.Append("\clbrdrl\brdrs\brdrw10")
            sb.Append("\clbrdrr\brdrs\brdrw10")
            sb.Append(String.Format("\cellx{0}", twipPositions(j)))
        Next
        ' Cell text (using same extraction boundaries as column detection)
        For j As Integer = 0 To nCols - 1
            Dim colStart As Integer = extractStarts(j)
            Dim extractEnd As Integer = extractEnds(j)
            Dim cellText As String = ""
            ' A row shorter than a column's start gives an empty cell, and the end is capped at
            ' the row length, so short rows never throw.
            If colStart < line.Length Then
                Dim len As Integer = Math.Min(extractEnd, line.Length) - colStart
                If len > 0 Then cellText = line.Substring(colStart, len).Trim()
            End If
            Dim rtfText As String = EscapeRtfText(cellText)
            If isHeader Then
                ' Bold is switched on and off inside each header cell, so it never carries into
                ' the data rows.
                sb.Append(String.Format("\pard\intbl\b {0}\b0\cell", rtfText))
            Else
                sb.Append(String.Format("\pard\intbl {0}\cell", rtfText))
            End If
        Next
        sb.Append("\row")
    End Sub

    ''' <summary>Emits a regular text paragraph.</summary>
    Private Shared Sub EmitRtfParagraph(sb As System.Text.StringBuilder, line As String)
        ' An empty line becomes an empty paragraph. A whitespace-only line is not empty here and
        ' is written as text.
        If String.IsNullOrEmpty(line) Then
            sb.Append("\pard\plain\ql\par")
            Return
        End If
        Dim rtfText As String = EscapeRtfText(line)
        ' \plain resets character formatting from the previous paragraph, and the text sits in its
        ' own group with color 0.
        sb.Append(String.Format("\pard\plain\ql{{\cf0 {0}}}\par", rtfText))
    End Sub

    ''' <summary>Escapes RTF special characters and converts non-ASCII chars to \uN\'XX.</summary>
    Private Shared Function EscapeRtfText(text As String) As String
        Dim sb As New System.Text.StringBuilder()
        For Each ch As Char In text
            Select Case ch
                ' Backslash and braces are the RTF control characters and must be escaped to
                ' appear as text.
                Case "\"c
                    sb.Append("\\")
                Case "{"c
                    sb.Append("\{")
                Case "}"c
                    sb.Append("\}")
                Case Else
                    Dim cp As Integer = AscW(ch)
                    If cp > 127 Then
                        sb.Append(String.Format("\u{0}\'{1:x2}", cp, cp And 255))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function

End Class
