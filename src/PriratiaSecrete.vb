' Exposes a current and an old password string, each recomputed on every access by D. D
' Base64-decodes its argument and XORs each byte with a repeating UTF-8 key and a position-based
' mask.
Imports System.Text

Friend NotInheritable Class PriratiaSecrete

    Private Sub New()
    End Sub

    Friend Shared ReadOnly Property ParolaPriratia As String
        Get
            Return D("")
        End Get
    End Property

    Friend Shared ReadOnly Property ParolaPriratiaVeche As String
        Get
            Return D("")
        End Get
    End Property

    Private Shared Function D(s As String) As String
        Dim cheie As Byte() = Encoding.UTF8.GetBytes("XOR_KEY_PLACEHOLDER")
        Dim octeti As Byte() = Convert.FromBase64String(s)
        For i = 0 To octeti.Length - 1
            ' The mask is (i * 31) And 255: for example, i = 3 gives 93, and i = 9 gives 279 And
            ' 255 = 23.
            octeti(i) = CByte(octeti(i) Xor cheie(i Mod cheie.Length) Xor ((i * 31) And 255))
        Next
        Return Encoding.UTF8.GetString(octeti)
    End Function

End Class
