''' <summary>
''' Declares a public class with no members, so creating one holds no state and runs nothing.
''' </summary>
Public Class clsFTP
End Class
