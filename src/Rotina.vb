' Runs the store's cloud routines (create the remote database, periodic two-way sync, restore and
' reset) on one shared BackgroundWorker and shows their progress on the main form. A three-minute
' Windows Forms timer starts the sync routine. DoWork picks one routine from a TypeRotina
' argument, and each routine returns a message string in which an "Erro" prefix marks failure.
' Routines report progress through TypeProgress objects, and a percentage of -1 carries a debug
' line straight into the report grid. RunWorkerCompleted raises FimDeRotina, and ReiniciaTimer
' uses that event to restart the timer, so one sync never overlaps the next.
Imports Newtonsoft.Json.Linq
Public Module Rotina
    ''' <summary>
    ''' Table list sent by the server. It is replaced at the start of each sync or restore, and each
    ''' entry uploads, confirms or inserts its own rows.
    ''' </summary>
    Private TabelasSinc As IList(Of BaseTable)
    ''' <summary>
    ''' Created fresh for each table or downloaded item and handed to the code that fills it. It is
    ''' sent with percentage -1 only when ShowDebug is on.
    ''' </summary>
    Private dbug As TypeProgress
    ''' <summary>
    ''' Filled locally by Inicializa and replaced entirely by CriarBancoNuvem with the server's
    ''' copy. Each timer tick reads TemBanco, CodlojaMatriz and Ativo from it before starting a
    ''' sync.
    ''' </summary>
    Public InfoLoja As New Loja
    ''' <summary>
    ''' Raised from RunWorkerCompleted on the UI thread. It carries False whenever the routine's
    ''' message starts with "Erro" or the worker was cancelled.
    ''' </summary>
    Public Event FimDeRotina(resultado As Boolean)
    ''' <summary>
    ''' Cancellation is cooperative. Routines poll CancellationPending between items and end with an
    ''' "Erro por cancelamento" message, which RunWorkerCompleted recognises by its text.
    ''' </summary>
    Public WithEvents backWork As New System.ComponentModel.BackgroundWorker With {.WorkerReportsProgress = True, .WorkerSupportsCancellation = True}
    ''' <summary>
    ''' 3 * 60 * 1000 = 180000 ms, three minutes between sync attempts. Being a Forms timer, Tick
    ''' runs on the UI thread and can touch the forms directly.
    ''' </summary>
    Public WithEvents timeRotina As New System.Windows.Forms.Timer With {.Interval = 3 * 60 * 1000}

    ''' <summary>
    ''' Progress payload. Img replaces the animation image, Acao goes to the status label, and
    ''' Descricao becomes a timestamped row in the report grid.
    ''' </summary>
    Public Class TypeProgress
        Public Img As Image
        Public Acao As String
        Public Descricao As String
    End Class

    ''' <summary>
    ''' Passed to RunWorkerAsync, where DoWork uses it to choose the routine to run.
    ''' </summary>
    Public Enum TypeRotina As Integer
        LojaNuvem = 0
        Restauracao = 1
        CriarBanco = 2
        Reset = 3
    End Enum

    ''' <summary>
    ''' DBNull, Nothing, empty and whitespace-only values all give "". Any other value is returned
    ''' through an implicit conversion to String.
    ''' </summary>
    Public Function mCstr(value As Object) As String
        Return If(IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value), "", value)
    End Function

    ''' <summary>
    ''' DBNull, blank values and the literal text "NULL" give 0. Anything else goes through an
    ''' implicit conversion to Long, so "12" gives 12.
    ''' </summary>
    Public Function mCint(value As Object) As Long
        Return If(IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value), 0, If(value.ToString = "NULL", 0, value))
    End Function

    ''' <summary>
    ''' Loads the local store record, then asks the server for its copy. Only the five
    ''' server-controlled fields are overwritten, and when the server returns Nothing the local
    ''' values stay as loaded. The timer tick depends on TemBanco, CodlojaMatriz and Ativo having
    ''' been set here.
    ''' </summary>
    Public Sub Inicializa()
        InfoLoja.GetLoja()
        Dim UltLoja As Loja = CloudBase.GetBase(Of Loja)("Inicializa", InfoLoja, True)
        If Not IsNothing(UltLoja) Then
            InfoLoja.CodlojaMatriz = UltLoja.CodlojaMatriz
            InfoLoja.DataSincronismo = UltLoja.DataSincronismo
            InfoLoja.NRegistro = UltLoja.NRegistro
            InfoLoja.Ativo = UltLoja.Ativo
            InfoLoja.TemBanco = UltLoja.TemBanco
        End If
    End Sub

