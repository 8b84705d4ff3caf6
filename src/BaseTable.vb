Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Text


''' <summary>
''' Moves rows of one SQL Server table, named by Nome, through a sync cycle driven by the SERV
''' column. GetRegistros packs up to Rotina.InfoLoja.NRegistro rows still marked 'X' into JSON
''' tagged with the store codes. ConfirmarSincronismo then marks the returned rows 'Y' and stores
''' their remote ids, and ResetLocal puts every row back to 'X'. GetIdExclusao, UltimoIdRemoto,
''' ListaColunas and Insere give the id list, the highest remote id, the column names and a batch
''' insert with triggers off for the same table. Each method opens its own connection from
''' CloudBase.GetConexao and closes it in Finally, so calls share no connection state.
''' </summary>
Public Class BaseTable
    ''' <summary>
    ''' Table name, placed unquoted into every statement, and also the prefix of the id column that
    ''' GetIdExclusao reads.
    ''' </summary>
    Public Nome As String
    Public IdLocal As String
    ''' <summary>
    ''' Column that ConfirmarSincronismo overwrites with the value returned for each row; together
    ''' with IdLocal it orders the selects.
    ''' </summary>
    Public IdRemoto As String
    ''' <summary>
    ''' Optional date column; when blank, GetRegistros applies no age filter, otherwise it keeps
    ''' only rows dated within the last eight months.
    ''' </summary>
    Public DataFiltro As String
    Public NumRecuperacao As Long
    Public PodeExcluir As Boolean


    Public Function GetRegistros(ByRef count As Integer, ByRef debug As Rotina.TypeProgress) As String

        Dim cmd As New SqlCommand
        Dim dictionaryReg As New List(Of Dictionary(Of String, Object))

        Try
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()
            ' DMY makes the server read the date literal built below with the day first.
            cmd.CommandText = "SET DATEFORMAT DMY"
            cmd.ExecuteNonQuery()

            cmd.CommandText = $"SELECT TOP {Rotina.InfoLoja.NRegistro} * FROM {Nome} WHERE SERV = 'X'" &
                If(String.IsNullOrWhiteSpace(DataFiltro), "", $" AND {DataFiltro} >= '{CloudBase.mCdate(Now.AddMonths(-8)).ToShortDateString} 00:00'") &
                $" ORDER BY {IdRemoto}, {IdLocal}"

            debug.Acao = cmd.CommandText
            debug.Descricao = "0 Registros"

            Using rd = cmd.ExecuteReader
                ' With no rows the result is Nothing, count keeps the caller's value and debug
                ' still reads "0 Registros".
                If Not rd.HasRows Then Return Nothing

                Dim dictionaryRow As Dictionary(Of String, Object)

                While rd.Read
                    dictionaryRow = New Dictionary(Of String, Object)
                    For campo = 0 To rd.FieldCount - 1
                        ' Each row becomes a dictionary keyed by column name, holding the values
                        ' exactly as the reader returns them.
                        dictionaryRow.Add(rd.GetName(campo), rd(campo))
                    Next
                    dictionaryReg.Add(dictionaryRow)

                End While
                ' count is set only after every row has been read, so it matches the number of
                ' entries serialized below.
                count = dictionaryReg.Count
                debug.Descricao = $"{count} Registro(s) localizado(s)"
            End Using

            Return JsonConvert.SerializeObject(New With {
                .NomeTabela = Nome,
                .Codloja = Rotina.InfoLoja.Codloja,
                .LojaMatriz = Rotina.InfoLoja.CodlojaMatriz,
                .Registros = dictionaryReg
                                            })
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function
    Public Sub ResetLocal(ByRef debug As Rotina.TypeProgress)
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()
            cmd.CommandText = "SET DATEFORMAT DMY"
            cmd.ExecuteNonQuery()

            cmd.CommandText = $"UPDATE {Nome} SET SERV = 'X'"

            debug.Acao = cmd.CommandText
            debug.Descricao = "0 Registros"

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try

    End Sub

    Public Function GetIdExclusao(ByRef count As Integer, ByRef debug As Rotina.TypeProgress) As String
        Dim cmd As New SqlCommand
        Dim dictionaryReg As New List(Of Dictionary(Of String, Object))

        Try
            ' For a table named PRODUTO this reads column IDPRODUTO; there is no SERV filter, so
            ' the id of every row is returned.
            cmd.CommandText = $"SELECT ID{Nome} FROM {Nome} ORDER BY {IdRemoto}, {IdLocal}"

            debug.Acao = cmd.CommandText
            debug.Descricao = "0 Registros"

            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()

            Using rd = cmd.ExecuteReader

                If Not rd.HasRows Then Return Nothing

                Dim dictionaryRow As Dictionary(Of String, Object)

                While rd.Read
                    dictionaryRow = New Dictionary(Of String, Object)
                    For campo = 0 To rd.FieldCount - 1
                        dictionaryRow.Add(rd.GetName(campo), rd(campo))
                    Next
                    dictionaryReg.Add(dictionaryRow)
                End While
                count = dictionaryReg.Count
                debug.Descricao = $"{count} Registro(s) localizado(s)"
            End Using

            Return JsonConvert.SerializeObject(New With {
                .NomeTabela = Nome,
                .Codloja = Rotina.InfoLoja.Codloja,
                .LojaMatriz = Rotina.InfoLoja.CodlojaMatriz,
                .Registros = dictionaryReg
                                            })
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function
    Public Sub ConfirmarSincronismo(response As List(Of Dictionary(Of String, Object)))
        Dim cmd As New SqlCommand

        Try
            cmd.CommandText = $"UPDATE {Nome} SET SERV = 'Y', {IdRemoto} = @idRemoto WHERE {IdLocal} = @idLocal"
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()

            For Each reg As Dictionary(Of String, Object) In response
                cmd.Parameters.Clear()
                ' Each response entry must hold keys named exactly as IdRemoto and IdLocal, or the
                ' dictionary indexer throws partway through and rows already updated stay 'Y'; a
                ' Nothing value is sent as SQL NULL.
                cmd.Parameters.AddWithValue("@idRemoto", If(reg(IdRemoto), DBNull.Value))
                cmd.Parameters.AddWithValue("@idLocal", If(reg(IdLocal), DBNull.Value))
                cmd.ExecuteNonQuery()
            Next
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub
    Public Function UltimoIdRemoto() As Long
        Dim cmd As New SqlCommand
        Try
            ' ISNULL turns an empty table into 0 instead of NULL, so the Long conversion always
            ' receives a number.
            cmd.CommandText = $"Select ISNULL(MAX({IdRemoto}),0) FROM {Nome}"
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()
            Return cmd.ExecuteScalar()

        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function
    Public Sub Insere(ByRef query As String, tbName As String)
        Dim cmd As New SqlCommand
        Try
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()
            ' The trigger change runs before the transaction starts, so Rollback does not undo it;
            ' the Finally block re-enables triggers whenever the connection is still open.
            cmd.CommandText = "DISABLE TRIGGER ALL ON " & tbName
            cmd.ExecuteNonQuery()
            cmd.Transaction = cmd.Connection.BeginTransaction()
            cmd.CommandText = query
            cmd.ExecuteNonQuery()
            cmd.Transaction.Commit()
        Catch ex As Exception
            cmd.Transaction?.Rollback()
            Throw ex
        Finally
            If cmd.Connection?.State = ConnectionState.Open Then
                cmd.CommandText = "ENABLE TRIGGER ALL ON " & tbName
                cmd.ExecuteNonQuery()
            End If
            cmd.Connection?.Close()
        End Try
    End Sub
    Public Function ListaColunas() As IList(Of String)
        Dim cmd As New SqlCommand
        Try
            ' Names come back upper-cased and without SERV; a Nothing Nome is sent as an empty
            ' string, which matches no table and yields an empty list.
            cmd.CommandText = "SELECT UPPER(COLUMN_NAME) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @nome AND COLUMN_NAME <> 'SERV'"
            cmd.Parameters.AddWithValue("@nome", If(Nome, ""))
            cmd.Connection = CloudBase.GetConexao()
            cmd.Connection.Open()

            Dim listColunas As New List(Of String)
            Using rd = cmd.ExecuteReader
                While rd.Read
                    listColunas.Add(rd(0))
                End While
            End Using
            Return listColunas
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function
End Class
