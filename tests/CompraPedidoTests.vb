Imports Newtonsoft.Json.Linq

' CompraPedido.ConfereCompraPedido through the SQL Server stand-in: each document saved in one
' transaction, with stock, cost and cashbook.
Public Class CompraPedidoTests

    ''' <summary>
    ''' Builds a document in the shape ConfereCompraPedido takes: a header, one item of product 900
    ''' with the given quantity, one payable of 50 on cashbook 1, a carrier and, when produtoNovo is
    ''' True, a new product 900 with an invoice link. All ids are 0, so a first save inserts
    ''' everything. The routine writes the assigned ids back into this JObject, and tests read them
    ''' and save it again.
    ''' </summary>
    Public Shared Function Documento(empresa As String, mtfisc As String, quant As Decimal, Optional produtoNovo As Boolean = True) As JObject
        ' The party is the supplier when empresa is "C" and otherwise the customer, where
        ' IDFORNECED becomes -1 and IDCLIENTES 0 is added; the unused side is an empty object.
        Dim parte = "{""IDFORNECED"": 0, ""CODIGO"": 0, ""NOME"": ""Parte"", ""CGC"": ""11""}"
        ' Doubled braces are literal JSON braces. The quantity is written with the invariant
        ' culture so its decimal mark is a dot even under pt-BR.
        Return JObject.Parse($"{{
 ""COMPRA"": {{""NUMERO"": 0, ""NUMEROSMALLOFFICE"": 501, ""CODLOJA"": 1, ""MTFISC"": ""{mtfisc}"", ""MTFORN"": 0, ""EMPRESA"": ""{empresa}"", ""DIRECAO"": ""E"", ""DATACOMPRA"": ""2026-12-10T00:00:00"", ""VALOR"": 100, ""CANCELADO"": """"}},
 ""FORNECEDOR"": {If(empresa = "C", parte, "{}")},
 ""CLIENTE"": {If(empresa = "C", "{}", parte.Replace("""IDFORNECED"": 0", """IDFORNECED"": -1, ""IDCLIENTES"": 0"))},
 ""TRANSPORTADORA"": {{""ID_TRANSPORTADORA"": 0, ""NOME"": ""Transportes"", ""CODLOJA"": 1}},
 ""ITENSENTRADA"": [{{""IDENTRADA"": 0, ""CODLOJA"": 1, ""CODPROD"": 900, ""IDPRODUTO"": 0, ""IDPRODUTOSMALLOFFICE"": 9001, ""NOTA"": ""{mtfisc}"", ""EMPRESA"": ""{empresa}"", ""DIRECAO"": ""E"",
   ""QUANT"": {quant.ToString(Globalization.CultureInfo.InvariantCulture)}, ""QUANV"": 0, ""VOLUME"": 0, ""VALOR"": 50, ""TOTVALOR"": 50, ""IPI"": 0, ""ICMSST"": 0, ""DEPTO"": ""1"",
   ""DATAMOV"": ""2026-12-10T00:00:00"", ""DATAENTRADA"": ""2026-12-10T00:00:00"", ""CANCELADO"": """"}}],
 ""FINANCEIRO"": [{{""ID_DUPLPAG"": 0, ""CODLOJA"": 1, ""CONTROLE"": 0, ""DOCUMENTO"": ""{mtfisc}/1"", ""DESCRICAO"": ""Parte"", ""TIPO"": ""F"", ""DEBCRE"": ""D"", ""BANCO"": ""001"",
   ""NUMERO"": ""123"", ""VALOR"": 50, ""LDATAB"": ""2026-12-10T00:00:00"", ""ID_CAIXA"": 1, ""ID_CHEQUE"": 0, ""ID_DUPLPAGSMALLOFFICE"": 7001, ""COMPROVANTE"": null, ""CANCELADO"": """"}}],
 ""PRODUTO_NFE"": [{If(produtoNovo, "{""IDPRODNFE"": 0, ""PRODUTO"": 900, ""CODPRODFORN"": ""X1""}", "")}],
 ""PRODUTOS"": [{If(produtoNovo, "{""IDPRODUTO"": 0, ""CODIGO"": 900, ""IDPRODUTOSMALLOFFICE"": 9001, ""NOME"": ""Produto novo"", ""TIPO"": ""UN"", ""PVENDA"": 20, ""ESTOQUE"": 0, ""PCOMPRA"": 0, ""PCUSTO"": 0, ""FISCAL"": ""T"", ""BARRA"": ""7890000000001"", ""ALIQICMS"": 0, ""CODLOJA"": 1, ""FOTO"": null}", "")}]
}}")
    End Function

    ''' <summary>
    ''' Empties every table the routine writes, then seeds fixed rows: department 1 and label rows
    ''' for product 900 at zero, and a supplier and a customer with code 1. A party a test creates
    ''' therefore gets code 2.
    ''' </summary>
    Public Shared Sub LimparDocumentos()
        Limpar("COMPRA", "ENTRADA", "DUPLPAG", "CAIXO", "CHEQUE", "PRODUTO", "PRODUTO_NFE", "FORNECED", "CLIENTES", "TRANSPORTADORA",
               "ESTOQUEDIA", "ESTOQUEDIADEPTO", "ESTDEPTO", "ETIQUETA", "ESTOQUE", "SAIDA", "VALES")
        Valor("INSERT INTO ESTDEPTO (PRODUTO, GRUPO, ESTOQUE) VALUES (900, '1', 0)")
        Valor("INSERT INTO ETIQUETA (CODIGO, QUANT) VALUES (900, 0)")
        Valor("INSERT INTO FORNECED (CODIGO, NOME) VALUES (1, 'Cadastrado')")
        Valor("INSERT INTO CLIENTES (CODIGO, NOME) VALUES (1, 'Cadastrado')")
    End Sub

    ''' <summary>
    ''' Reads one scalar through mCdec, so a NULL column reads as 0.
    ''' </summary>
    Private Shared Function Num(sql As String, ParamArray p As Object()) As Decimal
        Return mCdec(Valor(sql, p))
    End Function

    <Fact>
    Public Sub CompraGravaTudoNumaTransacao()
        LimparDocumentos()
        Rotina.InfoLoja.Codloja = 1
        Dim doc = Documento("C", "1001", 10)
        ' Images come as base64 text; a new product may have no invoice link.
        doc("FINANCEIRO")(0)("COMPROVANTE") = "AQID"
        doc("PRODUTOS")(0)("FOTO") = "BAU="
        doc("PRODUTOS").Last.AddAfterSelf(JObject.Parse("{""IDPRODUTO"": 0, ""CODIGO"": 901, ""IDPRODUTOSMALLOFFICE"": 9002, ""NOME"": ""Sem vínculo""}"))
        Dim dbug As New Rotina.TypeProgress
        Call New CompraPedido().ConfereCompraPedido(doc, dbug)

        Dim numero = CInt(doc("COMPRA")("NUMERO"))
        ' MTFORN and FORNECEDOR are 2 because the seeded supplier already holds code 1.
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM COMPRA WHERE NUMERO = @p0 AND MTFORN = 2", numero))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM ENTRADA WHERE IDCOMPRA = @p0 AND FORNECEDOR = 2", numero))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM TRANSPORTADORA"))
        ' The payable's CONTROLE equals its own ID_DUPLPAG, and that id links the cashbook row and
        ' the cheque checked next.
        Dim idDup = CInt(Valor("SELECT ID_DUPLPAG FROM DUPLPAG WHERE ID_COMPRA = @p0 AND CONTROLE = ID_DUPLPAG", numero))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM CAIXO WHERE ID_DUPLPAG = @p0 AND ID_CHEQUE > 0", idDup))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM CHEQUE c JOIN DUPLPAG d ON d.ID_CHEQUE = c.ID_CHEQUE WHERE d.ID_DUPLPAG = @p0", idDup))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM PRODUTO_NFE WHERE PRODUTO = 900 AND FORNECEDOR = 2"))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE CODIGO = 901"))
        ' The base64 FOTO and COMPROVANTE texts are stored as binary, so the columns read back as
        ' byte arrays.
        Assert.Equal(New Byte() {4, 5}, CType(Valor("SELECT FOTO FROM PRODUTO WHERE CODIGO = 900"), Byte()))
        ' Stock, purchase price ((TOTVALOR + IPI + ICMSST) / quantity), cost and margin.
        Assert.Equal(10D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
        ' Worked: 50 / 10 = 5 for both PCOMPRA and PCUSTO, and PLUCRO 75 matches (PVENDA 20 − 5) /
        ' 20 = 75%.
        Assert.Equal(5D, Num("SELECT PCOMPRA FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(5D, Num("SELECT PCUSTO FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(75D, Num("SELECT PLUCRO FROM PRODUTO WHERE CODIGO = 900"))
        ' Stock started at 0, so the day row shows a purchase of 10 closing at 10, and the
        ' department and label rows rise by 10 too.
        Assert.Equal(10D, Num("SELECT COMPRA FROM ESTOQUEDIA WHERE PRODUTO = 900"))
        Assert.Equal(10D, Num("SELECT FINAL FROM ESTOQUEDIA WHERE PRODUTO = 900"))
        Assert.Equal(10D, Num("SELECT COMPRA FROM ESTOQUEDIADEPTO WHERE PRODUTO = 900 AND DEPTO = '1'"))
        Assert.Equal(10D, Num("SELECT ESTOQUE FROM ESTDEPTO WHERE PRODUTO = 900"))
        Assert.Equal(10D, Num("SELECT QUANT FROM ETIQUETA WHERE CODIGO = 900"))
        ' HASHMD5 sums the fixed-width text, formatted numbers included.
        Dim txt = Right(Space(7) & "900", 7) & Right(Space(50) & "Produto novo", 50) & Right(Space(3) & "UN", 3) & "  T" & Right(Space(18) & "7890000000001", 18) &
                  " 0,000" & Right(Space(12) & "10,000", 12) & Right(Space(12) & "20,00", 12) & Right(Space(10) & "01/01/1900", 10)
        ' Compared as the decimal string of that sum of Asc codes. 10,000 and 20,00 are the new
        ' stock and the sale price in pt-BR format, and the last field is the date 01/01/1900.
        Assert.Equal(CStr(txt.Sum(Function(c) Asc(c))), Valor("SELECT HASHMD5 FROM PRODUTO WHERE CODIGO = 900"))

        ' Edited: only the difference moves stock, and the payable is updated, not inserted.
        doc("ITENSENTRADA")(0)("QUANT") = 14
        ' The item grows from 10 to 14, and stock and the day's purchase both end at 14, so only
        ' the extra 4 was moved.
        Call New CompraPedido().ConfereCompraPedido(doc, dbug)
        Assert.Equal(14D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(14D, Num("SELECT COMPRA FROM ESTOQUEDIA WHERE PRODUTO = 900"))
        ' VCOMPRA is the item's single TOTVALOR of 50; counting the first save again would give
        ' 100.
        Assert.Equal(50D, Num("SELECT VCOMPRA FROM ESTOQUEDIA WHERE PRODUTO = 900"))
        ' Still one payable: the id written back on the first save makes the second save update
        ' that row.
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM DUPLPAG"))
        Assert.Equal(New Byte() {1, 2, 3}, CType(Valor("SELECT COMPROVANTE FROM DUPLPAG"), Byte()))

        ' Repeated fiscal number from the same supplier: stored cancelled, no stock moved.
        Dim rep = Documento("C", "1001", 5, False)
        ' The second document with fiscal number 1001 is pointed at the supplier the first save
        ' created, by id and by code 2. That is what makes it a repeat from the same supplier.
        rep("FORNECEDOR")("IDFORNECED") = doc("FORNECEDOR")("IDFORNECED")
        rep("FORNECEDOR")("CODIGO") = 2
        Call New CompraPedido().ConfereCompraPedido(rep, dbug)
        ' The duplicate is kept with CANCELADO 'S', and stock stays at 14 despite its item of 5.
        Assert.Equal("S", Valor("SELECT CANCELADO FROM COMPRA WHERE NUMERO = @p0", CInt(rep("COMPRA")("NUMERO"))))
        Assert.Equal(14D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
    End Sub

    <Fact>
    Public Sub ProdutoNovoComCodigoOcupadoRecebeOEstoque()
        LimparDocumentos()
        Rotina.InfoLoja.Codloja = 1
        Valor("INSERT INTO PRODUTO (CODIGO, NOME, TIPO, ESTOQUE) VALUES (900, 'Existente', 'UN', 0)")
        Call New CompraPedido().ConfereCompraPedido(Documento("C", "8001", 6), New Rotina.TypeProgress)
        ' The new product takes the next code (901) and carries the purchase; 900 stays as it was.
        Assert.Equal(6D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 901"))
        Assert.Equal(0D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
    End Sub

    <Fact>
    Public Sub VendaBaixaEstoque()
        LimparDocumentos()
        Rotina.InfoLoja.Codloja = 1
        ' Existing stock is 10, sale price 20 and cost 4, so a sale of 3 should leave 7.
        Valor("INSERT INTO PRODUTO (CODIGO, NOME, TIPO, ESTOQUE, PVENDA, PCUSTO) VALUES (900, 'Existente', 'UN', 10, 20, 4)")
        Dim doc = Documento("V", "2001", 3, False)
        Call New CompraPedido().ConfereCompraPedido(doc, New Rotina.TypeProgress)
        Assert.Equal(7D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(7D, Num("SELECT FINAL FROM ESTOQUEDIA WHERE PRODUTO = 900"))
        ' The label row starts at 0 and drops by the quantity sold, so it turns negative.
        Assert.Equal(-3D, Num("SELECT QUANT FROM ETIQUETA WHERE CODIGO = 900"))
        ' Worked: 3 × PCUSTO 4 = 12.
        Assert.Equal(12D, Num("SELECT TOTCUSTO FROM ENTRADA"))
        ' The new customer takes code 2, the next after the seeded code 1.
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM CLIENTES WHERE CODIGO = 2"))

        ' Edited from 3 to 5: stock, label and department move by the difference.
        doc("ITENSENTRADA")(0)("QUANT") = 5
        Call New CompraPedido().ConfereCompraPedido(doc, New Rotina.TypeProgress)
        Assert.Equal(5D, Num("SELECT ESTOQUE FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(-5D, Num("SELECT QUANT FROM ETIQUETA WHERE CODIGO = 900"))
        ' Department 1 started at 0, so a sale totalling 5 leaves −5 there and 5 as the day's
        ' department output.
        Assert.Equal(5D, Num("SELECT SAIDA FROM ESTOQUEDIADEPTO WHERE PRODUTO = 900"))
        Assert.Equal(-5D, Num("SELECT ESTOQUE FROM ESTDEPTO WHERE PRODUTO = 900"))
    End Sub

    <Fact>
    Public Sub PagavelBaixadoCanceladoGeraEstorno()
        LimparDocumentos()
        Rotina.InfoLoja.Codloja = 1
        Dim doc = Documento("C", "5001", 2)
        Call New CompraPedido().ConfereCompraPedido(doc, New Rotina.TypeProgress)
        ' The settled state is set up by hand: a SAIDA list and a VALES row both name the first
        ' payable, whose id was written back into the document.
        Dim antigo = CInt(doc("FINANCEIRO")(0)("ID_DUPLPAG"))
        Valor("INSERT INTO SAIDA (IDDUPLPAGX, CODLOJA) VALUES (@p0, 1)", $",{antigo},")
        Valor("INSERT INTO VALES (IDDUPLPAG, CODLOJA) VALUES (@p0, 1)", antigo)

        ' Cancelling a purchase whose payable was settled inserts a reversal payable instead of
        ' changing the old one.
        doc("COMPRA")("CANCELADO") = "S"
        Call New CompraPedido().ConfereCompraPedido(doc, New Rotina.TypeProgress)
        Dim novo = CInt(Valor("SELECT MAX(ID_DUPLPAG) FROM DUPLPAG"))
        Assert.NotEqual(antigo, novo)
        Assert.Equal(novo, CInt(Valor("SELECT IDDUPLPAG FROM VALES")))
        ' Worked: with old id 5 and reversal 6, ",5," becomes ",5,,6,", and the VALES row moves to
        ' 6.
        Assert.Equal($",{antigo},,{novo},", Valor("SELECT IDDUPLPAGX FROM SAIDA"))
    End Sub

    <Fact>
    Public Sub CompraDeFormulaRecalculaCustoSemPrenderConexoes()
        LimparDocumentos()
        Rotina.InfoLoja.Codloja = 1
        ' 900 is a formula by the kilo (1000 g, 10% loss) of 500 g of 901, and goes into 950.
        Valor("INSERT INTO PRODUTO (CODIGO, NOME, TIPO, PVENDA, RENDIMENTO, UNIDADE, PORCPERDA) VALUES (900, 'Fórmula', 'KG', 20, 1000, 1, 10)")
        Valor("INSERT INTO PRODUTO (CODIGO, NOME, TIPO, PCOMPRA) VALUES (901, 'Ingrediente', 'KG', 2)")
        ' 900 uses 500 of 901, and 950 uses 1 of 900, so 900 is both a formula and an ingredient.
        Valor("INSERT INTO ESTOQUE (CODIGO, ING, RENDIMENTO) VALUES (900, 901, 500)")
        Valor("INSERT INTO ESTOQUE (CODIGO, ING, RENDIMENTO) VALUES (950, 900, 1)")
        ' Emptying the pools before each count keeps idle pooled connections out of the
        ' comparison.
        SqlClient.SqlConnection.ClearAllPools()
        Dim antes = ConexoesAbertas()
        Call New CompraPedido().ConfereCompraPedido(Documento("C", "6001", 10, False), New Rotina.TypeProgress)
        ' 500 g at 2 over the 900 g left after the loss.
        Assert.Equal(1.1111D, Num("SELECT PCOMPRA FROM PRODUTO WHERE CODIGO = 900"))
        Assert.Equal(0.5D, Num("SELECT DOSAG FROM ESTOQUE WHERE CODIGO = 900"))
        SqlClient.SqlConnection.ClearAllPools()
        Assert.Equal(antes, ConexoesAbertas())
    End Sub

    ''' <summary>
    ''' Counts established TCP connections to port 1433, the SQL Server default, across the whole
    ''' machine rather than only this process.
    ''' </summary>
    Private Shared Function ConexoesAbertas() As Integer
        Return Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().GetActiveTcpConnections().
            Count(Function(c) c.RemoteEndPoint.Port = 1433 AndAlso c.State = Net.NetworkInformation.TcpState.Established)
    End Function

    <Fact>
    Public Sub FalhaDesfazODocumentoInteiro()
        LimparDocumentos()
        Dim doc = Documento("C", "3001", 10)
        ' A payable value that is not a number makes the save throw partway through.
        doc("FINANCEIRO")(0)("VALOR") = "não é número"
        Dim dbug As New Rotina.TypeProgress
        Assert.ThrowsAny(Of Exception)(Sub() Call New CompraPedido().ConfereCompraPedido(doc, dbug))
        ' The progress text names the document by its NUMEROSMALLOFFICE 501. Empty COMPRA and
        ' ENTRADA tables show that rows written before the failure were rolled back.
        Assert.Contains("NumeroSO: 501", dbug.Acao)
        Assert.Equal(0L, Valor("SELECT COUNT(1) FROM COMPRA"))
        Assert.Equal(0L, Valor("SELECT COUNT(1) FROM ENTRADA"))
    End Sub

End Class
