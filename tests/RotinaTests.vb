Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

' The routines through Rotina's own worker, with both stand-ins, on data each test makes.
Public Class RotinaTests

    ''' <summary>The program's own main window (its default instance).</summary>
    Private Shared Function Principal() As FrmPrincipal
        Return CloudService.My.MyProject.Forms.FrmPrincipal
    End Function

    ''' <summary>
    ''' Returns the text of the last row in the main window's report grid, which is the latest
    ''' message a routine logged; tests pass it as the failure message.
    ''' </summary>
    Private Shared Function Ultima() As String
        Return CStr(Principal.DgvRelatorio.Rows(Principal.DgvRelatorio.Rows.Count - 1).Cells(0).Value)
    End Function

    ''' <summary>
    ''' Starts one routine on Rotina.backWork and pumps messages for up to 60 seconds until
    ''' FimDeRotina reports a result; if none comes, fim.Value throws. The context is set first
    ''' because BackgroundWorker posts its completion to the context current at RunWorkerAsync, and
    ''' DoEvents then runs it on this thread. With cancelar, cancellation is requested right after
    ''' the start.
    ''' </summary>
    Private Shared Function Rodar(tipo As Rotina.TypeRotina, Optional cancelar As Boolean = False) As Boolean
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        Dim fim As Boolean? = Nothing
        Dim h As Rotina.FimDeRotinaEventHandler = Sub(r) fim = r
        AddHandler Rotina.FimDeRotina, h
        Rotina.backWork.RunWorkerAsync(tipo)
        If cancelar Then Rotina.backWork.CancelAsync()
        Dim limite = Now.AddSeconds(60)
        While fim Is Nothing AndAlso Now < limite
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        RemoveHandler Rotina.FimDeRotina, h
        Return fim.Value
    End Function

    ''' <summary>Store 1 with a cloud database under matriz 9, emptied, and empty local tables.</summary>
    Private Shared Sub LojaLimpa()
        ' Order matters. GetLoja reads the store before CodlojaMatriz is forced to 9, and Reset
        ' can act only after CriarBanco gave the store a cloud database.
        CompraPedidoTests.LimparDocumentos()
        Rotina.InfoLoja = New Loja
        Rotina.InfoLoja.GetLoja()
        Rotina.InfoLoja.CodlojaMatriz = 9
        Assert.True(Rodar(Rotina.TypeRotina.CriarBanco))
        Assert.True(Rodar(Rotina.TypeRotina.Reset))
    End Sub

    Private Shared Sub Subir(codloja As Integer, tabela As String, ParamArray registros As Object())
        ' Writes rows to the cloud as if store codloja under matriz 9 had uploaded them, through
        ' the same LojaNuvem call the sync uses.
        CloudBase.GetBase(Of Object)("LojaNuvem", JsonConvert.SerializeObject(New With {.NomeTabela = tabela, .Codloja = codloja, .LojaMatriz = 9, .Registros = registros}), False)
    End Sub

    Private Shared Function NaNuvem(tabela As String) As Long
        ' Returns the cloud-side row count of a table, taken from the Restauracao list for the
        ' current store; First throws if the table is not listed.
        Return CloudBase.GetBase(Of List(Of BaseTable))("Restauracao", Rotina.InfoLoja).First(Function(t) t.Nome = tabela).NumRecuperacao
    End Function

    <Fact>
    Public Sub InicioDaJanelaPrincipal()
        LojaLimpa()
        ' A known store: the first tick syncs at once and the timer goes on after it.
        Dim fim As Boolean? = Nothing
        Dim h As Rotina.FimDeRotinaEventHandler = Sub(r) fim = r
        AddHandler Rotina.FimDeRotina, h
        ' start runs the first tick itself, and the loop waits for it with no time limit.
        Principal.start()
        While fim Is Nothing
            Application.DoEvents()
            Thread.Sleep(10)
        End While
        RemoveHandler Rotina.FimDeRotina, h
        Assert.True(fim.Value)
        Assert.True(Rotina.timeRotina.Enabled)
        ' Stopped so the timer does not start routines during later tests.
        Rotina.timeRotina.Stop()

        ' A store the cloud does not know: the message, then the configuration window.
        Dim caixas = 0
        Dim fechaCaixas As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler fechaCaixas.Tick, Sub()
                                         For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType().Name = "MessageBoxForm").ToList()
                                             caixas += 1
                                             f.Close()
                                         Next
                                     End Sub
        fechaCaixas.Start()
        ' A code derived from the clock, always 1000 or more, so it is neither store 1 nor 77. A
        ' fresh Loja makes start read it again.
        Valor("UPDATE EMPRESA SET CODLOJA = @p0", CInt(Now.Ticks Mod 100000000) + 1000)
        Rotina.InfoLoja = New Loja
        Try
            Principal.start()
            Assert.True(caixas > 0)
            Assert.True(CloudService.My.MyProject.Forms.FrmConfiguracao.Visible)
            Assert.False(Rotina.timeRotina.Enabled)
        Finally
            fechaCaixas.Stop()
            ' Restored in Finally so later tests find store 1 again.
            Valor("UPDATE EMPRESA SET CODLOJA = 1")
            CloudService.My.MyProject.Forms.FrmConfiguracao.Hide()
        End Try
    End Sub

    <Fact>
    Public Sub CriarBancoRegistraALoja()
        LojaLimpa()
        Assert.True(Rotina.InfoLoja.TemBanco)
        Assert.Equal(9, Rotina.InfoLoja.CodlojaMatriz)
        Assert.Equal(20, Rotina.InfoLoja.NRegistro)
        Assert.Contains(Principal.DgvRelatorio.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells(0).Value).EndsWith("Banco da loja 1 atualizado na nuvem (matriz 9)."))
    End Sub

    <Fact>
    Public Sub SincronizaSobeBaixaEAtualiza()
        LojaLimpa()
        ' Store 77 is registered under the same matriz 9, so its uploads are rows store 1 pulls
        ' down.
        CloudBase.GetBase(Of RegistroLoja)("CriarBanco", New Loja With {.Codloja = 77, .CodlojaMatriz = 9, .Cnpj = "1"})
        Subir(77, "PRODUTO", New With {.IDPRODUTO = 1, .CODIGO = 1, .NOME = "Da irmã", .TIPO = "UN", .PVENDA = 5, .FOTO = CType(Nothing, Object)})
        Subir(77, "FORNECED", New With {.IDFORNECED = 1, .CODIGO = 1, .NOME = "Fornecedor da irmã"})
        Valor("INSERT INTO PRODUTO (CODIGO, NOME) VALUES (10, 'Local A')")
        Valor("INSERT INTO PRODUTO (CODIGO, NOME) VALUES (11, 'Local B')")
        ' A local purchase with no SERV value, which the sync must mark 'Y'.
        Valor("INSERT INTO COMPRA (MTFISC, DATACOMPRA) VALUES ('local', @p0)", Now)
        Dim doc = CompraPedidoTests.Documento("C", "4001", 2)
        ' A clock-based number keeps each run's document distinct from earlier ones.
        doc("COMPRA")("NUMEROSMALLOFFICE") = CInt(Now.Ticks Mod 1000000000)
        ' The file goes into the folder the cloud side reads documents from, and Finally deletes
        ' it so a failed run leaves none behind.
        Dim arquivo = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "stubs", "cloud", "documentos", $"teste-{Guid.NewGuid()}.json")
        File.WriteAllText(arquivo, doc.ToString())
        Try
            Assert.True(Rodar(Rotina.TypeRotina.LojaNuvem), Ultima())
        Finally
            File.Delete(arquivo)
        End Try
        ' Both local products were uploaded: neither keeps the 'X' mark that Reset and a cancelled
        ' sync leave, and both got an IDPRODUTOSMALLOFFICE.
        Assert.Equal(0L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE CODIGO IN (10, 11) AND (SERV = 'X' OR IDPRODUTOSMALLOFFICE IS NULL)"))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM COMPRA WHERE MTFISC = 'local' AND SERV = 'Y'"))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM COMPRA WHERE MTFISC = '4001'"))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE NOME = 'Da irmã'"))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM FORNECED WHERE NOME = 'Fornecedor da irmã'"))
        Assert.Contains(Principal.DgvRelatorio.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells(0).Value).EndsWith("Sincronizado com Sucesso!"))

        ' The sibling changes its rows; a local row is deleted; the next sync applies both.
        Subir(77, "PRODUTO", New With {.IDPRODUTO = 1, .CODIGO = 1, .NOME = "Da irmã", .TIPO = "UN", .PVENDA = 7, .FOTO = CType(Nothing, Object)})
        Subir(77, "FORNECED", New With {.IDFORNECED = 1, .CODIGO = 1, .NOME = "Fornecedor renomeado"})
        Valor("DELETE FROM PRODUTO WHERE CODIGO = 11")
        Assert.True(Rodar(Rotina.TypeRotina.LojaNuvem))
        Assert.Equal(7D, mCdec(Valor("SELECT PVENDA FROM PRODUTO WHERE NOME = 'Da irmã'")))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM FORNECED WHERE NOME = 'Fornecedor renomeado'"))
        ' After the second sync the cloud holds exactly the local rows, so the local deletion of
        ' 11 reached it.
        Assert.Equal(CLng(Valor("SELECT COUNT(1) FROM PRODUTO")), NaNuvem("PRODUTO"))

        ' Recovery mode sends no deletions.
        Valor("DELETE FROM PRODUTO WHERE CODIGO = 10")
        CloudBase.ModoRecovery = True
        Try
            Assert.True(Rodar(Rotina.TypeRotina.LojaNuvem), Ultima())
        Finally
            CloudBase.ModoRecovery = False
        End Try
        ' The cloud holds one more row than local: product 10, deleted while ModoRecovery was on,
        ' stayed there. The flag is shared, hence the reset in Finally.
        Assert.Equal(CLng(Valor("SELECT COUNT(1) FROM PRODUTO")) + 1, NaNuvem("PRODUTO"))
    End Sub

    <Fact>
    Public Sub RestauraEmLotesEZera()
        LojaLimpa()
        ' 45 products come from store 1 itself, and checking IDPRODUTO 45 confirms the final row
        ' came down.
        Subir(1, "PRODUTO", Enumerable.Range(1, 45).Select(Function(i) New With {.IDPRODUTO = i, .CODIGO = i, .NOME = "P" & i, .PVENDA = 1.5}).ToArray())
        Assert.True(Rodar(Rotina.TypeRotina.Restauracao), Ultima())
        Assert.Equal(45L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE IDPRODUTOSMALLOFFICE IS NOT NULL"))
        Assert.Equal("P45", Valor("SELECT NOME FROM PRODUTO WHERE IDPRODUTO = 45"))
        ' Every row is set to 'Y' first, so 45 rows marked 'X' after Reset show that Reset marked
        ' each one, while the cloud count drops to 0.
        Valor("UPDATE PRODUTO SET SERV = 'Y'")
        Assert.True(Rodar(Rotina.TypeRotina.Reset))
        Assert.Equal(0L, NaNuvem("PRODUTO"))
        Assert.Equal(45L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE SERV = 'X'"))
    End Sub

    <Fact>
    Public Sub FalhaDaNuvemTerminaComErro()
        LojaLimpa()
        ' An unknown cloud function fails with this message. A code with no cloud database makes
        ' both LojaNuvem and Reset end with False.
        Assert.Equal("GetBase Detalhe: Não foi encontrada a função!", Assert.Throws(Of Exception)(Sub() CloudBase.GetBase(Of Object)("Inexistente")).Message)
        Rotina.InfoLoja.Codloja = 999999
        Assert.False(Rodar(Rotina.TypeRotina.LojaNuvem))
        Assert.Contains(Principal.DgvRelatorio.Rows.Cast(Of DataGridViewRow), Function(r) CStr(r.Cells(0).Value).EndsWith("Loja 999999 não possui banco na nuvem."))
        Assert.False(Rodar(Rotina.TypeRotina.Reset))
    End Sub

    <Fact>
    Public Sub SincronizacaoCancelada()
        LojaLimpa()
        Valor("INSERT INTO PRODUTO (CODIGO, NOME) VALUES (10, 'Local A')")
        ' The cancel is requested right after the start, and the local product stays 'X', so it
        ' was not sent.
        Assert.False(Rodar(Rotina.TypeRotina.LojaNuvem, cancelar:=True))
        Assert.Equal(1L, Valor("SELECT COUNT(1) FROM PRODUTO WHERE SERV = 'X'"))
    End Sub

End Class
