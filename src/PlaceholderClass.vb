''' <summary>
''' Empty public class with no members or behavior.
''' </summary>
Public Class PlaceholderClass

End Class
