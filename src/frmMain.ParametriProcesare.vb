' Extracts a year-month period code from an XML export's header and handles a few main-form
' actions: opening help pages in the default browser and showing the journal dialog after logging
' that it was opened. Alongside the form, plain data classes carry processing options, per-section
' row counts and code/filename pairs for display.
Imports System.IO
Imports System.Net.Http
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports System.Xml
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Streams the XML forward-only and returns "yyyyMM" from the first usable header value, so
    ''' SelectionStartDate "2023-04-15" gives "202304". Returns Nothing if no value is found, if a
    ''' body section is reached first, or if any exception occurs, parse errors included.
    ''' </summary>
    Private Function GetMonthFromXml(xmlPath As String) As String
        Try
            Dim periodStart As String = Nothing
            Dim periodStartYear As String = Nothing

            Using reader As XmlReader = XmlReader.Create(xmlPath)
                While reader.Read()
                    If reader.NodeType = XmlNodeType.Element Then
                        Select Case reader.LocalName
                            Case "SelectionStartDate"
                                Dim m = Regex.Match(reader.ReadString().Trim(), "^(\d{4})-(\d{2})")
                                If m.Success Then Return m.Groups(1).Value & m.Groups(2).Value
                            ' PeriodStart is only combined when PeriodStartYear is read
                            ' afterwards. If the year comes first, this pair yields nothing.
                            Case "PeriodStart"
                                periodStart = reader.ReadString().Trim()
                            Case "PeriodStartYear"
                                periodStartYear = reader.ReadString().Trim()
                                If periodStart IsNot Nothing AndAlso periodStartYear IsNot Nothing Then
                                    ' With PeriodStart "4" and PeriodStartYear "2023", the result
                                    ' is "202304". A non-numeric month throws, and the catch turns
                                    ' that into Nothing.
                                    Return periodStartYear & Integer.Parse(periodStart).ToString("D2")
                                End If
                            ' Header values are expected before these sections, so scanning stops
                            ' here instead of reading a large file to its end.
                            Case "GeneralLedgerEntries", "MasterFiles", "SourceDocuments"
                                Exit While
                        End Select
                    End If
                End While
            End Using
        Catch
        End Try
        Return Nothing
    End Function

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        ' UseShellExecute must be True for a URL to open in the default browser on modern .NET.
        Process.Start(New ProcessStartInfo("https://support.example/saft") With {.UseShellExecute = True})
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Process.Start(New ProcessStartInfo("https://support.example/saft/manual") With {.UseShellExecute = True})
    End Sub

    Private Sub OpenJournal()
        ' The log entry is written before the modal dialog opens. The Using block disposes the
        ' form once the dialog closes.
        JurnalAplicatii.Scrie("JURNAL_DESCHIS", "OK", Nothing, Nothing, Nothing)
        Using journalForm As New frmJurnal(_connectionString)
            journalForm.ShowDialog(Me)
        End Using
    End Sub

End Class

''' <summary>
''' Proc flags choose which sections run and default to on. SkipDb flags default to off and opt a
''' section out of database writes.
''' </summary>
Friend Class ProcessParams
    Public Property FolderPath As String
    Public Property CUI As String
    Public Property Suprascriere As Boolean
    Public Property ProcBalante As Boolean = True
    Public Property ProcRJ As Boolean = True
    Public Property ProcClienti As Boolean = True
    Public Property ProcVanzari As Boolean = True
    Public Property ProcFurnizori As Boolean = True
    Public Property ProcAchizitii As Boolean = True
    Public Property ProcPlati As Boolean = True
    Public Property SkipDbBalante As Boolean = False
    Public Property SkipDbRJ As Boolean = False
    Public Property SkipDbClienti As Boolean = False
    Public Property SkipDbFurnizori As Boolean = False
    Public Property SkipDbVanzari As Boolean = False
    Public Property SkipDbAchizitii As Boolean = False
    Public Property SkipDbPlati As Boolean = False
    Public Property ProcTaxe As Boolean = True
    Public Property SkipDbTaxe As Boolean = False
    Public Property ProcExcel As Boolean = True
    Public Property SuprascrieB51 As Boolean = False
End Class

Friend Class SectionDataInfo
    Public Property GroupFlag As String
    Public Property DisplayName As String
    Public Property RowCount As Long
    Public Property SectionCodes As String()
End Class

Friend Class DosarItem
    Public Property Code As String
    Public Property Filename As String

    Public Sub New(code As String, filename As String)
        Me.Code = code
        Me.Filename = filename
    End Sub

    ''' <summary>
    ''' Used as list display text, so code "A1" with file "x.xml" shows "A1 - x.xml".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return $"{Code} - {Filename}"
    End Function
End Class
