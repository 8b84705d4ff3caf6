' Saves a purchase or sale document received as JSON into SQL Server within a single transaction.
' The header goes in first, then carrier, entry lines, payables, the customer or supplier, new
' products and invoice lines, and last the daily stock, product stock and cost, label counts and
' cash and cheque records. The constructor reads each target table's columns once. Every upsert
' builds its INSERT or UPDATE from that list, binding each column to the JSON property of the same
' uppercase name. ConfereCompraPedido drives the sequence, and the Registra methods share its
' SqlCommand, connection and transaction, rebinding their own parameters. Generated keys are
' written back into the JSON objects so later steps and the caller see them, while a few reads run
' on their own connections outside the transaction.
Imports System.Data.SqlClient
Imports System.Dynamic
Imports Newtonsoft.Json.Linq

''' <summary>
''' Instance state is the two column maps filled by the constructor plus the Static overhead totals
''' in PreparaAtualizacaoCusto and AtualizaCusto, which in VB live per instance and persist across
''' ConfereCompraPedido calls.
''' </summary>
Public Class CompraPedido
    ''' <summary>
    ''' Maps each table this class writes to its uppercase column names, without SERV; the Nothing
    ''' values are replaced by the constructor, and the Registra methods can look up only these
    ''' keys.
    ''' </summary>
    Private ReadOnly ListaColunasTabelas As New Dictionary(Of String, IList(Of String)) From {
            {
                "COMPRA",
                Nothing
            }, {
                "CLIENTES",
                Nothing
            }, {
                "FORNECED",
                Nothing
            }, {
                "PRODUTO_NFE",
                Nothing
            }, {
                "TRANSPORTADORA",
                Nothing
            }, {
                "ENTRADA",
                Nothing
            }, {
                "DUPLPAG",
                Nothing
            }, {
                "PRODUTO",
                Nothing
            }, {
                "ESTOQUEDIA",
                Nothing
            }, {
                "ESTOQUEDIADEPTO",
                Nothing
            }
        }

    ''' <summary>
    ''' Per table, the uppercase names of its IMAGE columns; a table gets an entry only when it has
    ''' at least one such column, and those columns are then bound as VarBinary.
    ''' </summary>
    Private ReadOnly ImagesTables As New Dictionary(Of String, IList(Of String))

    ''' <summary>
    ''' Column lists are loaded here, so a schema change is seen only by instances created
    ''' afterwards.
    ''' </summary>
    Public Sub New()
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            Dim listTables = New List(Of String)
            ' Table names are copied to a separate list so the loop does not enumerate the
            ' dictionary whose values it reassigns.
            listTables.AddRange(ListaColunasTabelas.Keys)
            For Each table In listTables
                ' Names are uppercased so they match the uppercase JSON property names read by
                ' GetValue, which compares names exactly; SERV is excluded, so no generated
                ' statement ever writes it.
                cmd.CommandText = $"SELECT UPPER(COLUMN_NAME), UPPER(DATA_TYPE) FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME ='{table}' AND COLUMN_NAME <> 'SERV'"

                Dim listaColunas = New List(Of String)
                Using reader As SqlDataReader = cmd.ExecuteReader
                    While reader.Read
                        listaColunas.Add(reader(0))

                        ' IMAGE columns are remembered apart so their values can be bound
                        ' explicitly as binary rather than through AddWithValue.
                        If mCstr(reader(1)) = "IMAGE" Then
                            If ImagesTables.ContainsKey(table) Then
                                ImagesTables(table).Add(reader(0))
                            Else
                                ImagesTables.Add(table, New List(Of String) From {reader(0)})
                            End If
                        End If
                    End While
                End Using

                ' A table that the schema query does not find ends up with an empty column list.
                ListaColunasTabelas(table) = listaColunas
            Next
        Catch ex As Exception
            Throw ex
        Finally
            ' The null-conditional covers GetConexao failing before the connection was assigned.
            cmd.Connection?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole document in one transaction and returns nothing, but leaves generated keys
    ''' (NUMERO, IDENTRADA, ID_DUPLPAG, product and counterparty codes and others) inside
    ''' compPedido. Expects COMPRA, TRANSPORTADORA, ITENSENTRADA, FINANCEIRO, PRODUTO_NFE and
    ''' PRODUTOS, plus FORNECEDOR or CLIENTE according to EMPRESA. On failure it rolls back, fills
    ''' dbug with the document's external number, the message and the last SQL text, and rethrows.
    ''' </summary>
    Public Sub ConfereCompraPedido(compPedido As JObject, ByRef dbug As TypeProgress)

        Dim objCompra As JObject = compPedido("COMPRA")
        Dim mtfisc As String = objCompra("MTFISC")
        Dim empresa As String = objCompra("EMPRESA")
        ' EMPRESA "C" marks a purchase, whose counterparty is the FORNECEDOR block; any other
        ' value takes CLIENTE. The same test later sets ehCompra.
        Dim mtforn As Integer = If(empresa = "C",
                                   compPedido("FORNECEDOR")("CODIGO"),
                                   compPedido("CLIENTE")("CODIGO"))
        ' NUMERO 0 means a new header; a positive value updates that COMPRA row.
        Dim numero As Integer = mCint(objCompra("NUMERO"))
        Dim numeroSmallOffice As Integer = objCompra("NUMEROSMALLOFFICE")
        Dim cancelaRept As Boolean = False
        Dim cmd As New SqlCommand

        Try
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            ' Duplicate check on fiscal number and counterparty code among non-cancelled headers,
            ' run before the transaction starts. When a match exists and this document is new, it
            ' is still saved but with CANCELADO "S", which cancels its items and payables and
            ' skips the stock and cash steps below. A document that already has a NUMERO is not
            ' flagged by this check.
            cmd.CommandText = $"SELECT COUNT(1) FROM Compra WHERE ISNULL(cancelado,'') <> 'S' AND mtfisc=@mtfisc AND mtforn={mtforn}"
            cmd.Parameters.AddWithValue("@mtfisc", If(mtfisc, ""))
            If cmd.ExecuteScalar > 0 AndAlso numero = 0 Then
                objCompra("CANCELADO") = "S"
                cancelaRept = True
            End If

            ' An edited document's previous item quantities and values are read on a separate
            ' connection before the transaction, so RegistraEstoqueDia can apply only the
            ' difference; a new document gets an empty list and its items count in full.
            Dim itensAnteriores As List(Of Object) = IIf(numero > 0,
                                                         GetItensEntrada(numero),
                                                         New List(Of Object))

            ' From here to Commit every statement shares this transaction and command, and each
            ' Registra method clears and rebinds the parameters it needs.
            cmd.Transaction = cmd.Connection.BeginTransaction
            ' The header goes first because its NUMERO is stamped onto the entry lines, payables
            ' and counterparty updates that follow.
            RegistraCompraPedido(cmd, objCompra, numero = 0)
            numero = objCompra("NUMERO")

            If compPedido("TRANSPORTADORA").HasValues Then
                RegistraTransportadora(cmd, compPedido("TRANSPORTADORA"))
            End If

            If compPedido("ITENSENTRADA").HasValues Then
                ' Passing the header's CANCELADO flag means cancelling the document, by the
                ' duplicate check or by the JSON itself, cancels every item.
                RegistraEntrada(cmd, compPedido("ITENSENTRADA"), objCompra("CANCELADO") = "S", numero)
            End If

            If compPedido("FINANCEIRO").HasValues Then
                RegistraDuplPag(cmd, compPedido("FINANCEIRO"), objCompra("CANCELADO") = "S", numero)
            End If

            Dim objCliForn As JObject = IIf(empresa = "C", compPedido("FORNECEDOR"), compPedido("CLIENTE"))
            ' Runs after entries and payables because it rewrites their supplier fields by NUMERO.
            ' mtforn is passed ByRef and comes back as the code actually stored, which the invoice
            ' lines below then receive.
            RegistraCliForn(cmd, objCliForn, mtforn, numero)

            Dim prodsNFe As Dictionary(Of Integer, IList(Of Object)) = Nothing

            ' The First.Count test skips an array whose first element has no properties.
            If compPedido("PRODUTO_NFE").HasValues AndAlso
               compPedido("PRODUTO_NFE").First.Count > 0 Then

                Dim ProdutosNFE As JArray = compPedido("PRODUTO_NFE")
                prodsNFe = New Dictionary(Of Integer, IList(Of Object))

                ' Invoice lines are grouped by product code so RegistraProduto can move every line
                ' of a product whose code it changes.
                For Each itemNFE As JObject In ProdutosNFE
                    itemNFE("FORNECEDOR") = mtforn

                    If prodsNFe.ContainsKey(itemNFE("PRODUTO")) Then
                        prodsNFe(itemNFE("PRODUTO")).Add(itemNFE)
                    Else
                        prodsNFe.Add(itemNFE("PRODUTO"), New List(Of Object) From {itemNFE})
                    End If

                Next
            End If

            If compPedido("PRODUTOS").HasValues Then
                ' Must run before RegistraProdutoNFE so renumbered product codes reach the invoice
                ' lines before they are saved.
                RegistraProduto(cmd, compPedido("PRODUTOS"), prodsNFe)
            End If

            If Not IsNothing(prodsNFe) Then
                RegistraProdutoNFE(cmd, prodsNFe)
            End If

            ' A duplicate saved as cancelled leaves stock, cost and cash untouched. A document
            ' cancelled through its own CANCELADO still passes through RegistraEstoqueDia, where
            ' its cancelled items reverse their quantities.
            If Not cancelaRept Then
                Dim dataCompra As DateTime = objCompra("DATACOMPRA")
                Dim ehCompra As Boolean = empresa = "C"

                RegistraEstoqueDia(cmd, dataCompra, ehCompra, compPedido("ITENSENTRADA"), itensAnteriores)
                RegistraCaixoCheque(cmd, compPedido("FINANCEIRO"))
            End If

            cmd.Transaction.Commit()

            compPedido("COMPRA") = objCompra

        Catch ex As Exception
            ' Transaction is Nothing when the failure happens before BeginTransaction, such as in
            ' the duplicate check or GetItensEntrada.
            cmd.Transaction?.Rollback()

            dbug.Acao = $"NumeroSO: {numeroSmallOffice} | Detalhes: {ex.Message}"
            ' CommandText holds the last statement set on the shared command.
            dbug.Descricao = cmd.CommandText

            Console.WriteLine(ex.StackTrace)
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Sets or overwrites a member through the ExpandoObject's dictionary view, where a plain Add
    ''' would throw for a name already present.
    ''' </summary>
    Private Sub AddProperty(expando As ExpandoObject, propertyName As String, propertyValue As Object)
        Dim expandoDict As IDictionary(Of String, Object) = expando
        If expandoDict.ContainsKey(propertyName) Then expandoDict(propertyName) = propertyValue Else expandoDict.Add(propertyName, propertyValue)
    End Sub

    ''' <summary>
    ''' Returns the document's non-cancelled Entrada rows for the current store as ExpandoObjects
    ''' whose members are the ENTRADA column names plus SERV; RegistraEstoqueDia matches them by
    ''' IDENTRADA. Entrada is listed first in the SELECT *, so a column name shared with Compra
    ''' reads the Entrada value.
    ''' </summary>
    Private Function GetItensEntrada(numero As Integer) As List(Of Object)
        Dim cmd As New SqlCommand
        Dim itensEntrada As New List(Of Object)

        Try
            Dim columns = ListaColunasTabelas("ENTRADA")
            cmd.CommandText = $"SELECT * FROM Entrada E INNER JOIN Compra C On E.codloja=C.codloja And E.IdCompra = C.Numero WHERE E.codloja = {InfoLoja.Codloja} AND E.IdCompra = {numero} AND ISNULL(E.Cancelado, '') <> 'S'"
            cmd.Connection = GetConexao()
            cmd.Connection.Open()

            Using reader As SqlDataReader = cmd.ExecuteReader
                ' With no rows the list stays empty and every item counts as new.
                If Not reader.HasRows Then Return itensEntrada

                While reader.Read
                    Dim expando As ExpandoObject = New ExpandoObject()

                    For Each column In columns
                        AddProperty(expando, column, mCtype(reader.Item(column), False))
                    Next
                    ' SERV is left out of the column lists, so it is added separately.
                    AddProperty(expando, "SERV", mCstr(reader.Item("serv")))
                    itensEntrada.Add(expando)
                End While
            End Using

            Return itensEntrada
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function

    Private Sub RegistraCompraPedido(ByRef cmd As SqlCommand, ByRef objCompra As JObject, ByVal isNew As Boolean)
        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("COMPRA").Where(Function(c) c <> "NUMERO").ToList
        cmd.Parameters.Clear()
        ' SET DateFormat MDY governs how date text is converted to dates inside the statement.
        cmd.CommandText = "SET DateFormat MDY; " &
                          IIf(isNew,
                              $"INSERT INTO COMPRA ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                              $"UPDATE COMPRA SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE NUMERO=@NUMERO; SELECT @NUMERO")

        cmd.Parameters.Clear()

        For Each campo In lCamposFiltrados
            cmd.Parameters.AddWithValue($"@{campo}", mCtype(objCompra.GetValue(campo), False))
        Next

        ' @NUMERO is bound even for an INSERT, where the statement does not use it.
        cmd.Parameters.Add("@NUMERO", SqlDbType.Int).Value = mCint(objCompra.GetValue("NUMERO"))

        objCompra("NUMERO") = mCstr(cmd.ExecuteScalar)
    End Sub

    ''' <summary>
    ''' Same upsert pattern keyed by ID_TRANSPORTADORA: 0 inserts and stores the new identity, a
    ''' positive id updates that row and echoes it.
    ''' </summary>
    Private Sub RegistraTransportadora(ByRef cmd As SqlCommand, ByRef objTransportadora As JObject)
        If IsNothing(objTransportadora) Then
            Return
        End If

        cmd.Parameters.Clear()
        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("TRANSPORTADORA").Where(Function(c) c <> "ID_TRANSPORTADORA").ToList
        cmd.CommandText = "SET DateFormat MDY; " &
                          IIf(mCint(objTransportadora.GetValue("ID_TRANSPORTADORA")) = 0,
                              $"INSERT INTO TRANSPORTADORA ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                              $"UPDATE TRANSPORTADORA SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE ID_TRANSPORTADORA=@ID_TRANSPORTADORA; SELECT @ID_TRANSPORTADORA")

        cmd.Parameters.Clear()

        For Each campo In lCamposFiltrados
            cmd.Parameters.AddWithValue($"@{campo}", mCtype(objTransportadora.GetValue(campo), False))
        Next

        cmd.Parameters.Add("@ID_TRANSPORTADORA", SqlDbType.Int).Value = mCint(objTransportadora.GetValue("ID_TRANSPORTADORA"))

        objTransportadora("ID_TRANSPORTADORA") = mCstr(cmd.ExecuteScalar)
    End Sub

    ''' <summary>
    ''' Upserts each entry line: IDENTRADA 0 inserts, any other value updates. The returned key is
    ''' written back so RegistraEstoqueDia can address the saved row.
    ''' </summary>
    Private Sub RegistraEntrada(ByRef cmd As SqlCommand, ByRef ItensEntrada As JArray, cancelRept As Boolean, numero As Integer)
        If ItensEntrada.Count = 0 Then
            Return
        End If

        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("ENTRADA").Where(Function(c) c <> "IDENTRADA").ToList
        cmd.Parameters.Clear()

        For Each itemEntrada As JObject In ItensEntrada
            If cancelRept Then
                itemEntrada("CANCELADO") = "S"
            End If

            ' Every line is tied to the header number, including lines that arrive with another
            ' IDCOMPRA.
            itemEntrada("IDCOMPRA") = numero

            cmd.CommandText = "SET DateFormat MDY; " &
                              IIf(mCint(itemEntrada.GetValue("IDENTRADA")) = 0,
                                  $"INSERT INTO ENTRADA ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                                  $"UPDATE ENTRADA SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE IDENTRADA=@IDENTRADA; SELECT @IDENTRADA")

            cmd.Parameters.Clear()


            For Each campo In lCamposFiltrados
                cmd.Parameters.AddWithValue($"@{campo}", mCtype(itemEntrada.GetValue(campo), False))
            Next

            cmd.Parameters.Add("@IDENTRADA", SqlDbType.Int).Value = mCint(itemEntrada.GetValue("IDENTRADA"))

            itemEntrada("IDENTRADA") = mCstr(cmd.ExecuteScalar)
        Next
    End Sub

    ''' <summary>
    ''' Upserts payables the same way, linking each to the header through ID_COMPRA. A new entry
    ''' also gets CONTROLE set to its own id. When an existing, already settled entry (non-empty
    ''' LDATAB) arrives cancelled, a copy is inserted and references in related tables move from the
    ''' old id to the copy.
    ''' </summary>
    Private Sub RegistraDuplPag(ByRef cmd As SqlCommand, ByRef financeiros As JArray, cancelRept As Boolean, numero As Integer)
        If financeiros.Count = 0 Then
            Return
        End If

        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("DUPLPAG").Where(Function(c) c <> "ID_DUPLPAG").ToList
        Dim NewObj As Boolean = False
        cmd.Parameters.Clear()

        For Each financeiro As JObject In financeiros
            If cancelRept Then financeiro("CANCELADO") = "S"

            financeiro("ID_COMPRA") = numero
            ' NewObj is kept per row because the copy step below only applies to entries that
            ' already existed.
            NewObj = mCint(financeiro.GetValue("ID_DUPLPAG")) = 0

            cmd.CommandText = "SET DateFormat MDY; " &
                              IIf(NewObj,
                                  $"INSERT INTO DUPLPAG ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                                  $"UPDATE DUPLPAG SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE ID_DUPLPAG=@ID_DUPLPAG; SELECT @ID_DUPLPAG")

            cmd.Parameters.Clear()

            For Each campo In lCamposFiltrados
                ' IMAGE columns are bound as VarBinary with the bytes of the JSON's base64 text; a
                ' null or missing value is sent as NULL.
                If (ImagesTables("DUPLPAG")?.Contains(campo)).GetValueOrDefault = True Then
                    cmd.Parameters.Add($"@{campo}", SqlDbType.VarBinary).Value =
                        If(financeiro.GetValue(campo)?.ToObject(Of Byte()), DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue($"@{campo}", mCtype(financeiro.GetValue(campo), False))
                End If
            Next

            cmd.Parameters.Add("@ID_DUPLPAG", SqlDbType.Int).Value = mCint(financeiro.GetValue("ID_DUPLPAG"))

            ' INSERT returns Scope_Identity and UPDATE echoes @ID_DUPLPAG, so this is the row's id
            ' in both cases.
            Dim newIdDuplpag As Integer = mCstr(cmd.ExecuteScalar)
            financeiro("ID_DUPLPAG") = newIdDuplpag

            cmd.Parameters.Clear()

            ' CONTROLE 0 means no control number yet, so the entry takes its own id; a new row
            ' with id 812 gets CONTROLE 812.
            If mCint(financeiro.GetValue("CONTROLE")) = 0 Then
                cmd.CommandText = $"UPDATE Duplpag SET Controle={mCstr(financeiro.Item("ID_DUPLPAG"))} WHERE ID_DUPLPAG = {mCstr(financeiro.Item("ID_DUPLPAG"))}"
                cmd.ExecuteNonQuery()

                financeiro("CONTROLE") = financeiro.Item("ID_DUPLPAG")
            End If

            If Not NewObj AndAlso Len(mCstr(financeiro.GetValue("LDATAB"))) > 0 AndAlso mCstr(financeiro.GetValue("CANCELADO")) = "S" Then
                ' The copy keeps every other field of the cancelled entry, CANCELADO included. It
                ' clears CONTROLE, the settlement date and the cheque and external ids, and it
                ' keeps the old ID_DUPLPAG, which is not in the INSERT list, to serve as
                ' @OldIdDuplpag below.
                Dim ItemEstorno = New JObject(financeiro)
                ItemEstorno("CONTROLE") = 0
                ItemEstorno("LDATAB") = ""
                ItemEstorno("ID_CHEQUE") = 0
                ItemEstorno("ID_CHEQUESMALLOFFICE") = 0
                ItemEstorno("ID_DUPLPAGSMALLOFFICE") = 0

                cmd.CommandText = $"SET DateFormat MDY; INSERT INTO DUPLPAG ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();"

                cmd.Parameters.Clear()

                For Each campo In lCamposFiltrados
                    If (ImagesTables("DUPLPAG")?.Contains(campo)).GetValueOrDefault = True Then
                        cmd.Parameters.Add($"@{campo}", SqlDbType.VarBinary).Value =
                            If(ItemEstorno.GetValue(campo)?.ToObject(Of Byte()), DBNull.Value)
                    Else
                        cmd.Parameters.AddWithValue($"@{campo}", mCtype(ItemEstorno.GetValue(campo), False))
                    End If
                Next

                Dim IdNewDuplpag = mCint(cmd.ExecuteScalar)
                ' A non-positive id throws, and the caller rolls back the whole document.
                If IdNewDuplpag <= 0 Then Throw New Exception("Erro ao gerar lançamento igual ao estornado.")

                cmd.Parameters.Clear()
                cmd.Parameters.Add("@NewIdDuplpag", SqlDbType.Int).Value = IdNewDuplpag
                cmd.Parameters.Add("@OldIdDuplpag", SqlDbType.Int).Value = mCint(ItemEstorno.GetValue("ID_DUPLPAG"))
                cmd.Parameters.Add("@Codloja", SqlDbType.Int).Value = mCint(ItemEstorno.GetValue("CODLOJA"))

                ' Repoints every table that stores a single IDDUPLPAG for this store. Saida keeps
                ' a comma-delimited list in IDDUPLPAGX, so the new id is appended rather than
                ' replaced: ",15," with old 15 and new 42 becomes ",15,,42,". The CHARINDEX search
                ' wraps the old id in commas so 15 does not match 150.
                cmd.CommandText = "UPDATE VALES SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE conferecaixa SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE consigna SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE FIDELIZACAO SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE pdata SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE rdata SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE PagtoSaida SET IDDUPLPAG = @NewIdDuplpag WHERE IDDUPLPAG = @OldIdDuplpag And codloja = @Codloja; " &
                                  "UPDATE saida SET IDDUPLPAGX = ISNULL(IDDUPLPAGX,'') + ',' + CONVERT(VARCHAR, @NewIdDuplpag) + ',' WHERE IdSaida IN (SELECT IdSaida FROM saida WHERE CHARINDEX(',' + CONVERT(VARCHAR, @OldIdDuplpag) + ',', IDDUPLPAGX) > 0 And codloja = @Codloja)"

                cmd.ExecuteNonQuery()
            End If

        Next
    End Sub

    ''' <summary>
    ''' Upserts the counterparty in FORNECED when IDFORNECED is zero or positive, otherwise in
    ''' CLIENTES; the key column is ID plus the table name. If a row with that id exists exactly
    ''' once, the incoming code is kept; otherwise the next code MAX(CODIGO)+1 is taken, so a
    ''' highest code of 57 gives 58. codCliForn is ByRef, so the caller's variable becomes the
    ''' stored code.
    ''' </summary>
    Private Sub RegistraCliForn(ByRef cmd As SqlCommand, ByRef objCliForn As JObject, ByRef codCliForn As Integer, numero As Integer)
        Dim tabela As String = IIf(mCint(objCliForn.GetValue("IDFORNECED")) >= 0, "FORNECED", "CLIENTES")
        cmd.Parameters.Clear()

        ' CODIGO is left out of the bound columns, so an insert writes the resolved code as a
        ' literal and an update never changes an existing code.
        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas(tabela).Where(Function(c) c <> $"ID{tabela}" And c <> "CODIGO").ToList
        cmd.CommandText = $"SELECT CASE WHEN COUNT(1) = 1 THEN {codCliForn} ELSE (SELECT MAX(ISNULL(CODIGO,0)) + 1 FROM {tabela}) END FROM {tabela} WHERE ID{tabela} = {mCint(objCliForn($"ID{tabela}"))}"
        codCliForn = CInt(cmd.ExecuteScalar)

        objCliForn("CODIGO") = codCliForn

        cmd.CommandText = "SET DateFormat MDY; " &
                          IIf(mCint(objCliForn.GetValue($"ID{tabela}")) = 0,
                              $"INSERT INTO {tabela} (CODIGO,{String.Join(",", lCamposFiltrados)}) VALUES ({codCliForn},{String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                              $"UPDATE {tabela} SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE ID{tabela}=@ID{tabela}; SELECT @ID{tabela}")

        cmd.Parameters.Clear()

        For Each campo In lCamposFiltrados
            cmd.Parameters.AddWithValue($"@{campo}", mCtype(objCliForn.GetValue(campo), False))
        Next

        cmd.Parameters.Add($"@ID{tabela}", SqlDbType.Int).Value = mCint(objCliForn.GetValue($"ID{tabela}"))
        objCliForn($"ID{tabela}") = mCstr(cmd.ExecuteScalar)

        cmd.Parameters.Clear()

        ' Header, entry lines and payables are pointed at the resolved code. Entrada rows are
        ' found through the header's fiscal number, empresa and direcao rather than IDCOMPRA, and
        ' Duplpag gets the code in both Fornecedor and Cliente.
        cmd.CommandText =
            $"UPDATE Compra SET mtforn=@Codigo WHERE numero=@numero;" &
            $"UPDATE tbEnt SET Fornecedor=@Codigo FROM Entrada AS tbEnt INNER JOIN Compra AS tbC ON tbEnt.nota = tbC.mtfisc AND tbEnt.empresa = tbC.empresa AND tbEnt.direcao = tbC.direcao AND tbC.numero=@numero;" &
            $"UPDATE Duplpag SET Fornecedor=@Codigo, Cliente=@Codigo WHERE Id_Compra = @numero"

        cmd.Parameters.Add("@Codigo", SqlDbType.Int).Value = codCliForn
        cmd.Parameters.Add("@numero", SqlDbType.Int).Value = numero

        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts only products whose IDPRODUTO is 0 or less; existing products are skipped, not
    ''' updated. The new code and identity are then written to the Entrada rows carrying the
    ''' product's external id and to each invoice line grouped under the original code.
    ''' </summary>
    Private Sub RegistraProduto(ByRef cmd As SqlCommand, ByRef produtos As JArray, ByRef gProdNFE As Dictionary(Of Integer, IList(Of Object)))

        If produtos.Count = 0 Then
            Return
        End If

        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("PRODUTO").Where(Function(c) c <> "IDPRODUTO").ToList

        cmd.Parameters.Clear()

        For Each itemProduto As JObject In produtos
            If mCint(itemProduto.GetValue("IDPRODUTO")) > 0 Then
                Continue For
            End If

            Dim codProduto As Integer = itemProduto.GetValue("CODIGO")

            ' A code found exactly once is taken, so the product gets MAX(Codigo)+1 instead (code
            ' 100 in use with highest 250 gives 251); a code found zero times, or more than once,
            ' is kept.
            cmd.CommandText = $"SELECT CASE WHEN COUNT(1) = 1 THEN (SELECT MAX(ISNULL(Codigo,0)) + 1 FROM Produto) ELSE {codProduto} END FROM Produto WHERE Codigo={codProduto}"

            itemProduto("CODIGO") = mCint(cmd.ExecuteScalar)

            cmd.CommandText = $"INSERT INTO Produto ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();"

            cmd.Parameters.Clear()

            For Each campo In lCamposFiltrados
                ' PRODUTO IMAGE columns are bound as binary the same way as in RegistraDuplPag.
                If (ImagesTables("PRODUTO")?.Contains(campo)).GetValueOrDefault = True Then
                    cmd.Parameters.Add($"@{campo}", SqlDbType.VarBinary).Value =
                        If(itemProduto.GetValue(campo)?.ToObject(Of Byte()), DBNull.Value)
                Else
                    cmd.Parameters.AddWithValue($"@{campo}", mCtype(itemProduto.GetValue(campo), False))
                End If
            Next

            itemProduto("IDPRODUTO") = mCint(cmd.ExecuteScalar)

            cmd.Parameters.Clear()
            ' Entry lines were saved before the product existed, so they are linked here by
            ' IdProdutoSmallOffice.
            cmd.CommandText = $"UPDATE Entrada SET CodProd={itemProduto("CODIGO")}, IdProduto={itemProduto("IDPRODUTO")} WHERE IdProdutoSmallOffice=@IdProdutoSmallOffice"
            cmd.Parameters.Add("@IdProdutoSmallOffice", SqlDbType.Int).Value = mCint(itemProduto("IDPRODUTOSMALLOFFICE"))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' gProdNFE stays keyed by the original code; only the PRODUTO value inside each line
            ' changes, and RegistraProdutoNFE saves that value.
            If Not IsNothing(gProdNFE) AndAlso gProdNFE.ContainsKey(codProduto) Then
                For Each prodNFE In gProdNFE(codProduto)
                    prodNFE("PRODUTO") = itemProduto.GetValue("CODIGO")
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Upserts each invoice line of every group: IDPRODNFE 0 inserts, any other value updates, and
    ''' the resulting key is written back into the line. FORNECEDOR and PRODUTO were set earlier by
    ''' ConfereCompraPedido and RegistraProduto.
    ''' </summary>
    Private Sub RegistraProdutoNFE(ByRef cmd As SqlCommand, ByRef gProdNFE As Dictionary(Of Integer, IList(Of Object)))
        If gProdNFE.Count = 0 Then
            Return
        End If

        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("PRODUTO_NFE").Where(Function(c) c <> "IDPRODNFE").ToList
        cmd.Parameters.Clear()

        For Each prodNFE In gProdNFE
            For Each itemProdNFE In prodNFE.Value
                cmd.CommandText = "SET DateFormat MDY; " &
                      IIf(mCint(itemProdNFE.GetValue("IDPRODNFE")) = 0,
                          $"INSERT INTO Produto_NFE ({String.Join(",", lCamposFiltrados)}) VALUES ({String.Join(",", lCamposFiltrados.Select(Function(c) $"@{c}"))}); SELECT Scope_Identity();",
                          $"UPDATE Produto_NFE SET {String.Join(",", lCamposFiltrados.Select(Function(c) $"{c}=@{c}"))} WHERE IDPRODNFE=@IDPRODNFE; SELECT @IDPRODNFE")

                cmd.Parameters.Clear()

                For Each campo In lCamposFiltrados
                    cmd.Parameters.AddWithValue($"@{campo}", mCtype(itemProdNFE.GetValue(campo), False))
                Next

                cmd.Parameters.Add("@IDPRODNFE", SqlDbType.Int).Value = mCint(itemProdNFE.GetValue("IDPRODNFE"))
                itemProdNFE("IDPRODNFE") = mCstr(cmd.ExecuteScalar)
            Next
        Next
    End Sub

    ''' <summary>
    ''' For each saved entry line, applies its quantity and value to the product's daily stock row,
    ''' the department daily row, the product's stock and purchase price, the label count and the
    ''' cost, then refreshes the hash columns. Quantities are deltas against the previous version
    ''' from GetItensEntrada, so re-saving an unchanged item adds no quantity, while an item marked
    ''' cancelled removes its whole quantity. Needs IDENTRADA already set on each line and
    ''' Entrada.CodProd already pointing at renumbered products.
    ''' </summary>
    Private Sub RegistraEstoqueDia(ByRef cmd As SqlCommand, DataCompra As DateTime, ehCompra As Boolean, ByRef ItensEntrada As JArray, ByRef ItensAnteriores As IList(Of Object))
        Dim lCamposFiltrados As List(Of String) = ListaColunasTabelas("ESTOQUEDIA").Where(Function(c) c <> "IDESTOQUEDIA").ToList
        Dim lCamposFiltradosDepto As List(Of String) = ListaColunasTabelas("ESTOQUEDIADEPTO").Where(Function(c) c <> "IDESTOQUEDIADEPTO").ToList
        Dim lCamposProdutoFiltrados = ListaColunasTabelas("PRODUTO")

        For Each itemEntrada As JObject In ItensEntrada
            Dim itemCancelado As Boolean = itemEntrada("CANCELADO") = "S"
            Dim qntItemAnterior As Double = 0
            Dim vlrItemAnterior As Double = 0

            If ItensAnteriores.Count > 0 Then
                ' Matched by IDENTRADA, so only lines updated in place have a previous version;
                ' new lines start from 0.
                Dim itemAnterior As IDictionary(Of String, Object) = ItensAnteriores.Cast(Of IDictionary(Of String, Object)).Where(Function(it) it("IDENTRADA") = itemEntrada.GetValue("IDENTRADA")).FirstOrDefault
                If Not IsNothing(itemAnterior) Then
                    ' Quantity is loose units plus packs times units per pack: QUANT 2, QUANV 3
                    ' and VOLUME 12 give 38. Periods become commas before mCdec, so the text
                    ' reaches it with a comma as the decimal mark.
                    qntItemAnterior = mCdec(itemAnterior("QUANT").ToString().Replace(".", ",")) + (mCdec(itemAnterior("QUANV").ToString().Replace(".", ",")) * mCdec(itemAnterior("VOLUME").ToString().Replace(".", ",")))
                    vlrItemAnterior = mCdec(itemAnterior("VALOR").ToString().Replace(".", ","))
                End If
            End If

            ' RegistraProduto may have given the item's product a new code in Entrada, so the
            ' item's product is read back from its row.
            cmd.CommandText = "SELECT CodProd FROM Entrada WHERE IdEntrada=@IdEntrada"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@IdEntrada", SqlDbType.Int).Value = mCint(itemEntrada.GetValue("IDENTRADA"))
            itemEntrada("CODPROD") = mCint(cmd.ExecuteScalar)

            Dim PCustoProduto = GetPCustoProduto(itemEntrada.GetValue("CODPROD"))

            Dim ProdutoEntrada As Integer = itemEntrada.GetValue("CODPROD")
            Dim TotCusto As Decimal = mCdec(itemEntrada.GetValue("QUANT").ToString().Replace(".", ",")) * PCustoProduto

            Dim QuantEntrada As Double = mCdec(itemEntrada.GetValue("QUANT").ToString().Replace(".", ",")) + (mCdec(itemEntrada.GetValue("QUANV").ToString().Replace(".", ",")) * mCdec(itemEntrada.GetValue("VOLUME").ToString().Replace(".", ",")))

            ' Finds the non-cancelled EstoqueDia row for this product and date, or creates one
            ' that snapshots the product's current stock as both opening and closing (valued at
            ' PCusto) with zero movements. Either branch returns a single id, and the insert takes
            ' its date from the Entrada row at midnight.
            cmd.CommandText =
              "IF EXISTS(SELECT 1 FROM EstoqueDia WHERE DataInventario = @DtInventario AND Produto = @Produto AND ISNULL(Cancelado,'') <> 'S') BEGIN " &
              "SELECT IdEstoqueDia FROM EstoqueDia WHERE DataInventario = @DtInventario AND Produto = @Produto AND ISNULL(Cancelado,'') <> 'S' END ELSE BEGIN " &
              "SET DATEFORMAT DMY " &
              "INSERT INTO EstoqueDia(Produto,DataInventario,Descricao,Tipo,Inicio,VInicio,Codloja,Compra,VCompra,Saida,VSaida,Final,VFinal,Aplicacao) " &
              "SELECT DISTINCT A.CodProd, CONVERT(Varchar, A.DataEntrada, 103) + ' 00:00',B.Nome,B.Tipo,B.Estoque,B.Estoque*B.PCusto,A.Codloja,0,0,0,0,B.Estoque,B.estoque*B.PCusto,'B' " &
              "FROM Entrada A,Produto B WHERE A.IdEntrada=@IdEntrada AND B.Codigo=A.CodProd; SELECT Scope_Identity(); END"

            cmd.Parameters.Clear()
            ' Date only at midnight, so all movements of one product on one day share a row.
            cmd.Parameters.Add("@DtInventario", SqlDbType.DateTime).Value = DataCompra.ToShortDateString() & " 00:00:00"
            cmd.Parameters.Add("@Produto", SqlDbType.Int).Value = ProdutoEntrada
            cmd.Parameters.Add("@IdEntrada", SqlDbType.Int).Value = mCint(itemEntrada.GetValue("IDENTRADA"))

            Dim idEstoqueDia As Long = CLng(cmd.ExecuteScalar)
            itemEntrada("IDESTOQUEDIA") = idEstoqueDia

            Dim idEstoqueDiaDepto As Integer
            If Len(mCint(itemEntrada.GetValue("DEPTO"))) > 0 Then
                ' Department rows are touched only when the product has a live EstDepto record for
                ' the line's DEPTO.
                cmd.CommandText = "SELECT 1 FROM EstDepto WHERE ISNULL(Cancelado, '') <> 'S' AND Produto = @Produto AND Grupo = @Grupo"
                cmd.Parameters.Add("@Grupo", SqlDbType.VarChar).Value = itemEntrada.GetValue("DEPTO")

                If mCint(cmd.ExecuteScalar) > 0 Then
                    ' Same find-or-create for the department's daily row, opening and closing at
                    ' the product's current stock.
                    cmd.CommandText =
                      "IF EXISTS(SELECT 1 FROM EstoqueDiaDepto WHERE DataInventario=@DtInventario AND Produto=@Produto AND DEPTO=@Grupo AND ISNULL(Cancelado,'') <> 'S') BEGIN " &
                      "SELECT IdEstoqueDiaDepto FROM EstoqueDiaDepto WHERE DataInventario=@DtInventario AND Produto=@Produto AND DEPTO=@Grupo AND ISNULL(Cancelado,'') <> 'S' END ELSE BEGIN " &
                      "INSERT INTO EstoqueDiaDepto(Produto,DataInventario,Descricao,Tipo,Inicio,Codloja,Transferencia,Final,Depto) " &
                      "SELECT DISTINCT @Produto,@DtInventario,Nome,Tipo,Estoque,Codloja,0,Estoque,@Grupo FROM Produto WHERE Codigo=@Produto; SELECT Scope_Identity(); END"

                    idEstoqueDiaDepto = CInt(cmd.ExecuteScalar)
                    cmd.CommandText = "UPDATE EstoqueDiaDepto SET Compra = Compra + @QntCompra, Saida = Saida + @QntSaida, Final = Final + @QntCompra - @QntSaida WHERE IdEstoqueDiaDepto=@IdEstoqueDiaDepto"

                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@IdEstoqueDiaDepto", SqlDbType.Int).Value = idEstoqueDiaDepto
                    cmd.Parameters.Add("@QntCompra", SqlDbType.Decimal).Value = 0
                    cmd.Parameters.Add("@QntSaida", SqlDbType.Decimal).Value = 0

                    If ehCompra Then
                        ' Parameters(1) and (2) are @QntCompra and @QntSaida by insertion order. A
                        ' purchase adds new minus previous quantity to Compra (10 now, 8 before
                        ' gives +2), or subtracts the whole quantity when cancelled; other
                        ' movements put the amount in Saida instead.
                        cmd.Parameters(1).Value = IIf(itemCancelado, (QuantEntrada) * -1, QuantEntrada - qntItemAnterior)
                    Else
                        cmd.Parameters(2).Value = IIf(itemCancelado, QuantEntrada, QuantEntrada - qntItemAnterior)
                    End If

                    cmd.ExecuteNonQuery()

                    cmd.CommandText = "UPDATE EstDepto SET Estoque = Estoque + @QntCompra - @QntSaida WHERE ISNULL(Cancelado, '') <> 'S' AND Produto = @Produto AND Grupo = @Grupo"
                    ' Parameters were not cleared, so the EstDepto update reuses the same
                    ' @QntCompra and @QntSaida deltas.
                    cmd.Parameters.Add("@Grupo", SqlDbType.VarChar).Value = itemEntrada.GetValue("DEPTO")
                    cmd.Parameters.Add("@Produto", SqlDbType.Int).Value = ProdutoEntrada

                    cmd.ExecuteNonQuery()

                    cmd.Parameters.Clear()

                    cmd.Parameters.Add("@Grupo", SqlDbType.VarChar).Value = itemEntrada.GetValue("DEPTO")
                    cmd.Parameters.Add("@Produto", SqlDbType.Int).Value = ProdutoEntrada
                    cmd.Parameters.Add("@DtInventario", SqlDbType.DateTime).Value = DataCompra.ToShortDateString() & " 00:00:00"

                    ' Latest closing before this date for the same product and department.
                    cmd.CommandText = "SELECT TOP 1 FINAL FROM EstoqueDiaDepto (NOLOCK) WHERE PRODUTO=@Produto AND DATAINVENTARIO < @DtInventario AND DEPTO = @Grupo ORDER BY DATAINVENTARIO DESC"
                    Dim FinalDiaAnterior As Decimal = mCdec(cmd.ExecuteScalar)

                    cmd.CommandText = "SELECT TOP 1 INICIO FROM EstoqueDiaDepto (NOLOCK) WHERE PRODUTO=@Produto AND DATAINVENTARIO = @DtInventario AND DEPTO = @Grupo"
                    Dim InicioDiaAtual As Decimal = mCdec(cmd.ExecuteScalar)

                    ' FINAL is rebuilt as that earlier closing plus this row's opening plus all of
                    ' its movements: 20, 20 and Compra 5 give 45.
                    cmd.CommandText =
                      "UPDATE EstoqueDiaDepto SET " &
                      "INICIO=@INICIO," &
                      "FINAL=@FINAL+ (IsNull(PRODUCAO,0)) + (IsNull(COMPRA,0)) - (IsNull(VENDA,0)) - (IsNull(PERDA,0)) - (IsNull(DEVOLUCAO,0)) + (IsNull(AJUSTE,0)) - (IsNull(SAIDA,0)) - (IsNull(RETIRADA,0)) + (IsNull(TRANSFERENCIA,0)) " &
                      "WHERE IdEstoqueDiaDepto = @IdEstoqueDiaDepto"

                    cmd.Parameters.Clear()
                    cmd.Parameters.Add("@INICIO", SqlDbType.Decimal).Value = InicioDiaAtual
                    cmd.Parameters.Add("@FINAL", SqlDbType.Decimal).Value = FinalDiaAnterior + InicioDiaAtual
                    cmd.Parameters.Add("@IdEstoqueDiaDepto", SqlDbType.Int).Value = idEstoqueDiaDepto

                    cmd.ExecuteNonQuery()
                End If

            End If
            ' A purchase adds new minus previous quantity to COMPRA and FINAL and new minus
            ' previous VALOR to VCOMPRA and VFINAL; when cancelled it uses previous minus new
            ' quantity and the negated VALOR. Other movements put previous minus new (new minus
            ' previous when cancelled) in SAIDA and FINAL, the negated VALOR (VALOR when
            ' cancelled) in VSAIDA, and the negated VALOR plus the previous one in VFINAL.
            cmd.CommandText = "UPDATE ESTOQUEDIA SET COMPRA = COMPRA + @COMPRA,VCOMPRA = VCOMPRA + @VCOMPRA, SAIDA = SAIDA + @SAIDA, VSAIDA = VSAIDA + @VSAIDA, FINAL = FINAL + @FINAL, VFINAL = VFINAL + @VFINAL WHERE IDESTOQUEDIA = @IDESTOQUEDIA"
            Dim CompraQuantSaida = CDec(-QuantEntrada + qntItemAnterior)
            Dim SaidaQuant = CDec(QuantEntrada - qntItemAnterior)
            Dim ValorTotalEntrada = CDec(itemEntrada("VALOR"))

            cmd.Parameters.Clear()
            cmd.Parameters.Add("@IDESTOQUEDIA", SqlDbType.Int).Value = idEstoqueDia

            If ehCompra Then
                cmd.Parameters.Add("@COMPRA", SqlDbType.Decimal).Value = IIf(itemCancelado, CompraQuantSaida, SaidaQuant)
                cmd.Parameters.Add("@VCOMPRA", SqlDbType.Decimal).Value = IIf(itemCancelado, ValorTotalEntrada * -1, ValorTotalEntrada - vlrItemAnterior)

                cmd.Parameters.Add("@SAIDA", SqlDbType.Decimal).Value = 0
                cmd.Parameters.Add("@VSAIDA", SqlDbType.Decimal).Value = 0
                cmd.Parameters.Add("@FINAL", SqlDbType.Decimal).Value = IIf(itemCancelado, CompraQuantSaida, SaidaQuant)
                cmd.Parameters.Add("@VFINAL", SqlDbType.Decimal).Value = IIf(itemCancelado, ValorTotalEntrada * -1, ValorTotalEntrada - vlrItemAnterior)
            Else
                cmd.Parameters.Add("@COMPRA", SqlDbType.Decimal).Value = 0
                cmd.Parameters.Add("@VCOMPRA", SqlDbType.Decimal).Value = 0

                cmd.Parameters.Add("@SAIDA", SqlDbType.Decimal).Value = IIf(itemCancelado, SaidaQuant, CompraQuantSaida)
                cmd.Parameters.Add("@VSAIDA", SqlDbType.Decimal).Value = IIf(itemCancelado, ValorTotalEntrada, ValorTotalEntrada * -1)
                cmd.Parameters.Add("@FINAL", SqlDbType.Decimal).Value = IIf(itemCancelado, SaidaQuant, CompraQuantSaida)
                cmd.Parameters.Add("@VFINAL", SqlDbType.Decimal).Value = IIf(itemCancelado, ValorTotalEntrada, (ValorTotalEntrada * -1) + vlrItemAnterior)
            End If

            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' Hash is refreshed after the daily row's values change.
            CriptNum(cmd, "ESTOQUEDIA", idEstoqueDia)

            itemEntrada("IDESTOQUEDIA") = idEstoqueDia
            ' Links the entry line to the daily row it was counted in.
            cmd.CommandText = $"UPDATE Entrada SET IdEstoqueDia = {idEstoqueDia} WHERE IdEntrada = @IdEntrada"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@IdEntrada", SqlDbType.Int).Value = mCint(itemEntrada.GetValue("IDENTRADA"))
            cmd.ExecuteNonQuery()

            ' Label count follows the purchase delta; for other movements it drops by new minus
            ' previous, or rises by the whole quantity when cancelled.
            cmd.CommandText = "UPDATE Etiqueta SET quant = quant + @quant WHERE codigo = @produto"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@produto", SqlDbType.Int).Value = ProdutoEntrada
            If ehCompra Then
                cmd.Parameters.Add("@quant", SqlDbType.Decimal).Value = IIf(itemCancelado, (QuantEntrada) * -1, QuantEntrada - qntItemAnterior)
            Else
                cmd.Parameters.Add("@quant", SqlDbType.Decimal).Value = IIf(itemCancelado, QuantEntrada, qntItemAnterior - QuantEntrada)
            End If

            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT DataPrecoMedio FROM Config"
            Dim DataPrecoMedio As DateTime = mCdate(cmd.ExecuteScalar)

            cmd.CommandText = "SELECT SUM(ISNULL(A.quant,0) + (ISNULL(A.quanv,0)*ISNULL(A.Volume,0))) As Quantidade, SUM(ISNULL(A.valor,0) - ISNULL(A.desconto,0) + ISNULL(A.despesa,0) + ISNULL(A.valoricmsst,0) + ISNULL(A.ipi,0)) AS Valor FROM Entrada AS A" &
                              " INNER JOIN Produto AS B ON A.codprod = B.CODIGO" &
                              " LEFT JOIN CFOP AS C ON dbo.RetornaSomenteNumero(A.cfop) = dbo.RetornaSomenteNumero(C.codigo)" &
                              " WHERE B.codigo=@produto AND A.empresa = 'C' AND ISNULL(C.cfopnaocompramedio, ' ') <> 'X' AND ISNULL(A.cancelado,'N') <> 'S' AND direcao='E' AND A.datamov >= @DataMov"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@produto", SqlDbType.Int).Value = ProdutoEntrada
            cmd.Parameters.Add("@DataMov", SqlDbType.DateTime).Value = DataPrecoMedio
            Dim TotValor As Decimal = 0
            Dim TotQuant As Decimal = 0
            Using reader As SqlDataReader = cmd.ExecuteReader
                If (reader.HasRows) Then
                    reader.Read()
                    TotQuant = mCdec(reader.Item("Quantidade"))
                    TotValor = mCdec(reader.Item("valor"))
                End If
            End Using

            Dim PrecoMedio As Decimal = If(TotQuant > 0, TotValor / TotQuant, 0)

            ' A purchase raises stock by the delta and records the date and unit purchase price;
            ' other movements only lower stock. Unit price is (TOTVALOR + IPI + ICMSST) over the
            ' full quantity: 100 + 5 + 15 over 8 gives 15.
            cmd.CommandText = $"SET DATEFORMAT DMY " &
                              "UPDATE Produto SET estoque = estoque " & IIf(ehCompra, "+ @estoque, datae=@date, pcompra=@pcompra", "- @estoque") & " WHERE codigo = @produto"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@produto", SqlDbType.Int).Value = ProdutoEntrada
            cmd.Parameters.Add("@date", SqlDbType.DateTime).Value = DataCompra.ToShortDateString()
            cmd.Parameters.Add("@estoque", SqlDbType.Decimal).Value = IIf(itemCancelado, (QuantEntrada) * -1, QuantEntrada - qntItemAnterior)
            cmd.Parameters.Add("@pcompra", SqlDbType.Decimal).Value = (mCdec(itemEntrada.GetValue("TOTVALOR").ToString().Replace(".", ",")) +
                                                                       mCdec(itemEntrada.GetValue("IPI").ToString().Replace(".", ",")) +
                                                                        mCdec(itemEntrada.GetValue("ICMSST").ToString().Replace(".", ","))) /
                                                                        QuantEntrada
            cmd.Parameters.Add("@pmedio", SqlDbType.Decimal).Value = PrecoMedio
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            If ehCompra Then
                ' Only purchases recompute the product's cost, markup and formula prices, and this
                ' must happen before PCusto is read back below.
                PreparaAtualizacaoCusto(cmd, ProdutoEntrada, DataCompra)
            End If

            Dim valorPCustoProdutoAtualizado As Decimal
            ' PCusto is read after the cost update, so the line's TOTCUSTO uses the new unit cost:
            ' 15.5 times 8 gives 124.
            cmd.CommandText = "SELECT pcusto, pcompra FROM Produto WHERE codigo=" & ProdutoEntrada
            Using reader As SqlDataReader = cmd.ExecuteReader
                reader.Read()
                valorPCustoProdutoAtualizado = mCdec(reader("pcusto"))
            End Using

            TotCusto = valorPCustoProdutoAtualizado * QuantEntrada
            ' The item's total cost is the new unit cost times the quantity. For a purchase that
            ' comes to 0, the item's own TOTVALOR is used instead.
            TotCusto = IIf(ehCompra, IIf(TotCusto = 0, mCdec(itemEntrada("TOTVALOR").ToString().Replace(".", ",")), TotCusto), TotCusto)

            itemEntrada("TOTCUSTO") = TotCusto

            cmd.CommandText = "UPDATE Entrada SET TotCusto=@TotCusto WHERE IdEntrada=@IdEntrada"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@TotCusto", SqlDbType.Decimal).Value = TotCusto
            cmd.Parameters.Add("@IdEntrada", SqlDbType.Int).Value = mCint(itemEntrada("IDENTRADA"))
            cmd.ExecuteNonQuery()
            cmd.Parameters.Clear()

            ' When the product is an ingredient of any formula (an Estoque row with Ing equal to
            ' it and Padrao not "P"), those formulas are re-priced.
            cmd.CommandText = "SELECT TOP 1 1 FROM Estoque WHERE ISNULL(Padrao,'')<>'P' AND Ing = " & ProdutoEntrada
            If mCint(cmd.ExecuteScalar) > 0 Then
                AtualizaCusto(cmd, 0, ProdutoEntrada, True)
            End If

            ' Product hash is refreshed last, after its stock and cost are final.
            CriptNum(cmd, "PRODUTO", ProdutoEntrada)
        Next
    End Sub

    ''' <summary>
    ''' Runs on its own connection, outside the document's transaction, and reads without waiting
    ''' for the rows that transaction has locked.
    ''' </summary>
    Private Function GetPCustoProduto(codigo As Integer) As Decimal
        Dim cmd As New SqlCommand

        Try
            cmd.CommandText = "SELECT PCUSTO FROM Produto (NOLOCK) WHERE Codigo = " & codigo
            cmd.Connection = GetConexao()
            cmd.Connection.Open()
            Return mCdec(cmd.ExecuteScalar)
        Catch ex As Exception
            Throw ex
        Finally
            cmd.Connection?.Close()
        End Try
    End Function

    ''' <summary>
    ''' Right-aligns a value in a fixed width by padding spaces on the left and keeping the
    ''' rightmost characters: 12 in width 5 gives "   12", and "ABCDEFG" in width 5 gives "CDEFG".
    ''' With a format, the value is first formatted as a number, and removePonto drops every period
    ''' from that text.
    ''' </summary>
    Private Function ColocaEspaco(value As String, length As Integer, Optional format As String = Nothing, Optional removePonto As Boolean = False) As String
        value = If(IsNothing(format),
                   mCstr(value).Trim,
                   IIf(removePonto,
                               mCdec(value).ToString(format).Replace(".", ""),
                               mCdec(value).ToString(format)))

        Return Right(Space(length) & value, length)
    End Function

    ''' <summary>
    ''' Builds a fixed-width text from selected columns of one EstoqueDia or Produto row and stores
    ''' the sum of its characters' Asc codes in that row's HASHMD5, so text "AB" gives 131. Any
    ''' other table name, a missing row or all-blank text leaves HASHMD5 unchanged.
    ''' </summary>
    Private Sub CriptNum(ByRef cmd As SqlCommand, table As String, valor As String)
        Dim num As Long = 0
        Dim txt As String = Nothing
        Dim reader As SqlDataReader = Nothing
        Dim campoPK As String = Nothing

        If table = "ESTOQUEDIA" Then
            campoPK = "IdEstoqueDia"
            cmd.CommandText = "SELECT IdEstoquedia, Produto, Descricao, Tipo, Final FROM EstoqueDia WHERE IdEstoqueDia = " & valor
            reader = cmd.ExecuteReader
            If reader.Read = True Then
                txt = ColocaEspaco(reader.Item("IdEstoquedia"), 10) +
                    ColocaEspaco(reader.Item("Produto"), 10) +
                    ColocaEspaco(reader.Item("Descricao"), 50) +
                    ColocaEspaco(reader.Item("Tipo"), 3) +
                    ColocaEspaco(reader.Item("Final"), 10, "0.000")
            End If
        ElseIf table = "PRODUTO" Then
            campoPK = "Codigo"
            cmd.CommandText = "SELECT Codigo, Nome, Tipo, Fiscal, Barra, AliqICMS, Estoque, Pvenda, DataAlterado FROM Produto WHERE Codigo = " & valor
            reader = cmd.ExecuteReader
            If reader.Read = True Then
                txt = ColocaEspaco(reader.Item("Codigo"), 7) +
                   ColocaEspaco(reader.Item("Nome"), 50) +
                   ColocaEspaco(reader.Item("Tipo"), 3) +
                   ColocaEspaco(reader.Item("Fiscal"), 3) +
                   ColocaEspaco(reader.Item("Barra"), 18) +
                   ColocaEspaco(reader.Item("AliqICMS"), 6, "0.000") +
                   ColocaEspaco(reader.Item("Estoque"), 12, "0.000", True) +
                   ColocaEspaco(reader.Item("Pvenda"), 12, "0.00", True) +
                   ColocaEspaco(mCdate(reader.Item("DataAlterado")).ToShortDateString(), 10)
            End If
        End If

        ' The reader is closed before the UPDATE runs on the same command, since an open reader
        ' blocks other commands on a connection without multiple active result sets.
        If reader IsNot Nothing Then reader.Close()

        If Not IsNothing(txt) AndAlso txt.Trim.Length > 0 Then
            num = txt.Sum(Function(c) Asc(c))
            cmd.CommandText = $"UPDATE {table} SET HASHMD5 = '{num}' WHERE {campoPK} = {valor}"
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Re-costs a purchased product: copies its PCompra into the Estoque rows that use it as an
    ''' ingredient, rebuilds its own formula price if it has one, then sets PCusto and PLucro.
    ''' Overhead totals (revenue, fixed cost and salaries from FECHAMENTOMENSAL, with negatives
    ''' clipped to 0) come from the month before the purchase.
    ''' </summary>
    Private Sub PreparaAtualizacaoCusto(ByRef cmd As SqlCommand, codProduto As Integer, dataCompra As DateTime)
        Dim dataCusto = dataCompra.AddMonths(-1)
        Static receitas As Double
        Static custoFixo As Double
        Static salario As Double
        Dim produtosAtualizados As New List(Of Integer)

        ' Static locals keep their values on this instance between calls, so the month totals are
        ' fetched once and reused for later documents whatever their dates; they are fetched again
        ' only while all three are still 0.
        If receitas = 0 And custoFixo = 0 And salario = 0 Then
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Mes", SqlDbType.Int).Value = dataCusto.Month
            cmd.Parameters.Add("@Ano", SqlDbType.Int).Value = dataCusto.Year

            cmd.CommandText =
                "SELECT " &
                "SUM(CASE WHEN NATUREZA = 'RECEITAS' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS Receitas, " &
                "SUM(CASE WHEN NATUREZA = 'CUSTO FIXO' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS CustoFixo, " &
                "SUM(CASE WHEN NATUREZA LIKE 'SAL[AÁ]RIO%' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS Salario " &
                "FROM FECHAMENTOMENSAL " &
                "WHERE (NATUREZA IN ('RECEITAS', 'CUSTO FIXO') OR NATUREZA LIKE 'SAL[AÁ]RIO%') AND MONTH(DATA) = @Mes AND YEAR(DATA) = @Ano"

            Using reader As SqlDataReader = cmd.ExecuteReader
                If reader.Read() Then
                    receitas = IIf(mCdec(reader.Item("Receitas")) < 0, 0, mCdec(reader.Item("Receitas")))
                    custoFixo = IIf(mCdec(reader.Item("CustoFixo")) < 0, 0, mCdec(reader.Item("CustoFixo")))
                    salario = IIf(mCdec(reader.Item("Salario")) < 0, 0, mCdec(reader.Item("Salario")))
                End If
            End Using
        End If

        cmd.Parameters.Clear()

        cmd.CommandText = "UPDATE A SET A.Custo=B.PCompra FROM Estoque AS A INNER JOIN Produto AS B ON B.Codigo=A.Ing WHERE B.Codigo = " & codProduto

        cmd.ExecuteNonQuery()

        cmd.CommandText = "SELECT TOP 1 1 FROM Estoque WHERE Codigo = " & codProduto
        If mCint(cmd.ExecuteScalar) > 0 Then
            ' The product is itself a formula, so its price is rebuilt from its ingredients before
            ' PCusto is set below.
            AtualizaCusto(cmd, codProduto, 0, True)
        End If

        'Calcula o preço de custo do produto
        cmd.CommandText = If(receitas > custoFixo + salario,
                             $"UPDATE Produto SET PCusto = PCompra + CASE WHEN UPPER(Finalidade) LIKE 'VENDA%' THEN (PCompra * @Calculo) ELSE 0 END WHERE Codigo = {codProduto}",
                             $"UPDATE Produto SET PCusto = PCompra WHERE Codigo = {codProduto}")
        cmd.Parameters.Clear()
        ' Overhead is spread over the purchase price only when revenue exceeds fixed cost plus
        ' salaries, and only for products whose Finalidade starts with VENDA. Revenue 10000, fixed
        ' 2000 and salaries 3000 give @Calculo 0.5, so PCusto is 1.5 times PCompra; otherwise
        ' PCusto equals PCompra.
        If receitas > custoFixo + salario Then
            cmd.Parameters.Add("@Calculo", SqlDbType.Decimal).Value = mCdec((custoFixo + salario) / receitas)
        End If
        cmd.ExecuteNonQuery()
        cmd.Parameters.Clear()

        ' Markup mode "0" in Config stores margin on price, any other mode markup on cost: PCusto
        ' 60 and PVenda 100 give 40 in mode "0" and about 66.67 otherwise. A zero cost or price
        ' leaves PLucro as it was.
        cmd.CommandText =
            "IF (SELECT ISNULL(ModoCalculoMarkup,'0') FROM Config) = '0' BEGIN " &
            $"UPDATE Produto SET PLucro = (1-(PCusto/PVenda)) * 100 WHERE Codigo = {codProduto} AND PCusto > 0 AND PVenda > 0 END " &
            "ELSE BEGIN " &
            $"UPDATE Produto SET PLucro = ((PVenda/PCusto)-1) * 100 WHERE Codigo = {codProduto} AND PCusto > 0 AND PVenda > 0 END"
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Re-prices formula products (Estoque) in one of three ways. With materiaPrimaDaFormula set,
    ''' every formula using that ingredient is re-priced from its ingredients. With codproduto set,
    ''' that one product is re-priced from its formula, or from its latest purchase entry when it
    ''' has none, and then PCusto and PLucro follow. With both 0, PCompra of every formula product
    ''' is recomputed at once.
    ''' </summary>
    Private Sub AtualizaCusto(ByRef cmd As SqlCommand, codproduto As Integer, Optional materiaPrimaDaFormula As Integer = 0, Optional formulaAtual As Boolean = True)
        Dim PCompraLiqItem As Double
        Dim tipoDivisorRendimento As String
        Dim fatorDivisorRendimento As Double
        Dim fatorDivisorUnidade As Double

        ' The overhead month here is the month before today, not before the purchase, and these
        ' Static totals are separate from those of PreparaAtualizacaoCusto.
        Dim dataCusto = Now.AddMonths(-1)

        Static receitas As Double
        Static custoFixo As Double
        Static salario As Double

        Dim SomaKgItens As Double
        Dim SomaUniItens As Double
        Dim PorcPerdaProduto As Double

        Dim PVendaUni As Double = 0
        Dim PVendaKG As Double = 0

        ' Only receitas is tested, so the totals are reloaded whenever the cached revenue is 0.
        If mCdec(receitas) = 0 AndAlso
           mCdec(receitas) = 0 AndAlso
           mCdec(receitas) = 0 Then
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Mes", SqlDbType.Int).Value = dataCusto.Month
            cmd.Parameters.Add("@Ano", SqlDbType.Int).Value = dataCusto.Year

            cmd.CommandText =
                "SELECT " &
                "SUM(CASE WHEN UPPER(Natureza) = 'RECEITAS' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS Receitas, " &
                "SUM(CASE WHEN UPPER(Natureza) = 'CUSTO FIXO' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS CustoFixo, " &
                "SUM(CASE WHEN UPPER(Natureza) LIKE 'SAL[AÁ]RIO%' THEN ISNULL(VALORC,0)-ISNULL(VALORD,0) ELSE 0 END) AS Salario " &
                "FROM FechamentoMensal " &
                "WHERE (UPPER(Natureza) IN ('RECEITAS', 'CUSTO FIXO') OR UPPER(Natureza) LIKE 'SAL[AÁ]RIO%') AND MONTH(Data) = @Mes AND YEAR(Data) = @Ano"

            Using reader As SqlDataReader = cmd.ExecuteReader
                If reader.Read() Then
                    receitas = IIf(mCdec(reader.Item("Receitas")) < 0, 0, mCdec(reader.Item("Receitas")))
                    custoFixo = IIf(mCdec(reader.Item("CustoFixo")) < 0, 0, mCdec(reader.Item("CustoFixo")))
                    salario = IIf(mCdec(reader.Item("Salario")) < 0, 0, mCdec(reader.Item("Salario")))
                End If
            End Using
        End If

        cmd.Parameters.Clear()

        Using cnPcusto = GetConexao(), cmdPcusto As New SqlCommand With {
            .Connection = cnPcusto
        }
            cmdPcusto.Connection.Open()
            If materiaPrimaDaFormula > 0 Then
                ' Formula list and sums are read on separate connections with NOLOCK, outside the
                ' transaction and without waiting on its locks, while the writes go through cmd.
                cmdPcusto.CommandText = "SELECT DISTINCT Codigo FROM Estoque (NOLOCK) WHERE ISNULL(Padrao,'')<>'P' AND Ing=" & materiaPrimaDaFormula
                Using r As SqlDataReader = cmdPcusto.ExecuteReader
                    While r.Read
                        SomaKgItens = 0
                        SomaUniItens = 0

                        Dim cmdTemp As New SqlCommand With {
                            .Connection = GetConexao()
                        }

                        ' A formula's price is the sum, over its ingredients, of (FatorPerda +
                        ' Dosag) times the ingredient's PCompra, and likewise with PCusto, rounded
                        ' to 2 places; dosage 0.5 plus loss 0.1 of an ingredient at 10 contributes
                        ' 6.
                        cmdTemp.CommandText =
                            "SELECT " &
                            "B.Codigo," &
                            "ROUND(SUM((B.FatorPerda+B.Dosag)*A.PCompra),2) AS PCompra, " &
                            "ROUND(SUM((B.FatorPerda+B.Dosag)*A.PCusto),2) AS PCusto " &
                            "FROM Produto A (NOLOCK), Estoque B (NOLOCK) " &
                            "WHERE ISNULL(B.Padrao,'')<>'P' AND A.Codigo=B.Ing AND B.Codigo=" & mCint(r.Item("Codigo")) &
                            " GROUP BY B.Codigo"

                        Using cmdTemp
                            cmdTemp.Connection.Open()
                            ' CloseConnection closes this extra connection when the reader is
                            ' disposed.
                            Using rc As SqlDataReader = cmdTemp.ExecuteReader(CommandBehavior.CloseConnection)
                                While rc.Read
                                    SomaKgItens += mCdec(rc.Item("PCompra"))
                                    SomaUniItens += mCdec(rc.Item("PCusto"))
                                    ' Pushes the formula's totals into the Estoque rows that use
                                    ' this formula as an ingredient.
                                    cmd.CommandText = "UPDATE Estoque SET PCompraReal=@PCompra, Custo=@PCusto WHERE Ing=@Ing AND ISNULL(Padrao,'')<>'P'"
                                    cmd.Parameters.AddWithValue("@PCompra", mCdec(rc.Item("PCompra")))
                                    cmd.Parameters.AddWithValue("@PCusto", mCdec(rc.Item("PCusto")))
                                    cmd.Parameters.AddWithValue("@Ing", mCint(rc.Item("Codigo")))
                                    cmd.ExecuteNonQuery()
                                    cmd.Parameters.Clear()
                                End While
                            End Using
                        End Using
                        ' The formula product is updated only when its ingredients give a positive
                        ' total; it is then rehashed and costed with the overhead factor.
                        If SomaKgItens > 0 Or SomaUniItens > 0 Then
                            cmd.CommandText = "UPDATE Produto SET PCompra=@PCompra, PCusto=@PCusto WHERE Codigo=@Codigo"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("@PCompra", SomaKgItens)
                            cmd.Parameters.AddWithValue("@PCusto", SomaUniItens)
                            cmd.Parameters.AddWithValue("@Codigo", mCint(r.Item("Codigo")))
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()

                            CriptNum(cmd, "PRODUTO", mCint(r.Item("Codigo")))

                            AtualizaPrecoCusto(cmd, mCint(r.Item("Codigo")), receitas, custoFixo, salario)
                        End If
                    End While
                End Using
            Else
                If codproduto > 0 Then
                    ' A product with no row is treated as a unit product with no loss and divisors
                    ' of 1; a zero Rendimento or Unidade also becomes 1 so the later divisions are
                    ' defined.
                    cmd.CommandText = $"SELECT Rendimento, Unidade, Tipo, PorcPerda FROM Produto WHERE Codigo={codproduto}"
                    Using r As SqlDataReader = cmd.ExecuteReader
                        If r.Read Then
                            tipoDivisorRendimento = mCstr(r.Item("Tipo")).ToUpper
                            fatorDivisorRendimento = IIf(mCdec(r.Item("Rendimento")) = 0, 1, mCdec(r.Item("Rendimento")))
                            PorcPerdaProduto = mCdec(r.Item("PorcPerda"))
                            fatorDivisorUnidade = IIf(mCdec(r.Item("Unidade")) = 0, 1, mCdec(r.Item("Unidade")))
                        Else
                            tipoDivisorRendimento = "UNI"
                            fatorDivisorRendimento = 1
                            fatorDivisorUnidade = 1
                            PorcPerdaProduto = 0
                        End If
                    End Using

                    cmd.CommandText = "SELECT COUNT(1) FROM Estoque B INNER JOIN Produto A ON A.codigo=B.ing WHERE B.codigo=" & codproduto &
                        " AND ISNULL(B.Padrao,'') <> 'P'"
                    If cmd.ExecuteScalar > 0 Then
                        ' Each ingredient's dosage is its Rendimento divided by the product's
                        ' Rendimento for KG products, or by its Unidade otherwise: 250 over 1000
                        ' gives 0.25.
                        cmd.CommandText = "UPDATE A SET A.Dosag=(A.Rendimento/@Divisor), A.PCompraReal=B.PCompra FROM Estoque AS A, Produto AS B " &
                            "WHERE ISNULL(A.Padrao,'') <> 'P' AND B.Codigo=A.Ing AND A.Codigo=" & codproduto
                        cmd.Parameters.AddWithValue("@Divisor", IIf(tipoDivisorRendimento = "KG", fatorDivisorRendimento, fatorDivisorUnidade))
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()

                        'Executa apenas na atualização da fórmula com adição/alteração/exclusão de itens!
                        If formulaAtual Then
                            If tipoDivisorRendimento = "KG" Then

                                ' For KG products the price is the ingredient total over
                                ' Rendimento less PorcPerda percent, so 50 over 10 less 20% (8)
                                ' gives 6.25; PVendaUni is the same total over Unidade, 50 over 5
                                ' giving 10. Both stay 0 when the query returns no row.
                                cmd.CommandText =
                                    "SELECT " &
                                    "A.Rendimento," &
                                    "A.Unidade," &
                                    "SUM(B.Rendimento*C.PCompra) AS PrecoCompraRendimento " &
                                    "FROM Produto A NOLOCK " &
                                    "LEFT JOIN Estoque B ON A.Codigo=B.Codigo " &
                                    "LEFT JOIN Produto C ON C.Codigo=B.Ing " &
                                    "WHERE A.Codigo = " & codproduto & " AND ISNULL(Padrao,'')<>'P' " &
                                    "GROUP BY A.Rendimento,A.Unidade"

                                Using r As SqlDataReader = cmd.ExecuteReader
                                    If r.Read Then
                                        'PRCOMPLIQ CONSIDERANDO A RECONVERSÃO SAI O VALOR DO PREÇO DE COMPRA COM O RENDIMENTO CONVERTIDO (100 = 1KG)
                                        PVendaUni = If(mCdec(r.Item("Unidade")) = 0,
                                                       0,
                                                       mCdec(r.Item("PrecoCompraRendimento")) / mCdec(r.Item("Unidade")))

                                        Dim Rendimento_C_Perda As Double = mCdec(r.Item("Rendimento")) - ((mCdec(r.Item("Rendimento")) * PorcPerdaProduto) / 100)

                                        PCompraLiqItem = If(PVendaUni = 0 OrElse Rendimento_C_Perda = 0,
                                                            0,
                                                            mCdec(r.Item("PrecoCompraRendimento")) / Rendimento_C_Perda)
                                    End If
                                End Using
                                cmd.CommandText = "UPDATE Produto SET PCompra = @PCompra, PCusto = @PCompra, PVendaKG = @PCompra, PVendaUni = @PVendaUni WHERE Codigo = " & codproduto
                            Else
                                ' For other products the purchase price is the ingredient total
                                ' over Unidade, or the raw total when Unidade is 0, and the
                                ' existing PVendaKG is written back unchanged.
                                cmd.CommandText =
                                    "SELECT " &
                                    "A.Unidade," &
                                    "SUM(B.Rendimento*C.PCompra) AS PrecoCompraRendimento," &
                                    "A.PVendaKG " &
                                    "FROM Produto A NOLOCK " &
                                    "LEFT JOIN Estoque B ON A.Codigo=B.Codigo " &
                                    "LEFT JOIN Produto C ON C.Codigo=B.Ing " &
                                    "WHERE A.Codigo = " & codproduto & " AND ISNULL(Padrao,'')<>'P' " &
                                    "GROUP BY A.codigo,A.nome,A.tipo,A.pcusto,A.pvenda,A.pcompra,A.rendimento,A.unidade,A.pcompra,A.pvendauni,A.pvendakg,A.PorcPerda"
                                Using r As SqlDataReader = cmd.ExecuteReader
                                    If r.Read Then
                                        PVendaKG = mCdec(r.Item("PVendaKG"))
                                        Dim PrecoUnidadeMedida As Double = mCdec(r.Item("Unidade"))
                                        PCompraLiqItem = If(PrecoUnidadeMedida = 0,
                                                            mCdec(r.Item("PrecoCompraRendimento")),
                                                            mCdec(r.Item("PrecoCompraRendimento")) / PrecoUnidadeMedida)
                                    End If
                                End Using
                                cmd.CommandText = "UPDATE Produto SET PCompra = @PCompra, PCusto = @PCompra, PVendaKG = @PVendaKG, PVendaUni = @PCompra WHERE Codigo = " & codproduto
                            End If

                            ' All three parameters are bound for either statement, and each UPDATE
                            ' references only those it uses.
                            cmd.Parameters.Add("@PCompra", SqlDbType.Decimal).Value = PCompraLiqItem
                            cmd.Parameters.Add("@PVendaUni", SqlDbType.Decimal).Value = PVendaUni
                            cmd.Parameters.Add("@PVendaKG", SqlDbType.Decimal).Value = PVendaKG
                            cmd.ExecuteNonQuery()
                            cmd.Parameters.Clear()
                            CriptNum(cmd, "PRODUTO", codproduto)

                            ' Ingredient rows that use this product take its new PCusto.
                            cmd.CommandText = "UPDATE A SET A.Custo=B.PCusto FROM Estoque A, Produto B WHERE ISNULL(A.Padrao,'')<>'P' AND B.Codigo=A.Ing AND A.Codigo = " & codproduto
                            cmd.ExecuteNonQuery()

                        End If
                    Else
                        ' Without a formula, PCompra becomes the landed unit price of the latest
                        ' non-cancelled purchase entry: (VALOR + DESPESA + VALORICMSST + IPI +
                        ' VALORFCPST - DESCONTO) over QUANT + QUANV x VOLUME, with a zero quantity
                        ' divided as 1. For example, 100 + 10 - 5 over 2 + 1 x 6 gives 13.125.
                        ' Nothing changes when the product has no purchase value.
                        cmd.CommandText = "IF (SELECT SUM(Valor) FROM Entrada WHERE CodProd=@CodProduto AND Empresa='C' AND ISNULL(Cancelado,'N')<>'S' AND Direcao='E') > 0 BEGIN " &
                            "UPDATE Produto SET PCompra=ISNULL((SELECT TOP 1 ((ISNULL(B.VALOR,0) + ISNULL(B.DESPESA,0) + ISNULL(B.VALORICMSST,0) + ISNULL(B.IPI,0) + ISNULL(B.VALORFCPST,0) - ISNULL(B.DESCONTO,0)) / ISNULL(NULLIF(B.QUANT + (B.QUANV * B.VOLUME),0),1) " &
                            "FROM Entrada B WHERE B.CodProd=@CodProduto AND B.Empresa='C' AND ISNULL(B.Cancelado,'C') <> 'S' AND B.Direcao = 'E' ORDER BY B.DataEntrada DESC, B.IdEntrada DESC),0) WHERE Codigo=@CodProduto END"
                        cmd.Parameters.Add("@CodProduto", SqlDbType.Int).Value = codproduto
                        cmd.ExecuteNonQuery()
                        cmd.Parameters.Clear()
                    End If

                    AtualizaPrecoCusto(cmd, codproduto, receitas, custoFixo, salario)
                ElseIf materiaPrimaDaFormula = 0 AndAlso codproduto = 0 Then

                    ' Each formula product's PCompra becomes its ingredients' Rendimento x PCompra
                    ' total over its own Rendimento net of PorcPerda, divided by 1 when that net
                    ' yield is 0.
                    cmd.CommandText =
                        "UPDATE A SET PCompra=(SELECT SUM(B.Rendimento*C.PCompra)/ISNULL(NULLIF(IsNull(a.Rendimento, 0) - (IsNull(a.Rendimento, 0) * IsNull(a.PorcPerda, 0) / 100), 0),1) " &
                        "FROM Estoque AS B INNER JOIN Produto AS C ON B.Ing=C.Codigo WHERE B.Codigo=A.Codigo) " &
                        "FROM Produto AS A WHERE EXISTS(SELECT 1 FROM Estoque WHERE Codigo=A.Codigo)"

                    cmd.ExecuteNonQuery()
                End If
            End If
        End Using

    End Sub

    ''' <summary>
    ''' Applies the same cost and markup rules as the end of PreparaAtualizacaoCusto using the
    ''' totals passed in, except that the overhead factor applies whatever the product's Finalidade.
    ''' </summary>
    Private Sub AtualizaPrecoCusto(ByRef cmd As SqlCommand, codproduto As Integer, receitas As Double, custoFixo As Double, salario As Double)
        If receitas > custoFixo + salario Then
            cmd.CommandText = "UPDATE Produto SET PCusto = PCompra + (PCompra * @Calculo) WHERE Codigo = " & codproduto
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@Calculo", SqlDbType.Decimal).Value = mCdec((custoFixo + salario) / receitas)
        Else
            cmd.CommandText = "UPDATE Produto SET PCusto = PCompra WHERE Codigo = " & codproduto
        End If
        cmd.ExecuteNonQuery()

        cmd.Parameters.Clear()
        cmd.CommandText =
            "IF (SELECT ISNULL(ModoCalculoMarkup,'0') FROM Config) = '0' " &
            "BEGIN " &
            "UPDATE Produto SET PLucro = (1 - (PCusto/PVenda)) * 100 WHERE PCusto > 0 AND PVenda > 0 AND Codigo =" & codproduto & " " &
            "END ELSE BEGIN " &
            "UPDATE Produto SET PLucro = ((PVenda/PCusto) - 1) * 100 WHERE PCusto > 0 AND PVenda > 0 AND Codigo =" & codproduto &
            " END"

        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' For each payable settled after 1900-01-01, upserts its Caixo record keyed by Id_Duplpag and
    ''' makes sure a Cheque exists. A payable without ID_CHEQUE gets a new Cheque row linked back to
    ''' both DuplPag and Caixo, while one that has it only relinks Caixo. Any step affecting fewer
    ''' rows than expected throws, which rolls the whole document back. Relies on RegistraDuplPag
    ''' having written ID_DUPLPAG and CONTROLE into the JSON.
    ''' </summary>
    Private Sub RegistraCaixoCheque(ByRef cmd As SqlCommand, ByRef financeiro As JArray)
        If financeiro.Count = 0 Then
            Return
        End If

        cmd.Parameters.Clear()

        For Each itemFinanceiro As JObject In financeiro
            ' An unsettled payable (no settlement date) gets no cash or cheque record.
            If mCdate(itemFinanceiro.GetValue("LDATAB")) > "01/01/1900" Then
                cmd.Parameters.Clear()
                With cmd.Parameters
                    .Add("@Banco", SqlDbType.Char).Value = itemFinanceiro.GetValue("BANCO")
                    .Add("@Numero", SqlDbType.VarChar).Value = itemFinanceiro.GetValue("NUMERO")
                    .Add("@Dtchq", SqlDbType.DateTime).Value = itemFinanceiro.GetValue("LDATAB")
                    .Add("@Valor", SqlDbType.Decimal).Value = itemFinanceiro.GetValue("VALOR")
                    .Add("@Docum", SqlDbType.VarChar).Value = itemFinanceiro.GetValue("DOCUMENTO")
                    .Add("@Benef", SqlDbType.VarChar).Value = itemFinanceiro.GetValue("DESCRICAO")
                    .Add("@Fiscal", SqlDbType.Char).Value = itemFinanceiro.GetValue("TIPO")
                    .Add("@Emitido", SqlDbType.Char).Value = IIf(itemFinanceiro.GetValue("CANCELADO") = "S", "C", "")
                    .Add("@Cancelado", SqlDbType.VarChar).Value = IIf(itemFinanceiro.GetValue("CANCELADO") = "S", ", Emitido='C'", "")
                    .Add("@Tipo", SqlDbType.Char).Value = itemFinanceiro.GetValue("DEBCRE")
                    .Add("@IdCaixa", SqlDbType.Int).Value = itemFinanceiro.GetValue("ID_CAIXA")
                    .Add("@IdDuplpag", SqlDbType.Int).Value = itemFinanceiro.GetValue("ID_DUPLPAG")
                    .Add("@IdDuplpagSmallOffice", SqlDbType.Int).Value = itemFinanceiro.GetValue("ID_DUPLPAGSMALLOFFICE")
                    .Add("@Controle", SqlDbType.Int).Value = itemFinanceiro.GetValue("CONTROLE")
                    .Add("@Codloja", SqlDbType.Int).Value = InfoLoja.Codloja
                End With

                ' The update path changes Emitido only for a cancelled payable, while the insert
                ' always writes @Emitido as "C" or empty.
                cmd.CommandText = "IF EXISTS(SELECT 1 FROM Caixo WHERE Id_Duplpag=@IdDuplpag) " &
                                    "BEGIN UPDATE Caixo SET Banco=@Banco, Numero=@Numero, DtChq=@DtChq, Valor=@Valor, Docum=@Docum, Benef=@Benef, Fiscal=@Fiscal, Tipo=@Tipo, Id_Caixa=@IdCaixa, Id_DuplpagSmallOffice=@IdDuplpagSmallOffice" &
                                      IIf(itemFinanceiro.GetValue("CANCELADO") = "S", ", Emitido='C'", "") & " " &
                                      "WHERE Id_Duplpag=@IdDuplpag " &
                                  "END ELSE " &
                                    "BEGIN INSERT INTO Caixo (Banco, Numero, DtChq, Valor, Docum, Benef, Fiscal, Emitido, Tipo, Id_Caixa, Id_Duplpag, Id_DuplpagSmallOffice, Codloja, Aplicacao) " &
                                      "VALUES (@Banco, @Numero, @DtChq, @Valor, @Docum, @Benef, @Fiscal, @Emitido, @Tipo, @IdCaixa, @IdDuplpag, @IdDuplpagSmallOffice, @Codloja, 'B') END"

                If cmd.ExecuteNonQuery <= 0 Then
                    Throw New Exception("Falha ao inserir/atualizar lançamento Caixo!")
                End If

                If mCint(itemFinanceiro.GetValue("ID_CHEQUE")) = 0 Then
                    ' Scope_Identity gives the new cheque id; Empresa "1" and Conciliado "N" are
                    ' fixed for every generated cheque.
                    cmd.CommandText = "INSERT INTO Cheque (Empresa, Banco, Numero, DtChq, Valor, Benef, Fiscal, Emitido, Tipo, Conciliado, Controle, Id_Caixa, Codloja, Aplicacao) VALUES ('1', @Banco, @Numero, @DtChq, @Valor, @Benef, @Fiscal, @Emitido, @Tipo, 'N', @Controle, @IdCaixa, @Codloja, 'B'); SELECT Scope_Identity()"
                    Dim idCheque = CInt(cmd.ExecuteScalar())
                    If idCheque < 1 Then
                        Throw New Exception("Falha ao inserir lançamento Cheque!")
                    End If

                    cmd.Parameters.Clear()

                    cmd.Parameters.Add("@IdCheque", SqlDbType.Int).Value = idCheque
                    cmd.Parameters.Add("@Numero", SqlDbType.Int).Value = itemFinanceiro.GetValue("NUMERO")
                    cmd.Parameters.Add("@IdDuplpag", SqlDbType.Int).Value = itemFinanceiro.GetValue("ID_DUPLPAG")

                    cmd.CommandText = "UPDATE DuplPag SET Id_Cheque=@IdCheque, Numero=@Numero WHERE Id_Duplpag=@IdDuplpag; " &
                                      "UPDATE Caixo SET Id_Cheque=@IdCheque WHERE Id_Duplpag=@IdDuplpag; "

                    ' Rows affected by both UPDATEs together must reach at least 2.
                    If cmd.ExecuteNonQuery < 2 Then
                        Throw New Exception("Não foi possível atualizar lançamento duplpag e caixo com o cheque gerado!")
                    End If

                    cmd.Parameters.Clear()
                Else
                    ' Parameters were not cleared after the Caixo upsert, so this statement reuses
                    ' its @IdDuplpag.
                    cmd.CommandText = $"UPDATE Caixo SET Id_Cheque=@IdCheque{IIf(itemFinanceiro.GetValue("CANCELADO") = "S", ", Emitido='C'", "")} WHERE Id_Duplpag=@IdDuplpag"
                    cmd.Parameters.Add("@IdCheque", SqlDbType.Int).Value = mCint(itemFinanceiro.GetValue("ID_CHEQUE"))
                    If cmd.ExecuteNonQuery = 0 Then
                        Throw New Exception("Não foi possível atualizar lançamento caixo com o cheque gerado!")
                    End If
                    cmd.Parameters.Clear()
                End If
            End If
        Next
    End Sub

End Class