#Region "BackGrounworker"
#Region "Backwork"
    ''' <summary>
    ''' Runs on the worker thread, and the routine's returned string becomes e.Result. A missing
    ''' argument or an unmatched value leaves Result as Nothing, which the completion handler treats
    ''' as success.
    ''' </summary>
    Private Sub backWork_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles backWork.DoWork
        If Not IsNothing(e) AndAlso Not IsNothing(e.Argument) Then
            Select Case e.Argument
                Case TypeRotina.CriarBanco : e.Result = CriarBancoNuvem()
                Case TypeRotina.LojaNuvem : e.Result = SincronizarLojaNuvem()
                Case TypeRotina.Restauracao : e.Result = RestaurarDadosLoja()
                Case TypeRotina.Reset : e.Result = ResetNuvem()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Runs on the UI thread once a routine finishes. The gear and cloud icons are reset first, and
    ''' then the result text decides between the success path and the failure path.
    ''' </summary>
    Private Sub backWork_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles backWork.RunWorkerCompleted
        If FrmConfiguracao.Visible Then
            FrmPrincipal.PictureGear.Show()
            FrmPrincipal.ImgAnimacao.Image = My.Resources.cloud
        Else
            FrmPrincipal.PictureGear.Hide()
        End If
        FrmPrincipal.PbAndamento.Value = 0
        ' When Result is Nothing the null-conditional call yields Nothing, which the If treats as
        ' False, so a null result falls to the success branch.
        If e.Result?.StartsWith("Erro") Then
            RaiseEvent FimDeRotina(False)
            ' A cancellation while the configuration window is open returns early. The gear stays
            ' visible and no message box is shown.
            If e.Result.contains("por cancelamento") AndAlso FrmConfiguracao.Visible Then Exit Sub
            FrmPrincipal.PictureGear.Hide()
            FrmPrincipal.ImgAnimacao.Image = My.Resources.attention_cloud 'inserir uma nuvem com sinal de alerta no lugar da engrenagem...
        Else
            ' On the success path, listeners get True unless the worker was cancelled.
            RaiseEvent FimDeRotina(Not e.Cancelled)
            Console.WriteLine(e.Result)
        End If
        ' Messages pop up only while the configuration window is open, so timed background syncs
        ' stay silent.
        If FrmConfiguracao.Visible Then MsgBox(e.Result)
    End Sub

    ''' <summary>
    ''' Handles progress on the UI thread and ignores everything once a cancellation has been
    ''' requested. A percentage of -1 (sent only when ShowDebug is on) adds a "Descricao - Acao" row
    ''' when either part is non-empty. Any other percentage updates the image, the label, the
    ''' progress bar and the report.
    ''' </summary>
    Private Sub backWork_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles backWork.ProgressChanged
        If Not backWork.CancellationPending Then
            ' DirectCast means any UserState that is not a TypeProgress throws here. Every sender
            ' in this module passes a TypeProgress.
            Dim auxP = DirectCast(e.UserState, TypeProgress)
            If CloudBase.ShowDebug AndAlso e.ProgressPercentage = -1 Then
                If auxP.Acao <> "" OrElse auxP.Descricao <> "" Then
                    Dim IndE = FrmPrincipal.DgvRelatorio.Rows.Add(auxP.Descricao & " - " & auxP.Acao)
                    FrmPrincipal.DgvRelatorio.CurrentCell = FrmPrincipal.DgvRelatorio.Rows.Item(IndE).Cells(0)
                End If
            Else
                If Not IsNothing(auxP) Then
                    If Not IsNothing(auxP.Img) Then
                        FrmPrincipal.PictureGear.Visible = False
                        FrmPrincipal.ImgAnimacao.Image = auxP.Img
                    End If
                    FrmPrincipal.LblAcao.Text = auxP.Acao
                    ' Callers pass a Double bar value, which is converted to Integer with banker's
                    ' rounding. With 3 tables the steps 0, 33.33 and 66.67 show as 0, 33 and 67.
                    FrmPrincipal.PbAndamento.Value = e.ProgressPercentage
                    If Not String.IsNullOrWhiteSpace(auxP.Descricao) Then
                        ' Setting CurrentCell scrolls the grid so the newest row stays visible.
                        Dim IndE = FrmPrincipal.DgvRelatorio.Rows.Add(Now.ToShortTimeString & " - " & auxP.Descricao)
                        FrmPrincipal.DgvRelatorio.CurrentCell = FrmPrincipal.DgvRelatorio.Rows.Item(IndE).Cells(0)
                    End If
                End If
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Without a registered database, stops the timer and opens the configuration window instead of
    ''' syncing. Otherwise it checks the store, cancels any running routine, stops the timer and
    ''' starts a new sync.
    ''' </summary>
    Public Sub timeRotina_Tick(sender As Object, e As EventArgs) Handles timeRotina.Tick
        'Primeiro configuramos e testamos o banco-remoto e Local
        If Not InfoLoja.TemBanco Then
            timeRotina.Stop()
            MsgBox("Nenhum banco de cliente encontrado.")
            If Not FrmPrincipal.Visible Then FrmPrincipal.Show()
            If Not FrmConfiguracao.Visible Then FrmPrincipal.BtnConfig.PerformClick()
        Else    'foi gerado o registro online do banco de dados
            'Depois configuramos os Registros e Tabelas que serão Controladas. (Sincronização)
            If IsNothing(InfoLoja) OrElse InfoLoja.CodlojaMatriz = 0 Then Throw New Exception("Falha na inicialização do aplicativo contate suporte!")
            ' An inactive store throws here, before the timer is stopped or any routine is
            ' started.
            If Not InfoLoja.Ativo Then Throw New Exception("Loja encontra-se desabilitada, contate suporte!")
            If backWork.IsBusy Then
                backWork.CancelAsync()
                ' IsBusy clears only when the completion posted to the UI thread is processed.
                ' DoEvents pumps that message, and without it this loop would never end.
                While backWork.IsBusy
                    Application.DoEvents()
                    Threading.Thread.Sleep(100)
                End While
            End If
            ' Stopped before the run. ReiniciaTimer restarts it when FimDeRotina fires.
            timeRotina.Stop()
            ' The timer restarts only when a routine ends while the configuration window is
            ' closed, so a sync never overlaps the next tick. The handler is attached once.
            RemoveHandler FimDeRotina, AddressOf ReiniciaTimer
            AddHandler FimDeRotina, AddressOf ReiniciaTimer
            ' Runs SincronizarLojaNuvem through DoWork.
            backWork.RunWorkerAsync(TypeRotina.LojaNuvem)
        End If
    End Sub

    ''' <summary>
    ''' Ignores the result, so the timer restarts after both success and failure, but only while the
    ''' configuration window is closed.
    ''' </summary>
    Private Sub ReiniciaTimer(result As Boolean)
        If Not FrmConfiguracao.Visible Then timeRotina.Start()
    End Sub

