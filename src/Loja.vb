' Describes a store and loads its identity with GetLoja. GetLoja takes the first row of Empresa
' joined with CONFIG and fills the store code, a digits-only CNPJ, the names, a one-line address
' and the license flag.
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Public Class Loja
    Public CodlojaMatriz As Integer
    Public Codloja As Integer
    Public Cnpj As String
    Public RazaoSocial As String
    Public NomeFantasia As String
    Public DataSincronismo As String
    Public NRegistro As Integer
    Public Endereco As String = ""
    Public Ativo As Boolean = True
    Public TemBanco As Boolean = False
    Public Licenca As Boolean = False

    ''' <summary>
    ''' True only for seven listed CNPJ values that share one ten-digit prefix, and the prefix test
    ''' returns False early for any other value. Cnpj must be set first.
    ''' </summary>
    Public ReadOnly Property EllaroServer As Boolean
        Get
            If Not Cnpj.StartsWith("6589791000") Then Return False

            Select Case Cnpj
                Case "65897910000407", "65897910000326", "65897910001136", "65897910001217", "65897910000750", "65897910000598", "65897910001489"

                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Sub GetLoja()
        Dim comando As New SqlCommand
        Try
            comando.CommandText = "SELECT Top 1 CGC,e.Codloja,Fantasia,Nome,Ender,Numero,Cidade,Bairro,Estado,SQLSERVER FROM Empresa e,CONFIG"
            comando.Connection = GetConexao()
            comando.Connection.Open()

            Using dr As SqlDataReader = comando.ExecuteReader
                If Not dr.HasRows Then Throw New Exception("Loja Origem Não Definida")

                dr.Read()

                Codloja = dr("Codloja")
                ' Removes every character except digits and '+', so "12.345.678/0001-95" becomes
                ' "12345678000195".
                Cnpj = Regex.Replace(mCstr(dr("CGC")), "[^\d+]", "")
                NomeFantasia = mCstr(dr("Fantasia"))
                RazaoSocial = mCstr(dr("Nome"))
                ' Joins the parts in the form "street, number - district, city - state".
                Endereco = $"{mCstr(dr("Ender"))}, {mCstr(dr("Numero"))} - {mCstr(dr("Bairro"))}, {mCstr(dr("Cidade"))} - {mCstr(dr("Estado"))}"

                ' The flag is the 18th character of SQLSERVER. If mCint turns it into zero, the
                ' store has no license; any other number means it is licensed.
                Licenca = IIf(mCint(Mid(dr("SqlServer"), 18, 1)) = 0, False, True) 'Retorna False se estiver SEM LICENÇA
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            comando.Connection?.Close()
        End Try
    End Sub
End Class
