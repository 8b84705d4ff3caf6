' Stand-in for the store's SQL Server: runs the translated statements on this connection's own
' PostgreSQL session and hands their results to the TDS writer.
Imports Npgsql
Imports NpgsqlTypes

Public Class Executor
    Implements IDisposable
    Private ReadOnly pg As NpgsqlConnection
    ''' <summary>SQLSERVER_STUB_LOG=1 prints each translated statement.</summary>
    Private Shared ReadOnly Log As Boolean = Environment.GetEnvironmentVariable("SQLSERVER_STUB_LOG") = "1"

    Public Sub New()
        pg = New NpgsqlConnection(ConexaoPg)
        pg.Open()
        Comando("SET DateStyle TO 'ISO, MDY'")
    End Sub

    Public Sub Comando(sql As String)
        Using c As New NpgsqlCommand(sql, pg)
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>A pooled connection handed to a new user: no transaction, default settings.</summary>
    Public Sub Reiniciar()
        Comando("ROLLBACK")
        ' RESET ALL restores settings only, so temporary tables made in the session survive. SQL
        ' Server's sp_reset_connection drops them.
        Comando("RESET ALL")
        Comando("SET DateStyle TO 'ISO, MDY'")
    End Sub

    Public Sub Executar(sql As String, params As Dictionary(Of String, ValorParam), e As Escritor)
        Try
            ' A failure in any statement ends the whole batch with one error, and the statements
            ' after it are skipped. SQL Server goes on after many statement-level errors.
            ExecutarLista(Tradutor.Analisar(sql), params, e)
        Catch ex As Exception
            e.Erro(ex.Message)
        End Try
    End Sub

    Private Sub ExecutarLista(lista As List(Of Instrucao), params As Dictionary(Of String, ValorParam), e As Escritor)
        For Each i In lista
            If i.Condicao Is Nothing Then
                ExecutarSimples(i.Tokens, params, e)
                Continue For
            End If
            ' IF: the condition is asked of PostgreSQL, then one branch runs.
            Dim t = Tradutor.Traduzir(Tradutor.Tokens("SELECT CASE WHEN " & Tradutor.Juntar(i.Condicao) & " THEN 1 ELSE 0 END"))
            Dim verdade As Boolean
            Using c = NovoComando(t, params)
                verdade = CInt(c.ExecuteScalar()) = 1
            End Using
            ExecutarLista(If(verdade, i.Entao, i.Senao), params, e)
        Next
    End Sub

    Private Function NovoComando(t As Traducao, params As Dictionary(Of String, ValorParam)) As NpgsqlCommand
        Dim c As New NpgsqlCommand(t.Sql, pg)
        For Each nome In t.Params
            If Not params.ContainsKey(nome) Then Throw New Exception($"Must declare the scalar variable ""{nome}"".")
            c.Parameters.Add(ParametroPg(params(nome)))
        Next
        Return c
    End Function

    Private Sub ExecutarSimples(tokens As List(Of Token), params As Dictionary(Of String, ValorParam), e As Escritor)
        Dim t = Tradutor.Traduzir(tokens)
        If t.Sql Is Nothing Then
            e.Done(0, 0, False)
            Return
        End If
        If Log Then Console.WriteLine(t.Sql)
        Using c = NovoComando(t, params)
            Using r = c.ExecuteReader()
                If r.FieldCount > 0 AndAlso Not t.Silencioso Then
                    Dim nomes As New List(Of String), tipos As New List(Of Type), linhas As New List(Of Object())
                    For k = 0 To r.FieldCount - 1
                        nomes.Add(If(r.GetName(k) = "?column?", "", r.GetName(k).ToUpperInvariant()))
                        tipos.Add(r.GetFieldType(k))
                    Next
                    While r.Read()
                        Dim l(r.FieldCount - 1) As Object
                        r.GetValues(l)
                        linhas.Add(l)
                    End While
                    e.Resultado(nomes, tipos, linhas)
                    e.Done(&HC1, linhas.Count, True)
                Else
                    While r.Read() : End While
                    r.Close()
                    e.Done(t.Cmd, Math.Max(r.RecordsAffected, 0), t.Cmd <> 0)
                End If
            End Using
        End Using
    End Sub

    ''' <summary>Strings go untyped, so PostgreSQL casts them by the column they meet.</summary>
    Private Shared Function ParametroPg(v As ValorParam) As NpgsqlParameter
        Dim p As New NpgsqlParameter With {.Value = v.Valor}
        If v.Texto OrElse IsDBNull(v.Valor) Then
            p.NpgsqlDbType = NpgsqlDbType.Unknown
        Else
            Select Case v.Valor.GetType()
                Case GetType(Short) : p.NpgsqlDbType = NpgsqlDbType.Smallint
                Case GetType(Integer) : p.NpgsqlDbType = NpgsqlDbType.Integer
                Case GetType(Long) : p.NpgsqlDbType = NpgsqlDbType.Bigint
                Case GetType(Boolean) : p.NpgsqlDbType = NpgsqlDbType.Boolean
                Case GetType(Double) : p.NpgsqlDbType = NpgsqlDbType.Double
                Case GetType(Decimal) : p.NpgsqlDbType = NpgsqlDbType.Numeric
                Case GetType(Date) : p.NpgsqlDbType = NpgsqlDbType.Timestamp
                Case GetType(Byte()) : p.NpgsqlDbType = NpgsqlDbType.Bytea
            End Select
        End If
        Return p
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pg.Dispose()
    End Sub
End Class