#Region "Criando o Banco De Dados"
    ''' <summary>
    ''' Sends the current store record with the "CriarBanco" request. On success, InfoLoja is
    ''' replaced by the Loja the server returns, so TemBanco and the other server fields take the
    ''' server's values. Any failure comes back as an "Erro"-prefixed message rather than
    ''' propagating.
    ''' </summary>
    Private Function CriarBancoNuvem() As String
        Try
            backWork.ReportProgress(50, New TypeProgress With {.Acao = "Criando/Atualizando Loja em Nuvem", .Descricao = "Aguardando a mensagem de confirmação!", .Img = My.Resources.load_from_cloud})
            Dim ResultCriarBanco = CloudBase.GetBase(Of RegistroLoja)("CriarBanco", InfoLoja, True)
            If Not IsNothing(ResultCriarBanco) AndAlso Not IsNothing(ResultCriarBanco.Loja) Then
                InfoLoja = ResultCriarBanco.Loja
            Else
                ' A null response passes Nothing here, and the exception then falls back to its
                ' default message text.
                Throw New Exception(ResultCriarBanco?.Mensagem)
            End If
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = ResultCriarBanco.Mensagem})
            Return ResultCriarBanco.Mensagem
        Catch ex As Exception
            Return "Erro ao criar banco online. Detalhes:" & ex.Message
        End Try
    End Function
