''' <summary>
''' Outcome codes 0 to 2 for an authentication attempt.
''' </summary>
Public Enum RezultatAutentificare As Integer
    Ok = 0
    Gresit = 1
    FaraParola = 2
End Enum
