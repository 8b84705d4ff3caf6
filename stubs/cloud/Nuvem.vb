' Stand-in for the cloud API: the functions the program calls, each doing its work on the data kept
' in memory for this run.
Imports System.IO
Imports System.Globalization
Imports Newtonsoft.Json.Linq

Public Class Linha
    Public Codloja As Integer
    Public Tabela As String
    Public IdLocal As Long
    Public IdRemoto As Long
    Public Dados As JObject
    Public Versao As Integer
    ''' <summary>A row that this store received from a sibling: never offered back.</summary>
    Public Copia As Boolean
End Class

Public Class Relacao
    Public Tabela As String
    Public LojaOrigem As Integer
    Public IdRemotoOrigem As Long
    Public LojaDestino As Integer
    Public IdLocalDestino As Long
    Public CodigoDestino As Long
    Public VersaoAplicada As Integer
End Class

Public Class Nuvem
    Private ReadOnly lojas As New Dictionary(Of Integer, JObject)
    Private ReadOnly linhas As New List(Of Linha)
    Private ReadOnly relacoes As New List(Of Relacao)
    Private ReadOnly entregues As New HashSet(Of String)
    Private ReadOnly tabelas As JArray
    Private ReadOnly pastaDocumentos As String
    Private ReadOnly lote As Integer
    Private proximoId As Long

    Public Sub New(pasta As String, lote As Integer, arquivoTabelas As String)
        pastaDocumentos = pasta
        Me.lote = lote
        tabelas = JArray.Parse(File.ReadAllText(arquivoTabelas))
        ' semente.json beside the tables: stores and rows the cloud starts with ({Loja, NomeTabela, Registros}).
        Dim semente = Path.Combine(Path.GetDirectoryName(arquivoTabelas), "semente.json")
        If Not File.Exists(semente) Then Return
        For Each item In JArray.Parse(File.ReadAllText(semente))
            CriarBanco(item("Loja"))
            item("Codloja") = item("Loja")("Codloja")
            LojaNuvem(item)
        Next
    End Sub

    Public Function Chamar(funcao As String, corpo As JToken) As Object
        Select Case funcao
            Case "Inicializa" : Return If(lojas.ContainsKey(Cod(corpo)), lojas(Cod(corpo)), Nothing)
            Case "CriarBanco" : Return CriarBanco(corpo)
            Case "Tabelas" : Return tabelas
            Case "LojaNuvem" : Return LojaNuvem(corpo)
            Case "Excluir"
                Dim t = Tabela(corpo("NomeTabela"))
                Dim ids = corpo("Registros").Select(Function(r) Num(Maiusculas(r)(t("IdLocal").ToString()))).ToList()
                linhas.RemoveAll(Function(x) x.Codloja = Cod(corpo) AndAlso x.Tabela = t("Nome").ToString() AndAlso Not ids.Contains(x.IdLocal))
                Return Nothing
            Case "Completo"
                Loja(CInt(corpo))("DataSincronismo") = Now.ToString("s")
                Return Nothing
            Case "LancamentosNuvem"
                Loja(Cod(corpo))
                Return Documentos().Where(Function(d) CInt(d("COMPRA")("CODLOJA")) = Cod(corpo) AndAlso Not entregues.Contains(Chave(Cod(corpo), d))).ToList()
            Case "ConfirmacaoLancamentosNuvem"
                entregues.Add(Chave(Cod(corpo), corpo("CompPed")))
                Return Nothing
            Case "ProdutosRelacionados" : Return Relacionados("PRODUTO", corpo)
            Case "Fornecedores" : Return Relacionados("FORNECED", corpo)
            Case "ConfirmacaoProdutoRelacionados" : Return Confirmar("PRODUTO", corpo)
            Case "ConfirmaFornecedor" : Return Confirmar("FORNECED", corpo)
            Case "Restauracao"
                Loja(Cod(corpo))
                Dim lista = CType(tabelas.DeepClone(), JArray)
                For Each t In lista
                    t("NumRecuperacao") = linhas.LongCount(Function(x) x.Codloja = Cod(corpo) AndAlso x.Tabela = t("Nome").ToString())
                Next
                Return lista
            Case "RecuperaTable" : Return RecuperaTable(corpo)
            Case "Reset"
                Dim c = Cod(corpo)
                Loja(c)
                Dim n = linhas.RemoveAll(Function(x) x.Codloja = c)
                Dim m = relacoes.RemoveAll(Function(r) r.LojaOrigem = c OrElse r.LojaDestino = c)
                entregues.RemoveWhere(Function(k) k.StartsWith(c & "/"))
                Return $"Nuvem zerada: {n} registro(s) e {m} relação(ões) da loja {c} excluídos."
        End Select
        Throw New KeyNotFoundException($"Função não encontrada: {funcao}")
    End Function

    Private Shared Function Cod(corpo As JToken) As Integer
        Return CInt(If(corpo("Codloja"), corpo("CODLOJA")))
    End Function

    Private Shared Function Num(t As JToken) As Long
        Return If(t Is Nothing OrElse t.Type = JTokenType.Null OrElse t.ToString() = "", 0L, CLng(t))
    End Function

    Private Shared Function Maiusculas(r As JToken) As JObject
        Return New JObject(CType(r, JObject).Properties().Select(Function(p) New JProperty(p.Name.ToUpperInvariant(), p.Value)))
    End Function

    Private Function Loja(c As Integer) As JObject
        If Not lojas.ContainsKey(c) Then Throw New Exception($"Loja {c} não possui banco na nuvem.")
        Return lojas(c)
    End Function

    Private Function Tabela(nome As JToken) As JObject
        Return tabelas.Cast(Of JObject).First(Function(t) t("Nome").ToString().Equals(nome.ToString(), StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function CriarBanco(corpo As JToken) As Object
        Dim c = Cod(corpo)
        If CInt(corpo("CodlojaMatriz")) <= 0 Then Throw New Exception("CodLoja Matriz não informado.")
        Dim existia = lojas.ContainsKey(c)
        Dim l = CType(corpo.DeepClone(), JObject)
        l("Ativo") = True : l("TemBanco") = True : l("NRegistro") = lote
        l("DataSincronismo") = If(existia, lojas(c)("DataSincronismo"), JValue.CreateNull())
        lojas(c) = l
        Return New With {.Loja = l, .Mensagem = $"Banco da loja {c} {If(existia, "atualizado", "criado")} na nuvem (matriz {l("CodlojaMatriz")})."}
    End Function

    Private Function LojaNuvem(corpo As JToken) As Object
        Dim c = Cod(corpo)
        Loja(c)
        Dim t = Tabela(corpo("NomeTabela"))
        Dim nome = t("Nome").ToString(), idL = t("IdLocal").ToString(), idR = t("IdRemoto").ToString()
        Dim resposta As New JArray
        For Each reg In corpo("Registros")
            Dim r = Maiusculas(reg)
            Dim remoto = Num(r(idR)), local = Num(r(idL))
            Dim linha = linhas.FirstOrDefault(Function(x) x.Codloja = c AndAlso x.Tabela = nome AndAlso remoto > 0 AndAlso x.IdRemoto = remoto)
            If linha Is Nothing Then linha = linhas.FirstOrDefault(Function(x) x.Codloja = c AndAlso x.Tabela = nome AndAlso x.IdLocal = local)
            If linha Is Nothing Then
                proximoId += 1
                linha = New Linha With {.Codloja = c, .Tabela = nome, .IdRemoto = proximoId,
                    .Copia = relacoes.Any(Function(x) x.Tabela = nome AndAlso x.LojaDestino = c AndAlso x.IdLocalDestino = local)}
                linhas.Add(linha)
            End If
            linha.IdLocal = local
            r(idR) = linha.IdRemoto
            linha.Dados = r
            linha.Versao += 1
            resposta.Add(New JObject From {{idL, local}, {idR, linha.IdRemoto}})
        Next
        Return resposta
    End Function

    Private Function Documentos() As IEnumerable(Of JObject)
        If Not Directory.Exists(pastaDocumentos) Then Return Enumerable.Empty(Of JObject)()
        Return Directory.GetFiles(pastaDocumentos, "*.json").OrderBy(Function(f) f).Select(Function(f) JObject.Parse(File.ReadAllText(f))).ToList()
    End Function

    Private Shared Function Chave(c As Integer, doc As JToken) As String
        Return $"{c}/{doc("COMPRA")("NUMEROSMALLOFFICE")}"
    End Function

    ''' <summary>
    ''' InsertList: rows of sibling stores (same matriz) that this store has not received, copies
    ''' excepted. UpdateList: received rows whose origin changed since, with this store's keys.
    ''' </summary>
    Private Function Relacionados(nome As String, corpo As JToken) As JObject
        Dim c = Cod(corpo), matriz = CInt(corpo("CodlojaMatriz"))
        Loja(c)
        Dim t = Tabela(nome)
        Dim idL = t("IdLocal").ToString()
        Dim irmas = lojas.Values.Where(Function(l) CInt(l("CodlojaMatriz")) = matriz AndAlso CInt(l("Codloja")) <> c).Select(Function(l) CInt(l("Codloja"))).ToList()
        Dim insere As New JArray, atualiza As New JArray
        For Each x In linhas.Where(Function(l) l.Tabela = nome AndAlso irmas.Contains(l.Codloja) AndAlso Not l.Copia)
            If relacoes.Any(Function(r) r.Tabela = nome AndAlso r.IdRemotoOrigem = x.IdRemoto AndAlso r.LojaDestino = c) Then Continue For
            Dim d = CType(x.Dados.DeepClone(), JObject)
            d.Remove(idL)
            insere.Add(d)
        Next
        For Each r In relacoes.Where(Function(rel) rel.Tabela = nome AndAlso rel.LojaDestino = c)
            Dim origem = linhas.FirstOrDefault(Function(l) l.Tabela = nome AndAlso l.IdRemoto = r.IdRemotoOrigem)
            If origem Is Nothing OrElse origem.Versao <= r.VersaoAplicada Then Continue For
            Dim d = CType(origem.Dados.DeepClone(), JObject)
            d("CODIGO") = r.CodigoDestino : d(idL) = r.IdLocalDestino
            d("CODLOJAORIGEM") = r.LojaOrigem : d("IDSMALLOFFICEORIGEM") = r.IdRemotoOrigem
            d("CODLOJADESTINO") = c : d("IDSMALLOFFICEDESTINO") = r.IdLocalDestino
            atualiza.Add(d)
        Next
        Return New JObject From {{"InsertList", insere}, {"UpdateList", atualiza}}
    End Function

    Private Function Confirmar(nome As String, corpo As JToken) As Object
        Dim t = Tabela(nome)
        Dim idL = t("IdLocal").ToString(), idR = t("IdRemoto").ToString()
        If corpo("ACAO").ToString() = "INSERT" Then
            Dim origem = linhas.First(Function(l) l.Tabela = nome AndAlso l.IdRemoto = Num(corpo(idR)))
            relacoes.Add(New Relacao With {.Tabela = nome, .LojaOrigem = origem.Codloja, .IdRemotoOrigem = origem.IdRemoto, .LojaDestino = Cod(corpo),
                                           .IdLocalDestino = Num(corpo(idL)), .CodigoDestino = Num(corpo("CODIGO")), .VersaoAplicada = origem.Versao})
        Else
            Dim destino = If(corpo("CODLOJADESTINO") Is Nothing, Cod(corpo), CInt(corpo("CODLOJADESTINO")))
            Dim idDestino = Num(If(corpo("IDSMALLOFFICEDESTINO"), corpo(idL)))
            Dim r = relacoes.First(Function(rel) rel.Tabela = nome AndAlso rel.LojaDestino = destino AndAlso rel.IdLocalDestino = idDestino)
            r.VersaoAplicada = linhas.First(Function(l) l.Tabela = nome AndAlso l.IdRemoto = r.IdRemotoOrigem).Versao
        End If
        Return Nothing
    End Function

    ''' <summary>The next batch of the store's rows after Skip, as T-SQL INSERTs of the listed columns.</summary>
    Private Function RecuperaTable(corpo As JToken) As Object
        Dim c = Cod(corpo)
        Dim nome = Tabela(corpo("Tabela"))("Nome").ToString()
        Dim cols = corpo("Columns").Select(Function(x) x.ToString()).ToList()
        Dim lista = linhas.Where(Function(l) l.Codloja = c AndAlso l.Tabela = nome AndAlso l.IdRemoto > Num(corpo("Skip"))).OrderBy(Function(l) l.IdRemoto).Take(lote).ToList()
        If lista.Count = 0 Then Return New With {.Query = "", .NumRows = 0}
        Dim sql As New Text.StringBuilder($"SET IDENTITY_INSERT {nome} ON ")
        For Each l In lista
            sql.Append($"INSERT INTO {nome} ({String.Join(", ", cols)}) VALUES ({String.Join(", ", cols.Select(Function(k) Literal(l.Dados(k))))}) ")
        Next
        sql.Append($"SET IDENTITY_INSERT {nome} OFF")
        Return New With {.Query = sql.ToString(), .NumRows = lista.Count}
    End Function

    Private Shared Function Literal(v As JToken) As String
        If v Is Nothing OrElse v.Type = JTokenType.Null Then Return "NULL"
        Select Case v.Type
            Case JTokenType.Integer, JTokenType.Float : Return CType(v, JValue).ToString(CultureInfo.InvariantCulture)
            Case JTokenType.Boolean : Return If(CBool(v), "1", "0")
            Case JTokenType.Date : Return $"'{CDate(v):yyyy-MM-dd HH:mm:ss}'"
            Case Else : Return "'" & v.ToString().Replace("'", "''") & "'"
        End Select
    End Function
End Class
