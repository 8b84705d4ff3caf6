' Writes supplier records held as JSON objects into the FORNECED table. The constructor reads the
' table's column list from INFORMATION_SCHEMA once, leaving out SERV, CODIGO and IDFORNECED, and
' notes which columns are of type IMAGE. Insere and Atualiza then build their SQL and parameters
' from that list, so a column added to the table is picked up with no code change. Insere writes
' the generated IDFORNECED and CODIGO back into the caller's object.
Imports System.Data.SqlClient
Imports Newtonsoft.Json.Linq

Public Class Fornecedor
    'Nao pegar as colunas CODIGO E IDFORNECED, pois os numeros são 1,2,3,4,5
    'Pensado no Multiloja, mas tambem isolar o sequenciamento dos códigos 
    Private ReadOnly colsFornecedor As IList(Of String) = New List(Of String)
    'Colunas IMAGE, que recebem os bytes do texto base64 do JSON
    Private ReadOnly ImagesTables As IList(Of String) = New List(Of String)

    ''' <summary>
    ''' Needs a reachable database at construction; any error is rethrown to the caller.
    ''' </summary>
    Public Sub New()
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()
            cmd.CommandText = "SELECT UPPER(COLUMN_NAME), UPPER(DATA_TYPE) " &
                              "FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME ='FORNECED' " &
                              "AND COLUMN_NAME NOT IN ('SERV', 'CODIGO', 'IDFORNECED')"

            Using dr As SqlDataReader = cmd.ExecuteReader
                While dr.Read
                    colsFornecedor.Add(dr(0))
                    ' The query upper-cases both name and type, so this comparison and the later
                    ' Contains lookups match exactly.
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

    Public Sub Insere(ByRef forneced As JObject)
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            ' CODIGO is computed inside the INSERT as the current maximum plus one, so 41 when the
            ' highest is 40 and 1 on an empty table. SCOPE_IDENTITY returns the identity produced
            ' by this same batch.
            cmd.CommandText = "INSERT INTO FORNECED (" & String.Join(",", colsFornecedor) & ", CODIGO) " &
                              "VALUES (" & String.Join(",", colsFornecedor.Select(Function(c) $"@{c}")) &
                              ", (SELECT COALESCE(MAX(CODIGO), 0) + 1 FROM FORNECED)); SELECT SCOPE_IDENTITY();"

            For Each col In colsFornecedor
                If ImagesTables.Contains(col) Then
                    ' IMAGE columns go as VarBinary. Newtonsoft turns a base64 string into bytes,
                    ' and a missing or null value becomes DBNull.
                    cmd.Parameters.Add("@" & col, SqlDbType.VarBinary).Value = If(forneced.GetValue(col)?.ToObject(Of Byte()), DBNull.Value)
                Else
                    ' Keys are looked up by the upper-cased column name, and GetValue is
                    ' case-sensitive, so the JSON keys must match that casing.
                    cmd.Parameters.AddWithValue("@" & col, mCtype(forneced.GetValue(col), False))
                End If
            Next

            Dim identity As Long = mCint(cmd.ExecuteScalar)

            forneced.Item("IDFORNECED") = identity


            'Buscar o codigo
            cmd.Parameters.Clear()
            ' The code assigned by the INSERT is read back through the new identity.
            cmd.CommandText = "SELECT CODIGO FROM FORNECED WHERE IDFORNECED = " & identity
            forneced.Item("CODIGO") = mCint(cmd.ExecuteScalar)

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub

    Public Sub Atualiza(ByRef forneced As JObject)
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            ' Every column in the list is written, and the row must match both CODIGO and
            ' IDFORNECED.
            cmd.CommandText = "UPDATE FORNECED SET " &
                              String.Join(",", colsFornecedor.Select(Function(c) $"{c}=@{c}")) &
                              " WHERE CODIGO = @CODIGO AND IDFORNECED = @IDFORNECED"
            ' Both keys must be present in the JSON, or ToString is called on Nothing. They are
            ' sent as strings.
            cmd.Parameters.AddWithValue("@CODIGO", forneced.GetValue("CODIGO").ToString)
            cmd.Parameters.AddWithValue("@IDFORNECED", forneced.GetValue("IDFORNECED").ToString)

            For Each col In colsFornecedor
                If ImagesTables.Contains(col) Then
                    cmd.Parameters.Add("@" & col, SqlDbType.VarBinary).Value = If(forneced.GetValue(col)?.ToObject(Of Byte()), DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue("@" & col, mCtype(forneced.GetValue(col), False))
                End If
            Next

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub

End Class
