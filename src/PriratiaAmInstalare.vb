' Reads the application's settings as non-blank strings from one registry key under HKCU and HKLM.
' The presence of a per-user TipInstalare value decides which hive takes precedence. SursaValorii
' reports which hive Citeste's lookup would use for a name, and the HKLM reader tries the 32-bit
' registry view before the 64-bit one. It also builds a list of username and password pairs from
' Base64 strings and PriratiaSecrete.
Imports System.Text
Imports Microsoft.Win32

Friend Module PriratiaAmInstalare

    Private Const Cheie As String = "Software\PRIRATIA Audit Manager"

    Public Function Citeste(nume As String) As String
        ' o instalare per utilizator (HKCU)
        ' inlocuieste valoarea instalarii per masina (HKLM)
        Dim afost_per_utilizator As String
        ' A per-user install prefers HKCU and falls back to HKLM; otherwise the order is reversed.
        If EsteInstalarePerUtilizator() Then
            afost_per_utilizator = CitesteHKCU(nume)
            If afost_per_utilizator IsNot Nothing Then Return afost_per_utilizator
            Return CitesteHKLM(nume)
        End If
        afost_per_utilizator = CitesteHKLM(nume)
        If afost_per_utilizator IsNot Nothing Then Return afost_per_utilizator
        Return CitesteHKCU(nume)
    End Function

    Public Function EsteInstalarePerUtilizator() As Boolean
        ' Any non-blank TipInstalare value in HKCU marks a per-user install; its content is not
        ' examined.
        Return CitesteHKCU("TipInstalare") IsNot Nothing
    End Function

    Public Function SursaValorii(nume As String) As String
        Dim cu = CitesteHKCU(nume)
        Dim ml = CitesteHKLM(nume)
        If cu Is Nothing AndAlso ml Is Nothing Then Return "lipsa"
        ' Mirrors Citeste's precedence; "lipsa" means neither hive holds a non-blank value.
        If EsteInstalarePerUtilizator() Then Return If(cu IsNot Nothing, "HKCU", "HKLM")
        Return If(ml IsNot Nothing, "HKLM", "HKCU")
    End Function

    Private Function CitesteHKCU(nume As String) As String
        Try
            Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(Cheie, False)
                Return ValoareText(k, nume)
            End Using
        Catch
            ' Any registry error counts as a missing value.
            Return Nothing
        End Try
    End Function

    Private Function CitesteHKLM(nume As String) As String
        ' The 32-bit view is read first, so it wins when both views hold the value; an error in
        ' one view is swallowed and the next view is tried.
        For Each vizualizare As RegistryView In {RegistryView.Registry32, RegistryView.Registry64}
            Try
                Using baza As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, vizualizare)
                    Using k As RegistryKey = baza.OpenSubKey(Cheie, False)
                        Dim val = ValoareText(k, nume)
                        If val IsNot Nothing Then Return val
                    End Using
                End Using
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function ValoareText(k As RegistryKey, nume As String) As String
        If k Is Nothing Then Return Nothing
        Dim v = k.GetValue(nume, Nothing)
        If v Is Nothing Then Return Nothing
        Dim s = v.ToString()
        ' Blank or whitespace values count as absent, so they never override the other hive.
        If String.IsNullOrWhiteSpace(s) Then Return Nothing
        Return s
    End Function

    Public Function CaleaAplicatiei() As String
        Return Citeste("Calea")
    End Function

    Private Function Deobfusca(codat As String) As String
        ' Base64-decodes, XORs every byte with the single constant &H5A, then reads the bytes as
        ' UTF-8; invalid Base64 raises FormatException.
        Dim buf = Convert.FromBase64String(codat)
        For i = 0 To buf.Length - 1
            buf(i) = CByte(buf(i) Xor &H5A)
        Next
        Return Encoding.UTF8.GetString(buf)
    End Function

    Public ReadOnly Property BazaImplicita As String
        Get
            Return Deobfusca("")
        End Get
    End Property

    Public Function CredentialeRezerva() As List(Of KeyValuePair(Of String, String))
        Dim lista As New List(Of KeyValuePair(Of String, String))
        lista.Add(New KeyValuePair(Of String, String)(Deobfusca(""), Deobfusca("")))
        ' Appends one pair with a fixed user name for each non-empty password, current before old.
        For Each p In {PriratiaSecrete.ParolaPriratia, PriratiaSecrete.ParolaPriratiaVeche}
            If Not String.IsNullOrEmpty(p) Then lista.Add(New KeyValuePair(Of String, String)("priratia", p))
        Next
        Return lista
    End Function

End Module
