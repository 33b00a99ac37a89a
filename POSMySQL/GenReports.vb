''' <summary>
''' Declares a public class with no members or state.
''' </summary>
Public Class GenReports
End Class