#End Region

#Region "BackGroundWork->Transmissão e Recepção de Dados"
    ''' <summary>
    ''' Uploads first, then downloads orders, related products and suppliers, in that order. Any
    ''' exception, cancellation included, skips the remaining steps and returns an "Erro" message.
    ''' With ShowDebug on, the report shows the stack trace instead of the message.
    ''' </summary>
    Private Function SincronizarLojaNuvem() As String
        Try
            TransmissaoLojaNuvem()
            DownloadCompraPedidoNuvem()
            DownloadProdutosRelacionados()
            DownloadRegistroFornecedor()
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Sincronizado com Sucesso!"})
            Return "Sucesso ao sincronizar com a nuvem!"
        Catch ex As Exception
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "Ocorreu falha!", .Descricao = IIf(CloudBase.ShowDebug, ex.StackTrace, ex.Message)})
            Return "Erro ao Sincronizar Loja Nuvem. Detalhes:" & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' For each server-listed table, collects its pending rows, uploads them and marks them synced
    ''' using the ids the server returns, then sends any pending deletions. "Completo" is sent only
    ''' after every table has been processed. Each table advances the bar by 100 / count, so with 4
    ''' tables the steps are 0, 25, 50 and 75.
    ''' </summary>
    Private Sub TransmissaoLojaNuvem()
        TabelasSinc = CloudBase.GetBase(Of IList(Of BaseTable))("Tabelas", Nothing, True)
        Dim UmPorcento As Double = 100 / TabelasSinc.Count 'Valor Exato de Um Porcento do Total de Registro liberados
        Dim CarregouBarra As Double = 0 'Valor para o Carregamento da BarraDeProgresso
        For Each Item In TabelasSinc
            If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Verificando " & Item.Nome, .Img = My.Resources.upload_to_cloud})
            dbug = New TypeProgress
            Dim totRegistros As Integer = 0
            ' GetRegistros returns the serialized rows and sets totRegistros through its ByRef
            ' argument. Nothing is uploaded when the count is zero.
            Dim lstRegistros As String = Item.GetRegistros(totRegistros, dbug)
            If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
            If totRegistros > 0 Then
                backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Subindo " & totRegistros & " regs da " & Item.Nome})
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                'Envio para nuvem e traz os Ids
                Dim lstIds = CloudBase.GetBase(Of List(Of Dictionary(Of String, Object)))("LojaNuvem", lstRegistros, False)
                ' A null id list skips the confirmation and the deletion step for this table, so
                ' its rows stay pending for the next sync.
                If IsNothing(lstIds) Then Continue For
                backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Confirmando sincronização da " & Item.Nome, .Img = My.Resources.refresh_cloud})
                ' Uses the server's ids to mark local rows as synced so the next run does not
                ' upload them again.
                Item.ConfirmarSincronismo(lstIds) 'Marcando como sincronizado!
            End If
            'Fazendo a exclusão das Tabelas que contém flag de delete.
            If Item.PodeExcluir Then
                totRegistros = 0
                lstRegistros = Item.GetIdExclusao(totRegistros, dbug)
                ' Deletions are sent only when there are some and recovery mode is off.
                If totRegistros > 0 And Not CloudBase.ModoRecovery Then CloudBase.GetBase(Of Object)("Excluir", lstRegistros, False)
            End If
            CarregouBarra += UmPorcento
        Next
        CloudBase.GetBase(Of Object)("Completo", InfoLoja.Codloja, False)
    End Sub

#Region "Baixando os Dados de Nuvem."
    ''' <summary>
    ''' Fetches the cloud orders for this store. Each one is applied locally with
    ''' ConfereCompraPedido and then confirmed to the server on its own, so an exception stops
    ''' before confirming the item that failed.
    ''' </summary>
    Private Sub DownloadCompraPedidoNuvem()
        Dim lstTabLancamento = CloudBase.GetBase(Of IList(Of JObject))("LancamentosNuvem", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja}, True)
        If lstTabLancamento.Count > 0 Then
            Dim objCPedido As New CompraPedido
            Dim UmPorcento As Double = 100 / lstTabLancamento.Count
            Dim CarregouBarra As Double = 0
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Baixando Lançamentos Nuvem!", .Img = My.Resources.download_from_cloud})
            For Each lanc In lstTabLancamento
                dbug = New TypeProgress
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                objCPedido.ConfereCompraPedido(lanc, dbug)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                ' Confirmation echoes the whole order back along with both store codes.
                CloudBase.GetBase(Of Object)("ConfirmacaoLancamentosNuvem", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja, .CompPed = lanc}, True)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Baixado com Sucesso!"})
        End If
    End Sub

    ''' <summary>
    ''' The response is expected to hold "InsertList" and "UpdateList" arrays. Inserts are applied
    ''' and confirmed before updates, each item confirmed right after it is applied locally, and the
    ''' ACAO field tells the server which kind it was.
    ''' </summary>
    Private Sub DownloadProdutosRelacionados()
        'Pegar Registros.
        Dim lstProdutosRelacionados = CloudBase.GetBase(Of JObject)("ProdutosRelacionados", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja}, True)
        'Para Cada Registro, Cadastra Na ProdutosRelacionados E Chama o Retorno de ConfirmaçãoDaTransferencia(Codloja,IdSmallOffice,Tipo,IDLocal,IDRemoto)
        If lstProdutosRelacionados("InsertList").Count > 0 Then
            Dim objRelacaoProduto As New RelacaoProduto
            Dim UmPorcento As Double = 100 / lstProdutosRelacionados("InsertList").Count
            Dim CarregouBarra As Double = 0
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Baixando Produtos Relacionados!", .Img = My.Resources.download_from_cloud})
            For Each prodRel In lstProdutosRelacionados("InsertList")
                dbug = New TypeProgress
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                objRelacaoProduto.Insere(prodRel)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                ' Confirms an insert by echoing the product ids and the code from the downloaded
                ' item.
                CloudBase.GetBase(Of Object)("ConfirmacaoProdutoRelacionados", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja, .ACAO = "INSERT", .IDPRODUTO = prodRel("IDPRODUTO"), .IDPRODUTOSMALLOFFICE = prodRel("IDPRODUTOSMALLOFFICE"), .CODIGO = prodRel("CODIGO")}, True)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Baixado com Sucesso!"})
        End If
        If lstProdutosRelacionados("UpdateList").Count > 0 Then
            Dim objRelacaoProduto As New RelacaoProduto
            Dim UmPorcento As Double = 100 / lstProdutosRelacionados("UpdateList").Count
            Dim CarregouBarra As Double = 0
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Atualização Produtos!", .Img = My.Resources.download_from_cloud})
            For Each itemJSON In lstProdutosRelacionados("UpdateList")
                dbug = New TypeProgress
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                objRelacaoProduto.Atualiza(itemJSON)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                ' Update confirmations identify the relation by origin and destination store codes
                ' and their ids, not by product code.
                CloudBase.GetBase(Of Object)("ConfirmacaoProdutoRelacionados", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja, .ACAO = "UPDATE", .CODLOJAORIGEM = itemJSON("CODLOJAORIGEM"), .IDSMALLOFFICEORIGEM = itemJSON("IDSMALLOFFICEORIGEM"), .CODLOJADESTINO = itemJSON("CODLOJADESTINO"), .IDSMALLOFFICEDESTINO = itemJSON("IDSMALLOFFICEDESTINO")}, True)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Baixado com Sucesso!"})
        End If
    End Sub

    ''' <summary>
    ''' Same insert-then-update flow as related products, applied to suppliers. Each item is applied
    ''' locally and then confirmed with "ConfirmaFornecedor".
    ''' </summary>
    Private Sub DownloadRegistroFornecedor()
        'Pegar Registros.
        Dim lstFornecedores = CloudBase.GetBase(Of JObject)("Fornecedores", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja}, True)
        If lstFornecedores("InsertList").Count > 0 Then
            Dim objFornecedor As New Fornecedor
            Dim UmPorcento As Double = 100 / lstFornecedores("InsertList").Count
            Dim CarregouBarra As Double = 0
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Baixando Fornecedores Novos!", .Img = My.Resources.download_from_cloud})
            For Each itemJSON In lstFornecedores("InsertList")
                dbug = New TypeProgress
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                objFornecedor.Insere(itemJSON)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                CloudBase.GetBase(Of Object)("ConfirmaFornecedor", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja, .ACAO = "INSERT", .IDFORNECED = itemJSON("IDFORNECED"), .IDFORNECEDSMALLOFFICE = itemJSON("IDFORNECEDSMALLOFFICE"), .CODIGO = itemJSON("CODIGO")}, True)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Baixado com Sucesso!"})
        End If

        If lstFornecedores("UpdateList").Count > 0 Then
            Dim objFornecedor As New Fornecedor
            Dim UmPorcento As Double = 100 / lstFornecedores("UpdateList").Count
            Dim CarregouBarra As Double = 0
            backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Atualização de Fornecedor!", .Img = My.Resources.download_from_cloud})
            For Each itemJSON In lstFornecedores("UpdateList")
                dbug = New TypeProgress
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                objFornecedor.Atualiza(itemJSON)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                ' Update confirmations send the same three identifiers as inserts, under ACAO
                ' "UPDATE".
                CloudBase.GetBase(Of Object)("ConfirmaFornecedor", New With {InfoLoja.CodlojaMatriz, InfoLoja.Codloja, .ACAO = "UPDATE", .IDFORNECEDSMALLOFFICE = itemJSON("IDFORNECEDSMALLOFFICE"), .IDFORNECED = itemJSON("IDFORNECED"), .CODIGO = itemJSON("CODIGO")}, True)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Baixado com Sucesso!"})
        End If
    End Sub
#End Region

#Region "Restaurando Dados locais!"
    ''' <summary>
    ''' Rebuilds local tables from the cloud. Tables whose NumRecuperacao is zero are skipped. The
    ''' others are fetched page by page, with Skip set to the last remote id already stored, until
    ''' an empty page arrives. Cancellation returns the message directly instead of throwing.
    ''' </summary>
    Private Function RestaurarDadosLoja()
        backWork.ReportProgress(0, New TypeProgress With {.Acao = "Download", .Img = My.Resources.load_from_cloud})
        Try
            TabelasSinc = CloudBase.GetBase(Of IList(Of BaseTable))("Restauracao", InfoLoja, True)
            Dim UmPorcento As Double = 100 / TabelasSinc.Count
            Dim CarregouBarra As Double = 0
            For Each Item In TabelasSinc
                If backWork.CancellationPending Then Return "Erro por cancelamento de processo!"
                backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Baixando " & Item.Nome, .Img = My.Resources.download_from_cloud})
                If Item.NumRecuperacao = 0 Then  'não tem nada para recuperar nessa tabela.
                    CarregouBarra += UmPorcento
                    Continue For
                End If
                ' Paging depends on Insere advancing UltimoIdRemoto. For example, if a page
                ' inserts rows up to remote id 500, the next request is sent with Skip = 500.
                Dim ultID As Long = Item.UltimoIdRemoto
                Dim lstCol = Item.ListaColunas
                Dim objRecuperado As Recuperacao
                Do
                    If backWork.CancellationPending Then Return "Erro por cancelamento de processo!"
                    objRecuperado = CloudBase.GetBase(Of Recuperacao)("RecuperaTable", New With {.Tabela = Item.Nome, .Skip = ultID, InfoLoja.Codloja, InfoLoja.CodlojaMatriz, .Columns = lstCol}, True)
                    ' An empty page ends the loop for this table.
                    If objRecuperado.NumRows = 0 Then Exit Do
                    backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Inserindo registros baixados da " & Item.Nome})
                    Item.Insere(objRecuperado.Query, Item.Nome)
                    ultID = Item.UltimoIdRemoto
                    backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = String.Format("Ultima ID na {0}: {1} de {2}", Item.Nome, ultID, Item.NumRecuperacao)})
                Loop
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "", .Img = My.Resources.cloud, .Descricao = "Restaurado com Sucesso!"})
            Return "Restauração efetuada com sucesso!"
        Catch ex As Exception
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "Ocorreu falha!", .Descricao = ex.Message})
            Return "Erro ao Restaurar Dados. Detalhes:" & ex.Message
        End Try
    End Function
