Imports System.Data.SqlClient

''' <summary>Test data through the program's own connection (the SQL Server stand-in).</summary>
Public Module Db
    Public Function Valor(sql As String, ParamArray valores As Object()) As Object
        Using cn = CloudBase.GetConexao(), cmd As New SqlCommand(sql, cn)
            For i = 0 To valores.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, valores(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Sub Limpar(ParamArray tabelas As String())
        For Each t In tabelas
            ' Deletes all rows of each table in the order given, one connection per table.
            Valor("DELETE FROM " & t)
        Next
    End Sub
End Module
