Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Timers
Imports System.Threading
Imports Npgsql
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Text.Json

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

#Region "Declarations"

    ''' <summary>
    ''' This is the ANSI entry point, so the library path is converted to the ANSI code page.
    ''' Characters outside that code page cannot be passed.
    ''' </summary>
    Private Declare Function LoadLibrary Lib "kernel32" Alias "LoadLibraryA" (ByVal lpFileName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32" (ByVal hModule As IntPtr) As Boolean
    Private Declare Function GetProcAddress Lib "kernel32" (ByVal hModule As IntPtr, ByVal lpProcName As String) As IntPtr
    Private Declare Function GetLastError Lib "kernel32" () As Int32

    ''' <summary>
    ''' WithEvents lets Handles clauses attach to this worker's events.
    ''' </summary>
    Private WithEvents bgWorker As New BgWorkerCuDurate
    Private _logFilePath As String = Nothing

    ' =============================================================
    '  DEBUG ENCRYPTED LOG
    ' =============================================================
    ' Obiect lock pentru sincronizare
    Private ReadOnly _debugLogLock As New Object()
    ' Folderul în care se vor stoca jurnalele criptate
    Private _debugLogFolder As String = Nothing
    ' Stream-ul spre fișierul de jurnal criptat
    Private _debugLogStream As System.IO.FileStream = Nothing
    ' Cheia AES pentru jurnalul criptat
    Private _debugAesKey As Byte() = Nothing
    ' Cheia HMAC pentru jurnalul criptat
    Private _debugHmacKey As Byte() = Nothing
    ' Buffer-ul de linii de jurnal
    Private _debugLogBuffer As List(Of String) = New List(Of String)
    Private _currentBklPath As String = Nothing
    Private _connectionString As String = Nothing
    Private _codDosar As String = Nothing
    Private _schemaDosar As String = Nothing
    ' Cod dosar fixat
    Private _dosarFixat As Boolean = False
    Private _utilizator As UtilizatorPriratia = Nothing
    Private _autentificareAnulata As Boolean = False
    Private _drepturi As SesiuneDrepturi = Nothing
    ''' <summary>
    ''' A checkbox added more than once is kept only once.
    ''' </summary>
    Private ReadOnly _moduleDezactivate As New HashSet(Of CheckBox)
    ''' <summary>Numele modulelor procesate în această sesiune.</summary>
    Private _moduleProcesate As String = ""
    Private ReadOnly _comenziDosarModificate As New List(Of String)
    ''' <summary>
    ''' This is set when the form instance is built, not when processing starts, so it measures the
    ''' whole session.
    ''' </summary>
    Private ReadOnly _momentStartSesiune As DateTime = DateTime.Now
    ''' <summary>
    ''' This holds DateTime.MinValue until processing first sets it.
    ''' </summary>
    Private _momentStartProcesare As DateTime
    ''' <summary>Etapele planificate.</summary>
    Private _etapePlanificate As New List(Of Integer)
    Private _ultimProcent As Integer = 0
    ''' <summary>
    ''' This stays Nothing until filled, so readers must check for Nothing first.
    ''' </summary>
    Private _randuriInainte As Dictionary(Of String, Long) = Nothing
    ' Erori care au apărut în cursul procesării unui fișier SAF-T (utilizate pentru raportarea rezultatului)
    Private ReadOnly _eroriProcesare As New List(Of String)
    ' Dezactivează integrarea cu Excel pentru rularea actuală. Dacă True, generarea şi actualizarea
    ' fișerelor Excel va fi omisă.
    Private _faraExcel As Boolean
    ''' <summary>
    ''' This starts as an empty string, not Nothing.
    ''' </summary>
    Private _decizieB51 As String = ""
    Private _btnJurnal As Button = Nothing
    Private _tempScriptsDir As String = Nothing
    ''' <summary>
    ''' Keys use the default comparer, so lookups are case-sensitive.
    ''' </summary>
    Private _scriptMap As New Dictionary(Of String, String)
    ' ── PriratiaAuditManager integration ────────────────────────────────
    Private _caleaPriratiaAuditManager As String = Nothing
    ' ── Date licență Saft ────────────────────────────────────────────
    Private _numeLicenta As String = Nothing
    Private _numarSerial As String = Nothing
    Private _codActivare As String = Nothing
    Private _tipLicenta As String = Nothing
    Private _motivLicenta As String = Nothing
    ' ── Calea fișierului index.html al pachetului de update ─────────
    Private _indexHtmlPath As String = Nothing
#End Region

    ''' <summary>
    ''' InitializeComponent must run first. Until it does, the control fields are Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' When disposing is False the call comes from the finalizer, so managed components are
            ' left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Finally makes sure the base form is disposed even if disposing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
