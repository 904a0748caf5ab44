''' <summary>
''' Access levels ordered by value, from none (0) to admin (3).
''' </summary>
Public Enum NivelAcces As Integer
    Niciunul = 0
    Utilizator = 1
    Manager = 2
    Admin = 3
End Enum