#End Region

#Region "Executando RESET NA NUVEM"
    'Deleta tudo na nuvem e subi o id local atribuido na nuvem...
    Private Function ResetNuvem()
        ' Asks the server to reset first, then fetches the table list and calls ResetLocal on each
        ' table. The server's reply is returned as the result. This local TabelasSinc shadows the
        ' module field, so the module's list is left unchanged.
        Try
            backWork.ReportProgress(50, New TypeProgress With {.Acao = "Reset", .Img = My.Resources.delete_cloud})
            ' Runs before any local table is touched, and its reply is shown and returned at the
            ' end.
            Dim MsgReset = CloudBase.GetBase(Of String)("Reset", InfoLoja, True)
            Dim TabelasSinc = CloudBase.GetBase(Of IList(Of BaseTable))("Tabelas", Nothing, True)
            Dim UmPorcento As Double = 100 / TabelasSinc.Count
            Dim CarregouBarra As Double = 0
            For Each Item In TabelasSinc
                If backWork.CancellationPending Then Throw New Exception("Erro por cancelamento de processo!")
                backWork.ReportProgress(CarregouBarra, New TypeProgress With {.Acao = "Reset... " & Item.Nome, .Img = My.Resources.upload_to_cloud})
                dbug = New TypeProgress
                ' Resets this table's local side, filling dbug for the debug report.
                Item.ResetLocal(dbug)
                If CloudBase.ShowDebug Then backWork.ReportProgress(-1, dbug)
                CarregouBarra += UmPorcento
            Next
            backWork.ReportProgress(100, New TypeProgress With {.Acao = "Reset", .Img = My.Resources.cloud, .Descricao = MsgReset})
            Return MsgReset
        Catch ex As Exception
            ' Failures, cancellation included, come back prefixed with "Erro" so the completion
            ' handler treats them as a failure.
            Return "Erro ao Resetar Nuvem. Detalhes:" & ex.Message
        End Try
    End Function
#End Region
#End Region

#End Region
End Module
