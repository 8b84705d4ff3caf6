' Writes product records held as JSON objects into the Produto table. The constructor reads
' PRODUTO's columns from INFORMATION_SCHEMA, skipping SERV, CODIGO and IDPRODUTO and recording the
' IMAGE columns. Insere builds its INSERT from that list and writes the new IDPRODUTO and CODIGO
' back into the caller's object. Atualiza, unlike Insere, changes only a fixed list of name, price
' and tax columns and matches the row by CODIGO alone.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Public Class RelacaoProduto
    'Tabelas de imagens, elas são tratadas de maneira especial
    Private ReadOnly ImagesTables As IList(Of String) = New List(Of String)

    'Nao pegar as colunas CODIGO E IDPRODUTO, pois os numeros são 1,2,3,4,5
    'Pensado no Multiloja, mas tambem isolar o sequenciamento dos códigos 
    Private ReadOnly colsProduto As IList(Of String) = New List(Of String)

    ''' <summary>
    ''' Runs once per instance and needs a reachable database; errors propagate to the caller.
    ''' </summary>
    Public Sub New()
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()
            cmd.CommandText = "SELECT UPPER(COLUMN_NAME), UPPER(DATA_TYPE) " &
                              "FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME ='PRODUTO' " &
                              "AND COLUMN_NAME NOT IN ('SERV', 'CODIGO', 'IDPRODUTO')"

            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    colsProduto.Add(dr(0))
                    'Tabelas de imagens, elas são tratadas de maneira especial
                    If mCstr(dr(1)) = "IMAGE" Then
                        ImagesTables.Add(dr(0))
                    End If
                End While
            End Using
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub

    Public Sub Insere(ByRef produto As JObject)
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            ' The new CODIGO is MAX(CODIGO)+1, evaluated inside the INSERT, so an empty table
            ' starts at 1. SCOPE_IDENTITY returns the identity from this same batch.
            cmd.CommandText = "INSERT INTO Produto (" & String.Join(",", colsProduto) & ", CODIGO) " &
                              "VALUES (" & String.Join(",", colsProduto.Select(Function(c) $"@{c}")) &
                              ", (SELECT COALESCE(MAX(CODIGO), 0) + 1 FROM Produto)); SELECT SCOPE_IDENTITY();"

            'Campos IMAGE: os bytes do texto base64 do JSON; se não tiver imagem, envia DBNull
            For Each col In colsProduto
                If ImagesTables.Contains(col) Then
                    cmd.Parameters.Add("@" & col, SqlDbType.VarBinary).Value =
                        If(produto.GetValue(col)?.ToObject(Of Byte()), DBNull.Value)
                Else
                    ' Non-image values pass through mCtype with the JSON token, found by the
                    ' upper-cased column name.
                    cmd.Parameters.AddWithValue("@" & col, mCtype(produto.GetValue(col), False))
                End If


            Next

            ' SCOPE_IDENTITY arrives as a decimal, and mCint converts it before it is stored as
            ' IDPRODUTO.
            Dim identity As Long = mCint(cmd.ExecuteScalar)

            produto.Item("IDPRODUTO") = identity


            'Buscar o codigo
            cmd.Parameters.Clear()
            ' The identity is concatenated as a number. The CODIGO read back is then stored in the
            ' JSON object.
            cmd.CommandText = "SELECT CODIGO FROM PRODUTO WHERE IDPRODUTO = " & identity
            produto.Item("CODIGO") = mCint(cmd.ExecuteScalar)

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads produto only, so it is passed ByVal, unlike Insere.
    ''' </summary>
    Public Sub Atualiza(produto As JObject)
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()


            ' Columns outside this list, image columns included, are never changed by an update.
            Dim cols = {
                "NOME", "TIPO", "PVENDA", "DEPART", "PVENDA2", "PROMOCAO", "EPRECO",
                "ALIQICMS", "CSTORIGEM", "CSTTRIBUTACAO", "CSTTRIBUTACAOCOFINS", "COFINS", "BASECOFINS",
                "BASEICMS", "BASEPIS", "PIS", "CSTTRIBUTACAOPIS", "GRUPOVENDA", "PRECOWEB",
                "PRECOWEBPROMOCAO", "BASEICMSST", "ICMSST", "MVA_IVA", "PPROMOENTREGA",
                "VALORCOFINS", "VALORPIS", "PRECOBALCAO", "PRECOPROMOCAOBALCAO", "MVAR"
                }

            cmd.CommandText = "UPDATE Produto SET " & String.Join(",", cols.Select(Function(c) $"{c}=@{c}")) &
                    " WHERE CODIGO = @CODIGO"
            ' CODIGO must exist in the JSON, or ToString is called on Nothing. It is sent as a
            ' string.
            cmd.Parameters.AddWithValue("@CODIGO", produto.GetValue("CODIGO").ToString())

            For Each col In cols
                ' Every listed column is written, each value going through mCtype even when its
                ' key is absent from the JSON.
                cmd.Parameters.AddWithValue("@" & col, mCtype(produto.GetValue(col), False))
            Next

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub


End Class
