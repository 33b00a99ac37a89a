''' <summary>
''' Declares a public class that holds no members.
''' </summary>
Public Class MyDateTime
End Class
