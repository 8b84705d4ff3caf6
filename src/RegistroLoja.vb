''' <summary>
''' Pairs a Loja with a message text.
''' </summary>
Public Class RegistroLoja
    Public Loja As Loja
    Public Mensagem As String
End Class
