Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' The store's database through the SQL Server stand-in, on data each test makes.
Public Class BancoLocalTests

    ''' <summary>
    ''' Inserts a product whose CODIGO is one past the current maximum, or 1 on an empty table
    ''' through ISNULL. The identity is read back in the same batch. When remoto is omitted, DBNull
    ''' is passed, so the row has no remote id.
    ''' </summary>
    Private Shared Function Produto(nome As String, serv As String, Optional remoto As Object = Nothing) As Long
        Return Valor("INSERT INTO PRODUTO (CODIGO, NOME, SERV, IDPRODUTOSMALLOFFICE) VALUES ((SELECT ISNULL(MAX(CODIGO),0)+1 FROM PRODUTO), @p0, @p1, @p2); SELECT SCOPE_IDENTITY()",
                     nome, serv, If(remoto, DBNull.Value))
    End Function

    ''' <summary>
    ''' Shared descriptor for the sync tests. It pairs PRODUTO's local id column with its remote id
    ''' column and allows deletion.
    ''' </summary>
    Private Shared ReadOnly TabProduto As New BaseTable With {.Nome = "PRODUTO", .IdLocal = "IDPRODUTO", .IdRemoto = "IDPRODUTOSMALLOFFICE", .PodeExcluir = True}

    <Fact>
    Public Sub GetLojaLeEmpresaEConfig()
        Dim l As New Loja
        l.GetLoja()
        ' The CNPJ is expected as digits only, while the row restored in Finally stores it with
        ' punctuation.
        Assert.Equal("12345678000195", l.Cnpj)
        Assert.Equal(1, l.Codloja)
        Assert.Equal("Rua das Flores, 100 - Centro, São Paulo - SP", l.Endereco)
        Assert.False(l.Licenca)
        Valor("SELECT * INTO TEMP empresa_copia FROM EMPRESA")
        Try
            Limpar("EMPRESA")
            ' Assert.Throws needs the exact Exception type and this exact message once EMPRESA is
            ' empty.
            Assert.Equal("Loja Origem Não Definida", Assert.Throws(Of Exception)(Sub() l.GetLoja()).Message)
        Finally
            ' The company row is put back even if the assertion fails, so the later tests still
            ' find a store.
            Valor("INSERT INTO EMPRESA (CODLOJA, CGC, NOME, FANTASIA, ENDER, NUMERO, BAIRRO, CIDADE, ESTADO) VALUES (1, @p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7)",
                  "12.345.678/0001-95", "Loja Exemplo Comércio Ltda", "Loja Exemplo", "Rua das Flores", "100", "Centro", "São Paulo", "SP")
        End Try
    End Sub

    <Fact>
    Public Sub ControleAcessoLeIdentificacao()
        Dim c As New ControleAcesso
        c.GetControleAcesso()
        Assert.False(String.IsNullOrEmpty(c.Cpu))
        Assert.False(String.IsNullOrEmpty(c.Mac))
        Assert.False(String.IsNullOrEmpty(c.Hd))
    End Sub

    <Fact>
    Public Sub GetRegistrosSoPendentesNoLoteEConfirmar()
        Limpar("PRODUTO")
        Dim a = Produto("A", "X"), b = Produto("B", "X")
        Produto("C", "Y")
        ' NRegistro caps the batch. With 10, only A and B (SERV 'X') come back, not C; with 1, the
        ' total drops to 1.
        Rotina.InfoLoja.NRegistro = 10
        Dim total = 0, dbug As New Rotina.TypeProgress
        Dim json = JObject.Parse(TabProduto.GetRegistros(total, dbug))
        Assert.Equal(2, total)
        Assert.Equal("2 Registro(s) localizado(s)", dbug.Descricao)
        Assert.Equal({"A", "B"}, json("Registros").Select(Function(r) r("NOME").ToString()))
        Rotina.InfoLoja.NRegistro = 1
        TabProduto.GetRegistros(total, dbug)
        Assert.Equal(1, total)

        ' A and B get remote ids 70 and 71. Nothing is pending afterwards, so GetRegistros gives
        ' Nothing and the highest remote id is 71.
        TabProduto.ConfirmarSincronismo(New List(Of Dictionary(Of String, Object)) From {
            New Dictionary(Of String, Object) From {{"IDPRODUTO", a}, {"IDPRODUTOSMALLOFFICE", 70L}},
            New Dictionary(Of String, Object) From {{"IDPRODUTO", b}, {"IDPRODUTOSMALLOFFICE", 71L}}})
        Assert.Null(TabProduto.GetRegistros(total, dbug))
        Assert.Equal(71L, TabProduto.UltimoIdRemoto())
        TabProduto.ResetLocal(dbug)
        ' The SERV 'X' count rises from 2 to 3, so ResetLocal is expected to include C as well.
        ' All three ids are then listed for deletion.
        Assert.Equal(3L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE SERV = 'X'"))
        Dim ids = JObject.Parse(TabProduto.GetIdExclusao(total, dbug))
        Assert.Equal(3, total)
        Assert.Equal(3, ids("Registros").Count)
    End Sub

    <Fact>
    Public Sub GetRegistrosFiltraPelaData()
        Limpar("COMPRA")
        ' One purchase is nine months old and one is one month old. Only the recent one is
        ' expected to pass the DataFiltro date filter.
        Valor("INSERT INTO COMPRA (MTFISC, DATACOMPRA) VALUES ('velha', @p0)", Now.AddMonths(-9))
        Valor("INSERT INTO COMPRA (MTFISC, DATACOMPRA) VALUES ('nova', @p0)", Now.AddMonths(-1))
        Rotina.InfoLoja.NRegistro = 10
        Dim t As New BaseTable With {.Nome = "COMPRA", .IdLocal = "NUMERO", .IdRemoto = "NUMEROSMALLOFFICE", .DataFiltro = "DATACOMPRA"}
        Dim total = 0
        Dim json = JObject.Parse(t.GetRegistros(total, New Rotina.TypeProgress))
        Assert.Equal(1, total)
        Assert.Equal("nova", json("Registros")(0)("MTFISC").ToString())
    End Sub

    <Fact>
    Public Sub ListaColunasEInsereLoteDeRestauracao()
        Limpar("PRODUTO")
        Dim cols = TabProduto.ListaColunas()
        Assert.Contains("IDPRODUTO", cols)
        Assert.Contains("FOTO", cols)
        Assert.DoesNotContain("SERV", cols)
        TabProduto.Insere("SET IDENTITY_INSERT PRODUTO ON INSERT INTO PRODUTO (IDPRODUTO, CODIGO, NOME, IDPRODUTOSMALLOFFICE) VALUES (50, 5, 'd''agua', 500) " &
                          "INSERT INTO PRODUTO (IDPRODUTO, CODIGO, NOME, IDPRODUTOSMALLOFFICE) VALUES (51, 6, 'Y', 501) SET IDENTITY_INSERT PRODUTO OFF", "PRODUTO")
        Assert.Equal("d'agua", Valor("SELECT NOME FROM PRODUTO WHERE IDPRODUTO = 50"))
        Assert.True(Produto("depois", "X") > 51)
        ' The second INSERT names a column that does not exist. The batch must fail as a whole,
        ' leaving no row with id 60.
        Assert.ThrowsAny(Of Exception)(Sub() TabProduto.Insere("INSERT INTO PRODUTO (IDPRODUTO, NOME) VALUES (60, 'Z') INSERT INTO PRODUTO (NADA) VALUES (1)", "PRODUTO"))
        Assert.Equal(0L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE IDPRODUTO = 60"))
    End Sub

    <Fact>
    Public Sub FornecedorInsereEAtualiza()
        Limpar("FORNECED")
        Valor("INSERT INTO FORNECED (CODIGO, NOME) VALUES (7, 'Antigo')")
        ' An IMAGE column, as a store's FORNECED may have: its base64 text is stored as bytes.
        Valor("ALTER TABLE FORNECED ADD COLUMN LOGO bytea")
        Try
            Dim f = JObject.Parse("{""NOME"": ""Novo"", ""CGC"": ""1"", ""IDFORNECEDSMALLOFFICE"": 33, ""LOGO"": ""AQID""}")
            Dim forn As New Fornecedor
            forn.Insere(f)
            ' 8 is one past the existing CODIGO 7. Insere is expected to write CODIGO and
            ' IDFORNECED back into the JObject.
            Assert.Equal(8L, CLng(f("CODIGO")))
            Assert.Equal("Novo", Valor("SELECT NOME FROM FORNECED WHERE IDFORNECED = @p0", CInt(f("IDFORNECED"))))
            f("NOME") = "Mudou"
            f("LOGO") = "BAU="
            forn.Atualiza(f)
            Assert.Equal("Mudou", Valor("SELECT NOME FROM FORNECED WHERE CODIGO = 8"))
            ' The base64 text of LOGO is expected to be stored as raw bytes, here {4, 5}.
            Assert.Equal(New Byte() {4, 5}, CType(Valor("SELECT LOGO FROM FORNECED WHERE CODIGO = 8"), Byte()))
        Finally
            Valor("ALTER TABLE FORNECED DROP COLUMN LOGO")
        End Try
    End Sub

    <Fact>
    Public Sub RelacaoProdutoInsereEAtualiza()
        Limpar("PRODUTO")
        Produto("existente", "Y")
        Dim p = JObject.Parse("{""NOME"": ""Relacionado"", ""PVENDA"": 12.5, ""FOTO"": ""AQID"", ""IDPRODUTOSMALLOFFICE"": 44}")
        Dim rel As New RelacaoProduto
        rel.Insere(p)
        ' 2 follows the "existente" product's CODIGO 1. The FOTO base64 is expected as bytes {1,
        ' 2, 3}.
        Assert.Equal(2L, CLng(p("CODIGO")))
        Assert.Equal(12.5D, CDec(Valor("SELECT PVENDA FROM PRODUTO WHERE IDPRODUTO = @p0", CInt(p("IDPRODUTO")))))
        Assert.Equal(New Byte() {1, 2, 3}, CType(Valor("SELECT FOTO FROM PRODUTO WHERE CODIGO = 2"), Byte()))
        ' Without the key, the image is stored empty.
        rel.Insere(JObject.Parse("{""NOME"": ""Sem foto""}"))
        Assert.Equal(DBNull.Value, Valor("SELECT FOTO FROM PRODUTO WHERE CODIGO = 3"))
        p("PVENDA") = 20.75
        ' The update is expected to change the same row, CODIGO 2, rather than insert a new one.
        rel.Atualiza(p)
        Assert.Equal(20.75D, CDec(Valor("SELECT PVENDA FROM PRODUTO WHERE CODIGO = 2")))
    End Sub

End Class
