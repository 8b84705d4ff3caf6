''' <summary>
''' Holds a query string together with a row count.
''' </summary>
Public Class Recuperacao
    Public Query As String
    Public NumRows As Integer
End Class
