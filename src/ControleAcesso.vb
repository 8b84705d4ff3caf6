' Loads machine identification into public fields by running the Identificacao stored procedure.
' The first row supplies CPU, MAC and HD, and a second row, if any, supplies Mac1. The store
' fields and Aplicacao are not filled here.
Imports System.Data.SqlClient

Public Class ControleAcesso
    Public Codloja As Integer
    Public Cnpj As String
    Public NomeFantasia As String
    Public Endereco As String
    Public Telefone As String
    Public Cidade As String
    Public Mac As String
    Public Mac1 As String
    Public Cpu As String
    Public Hd As String
    Public Aplicacao As Char = "C"c

    Public Sub GetControleAcesso()
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()
            cmd.CommandText = "EXEC Identificacao"

            Using dr As SqlDataReader = cmd.ExecuteReader
                If Not dr.HasRows Then
                    ' With no rows, every field keeps its previous value.
                    Return
                End If

                dr.Read()
                Cpu = dr("CPU")
                Mac = dr("MAC")
                Hd = dr("HD")

                ' A missing second row leaves Mac1 unchanged.
                If dr.Read Then
                    Mac1 = dr("MAC")
                End If
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub


End Class
