Option Explicit On
Option Strict On

''' <summary>
''' Utilizator autentificat: identificator stabil, username pentru login
''' si numele afisat in UI.
''' </summary>
Public Class UtilizatorPriratia
    Public Property Id As Integer
    Public Property Username As String
    Public Property NumeComplet As String
    Public Property EsteAdmin As Boolean

    Public ReadOnly Property NumeAfisat As String
        Get
            If Not String.IsNullOrWhiteSpace(NumeComplet) Then
                Return $"{NumeComplet} ({Username})"
            End If
            Return Username
        End Get
    End Property
End Class
