''' <summary>
''' Lets the user set the store's parent-store code and view store data, while the main form shows a
''' busy indicator. Loading fills the fields from InfoLoja, stops the background worker and timer,
''' and in recovery mode starts a restore routine. Save, reset and restore each disable the form,
''' attach a handler to FimDeRotina and start backWork with a routine type. That handler turns the
''' form back on when the routine ends. Closing clears the indicator and calls start on the main
''' form.
''' </summary>
Public Class FrmConfiguracao

    Private Sub FrmConfiguracao_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        FrmPrincipal.PictureGear.Hide()
        FrmPrincipal.LblAcao.Text = ""
        FrmPrincipal.start()
    End Sub

    Private Sub FrmConfiguracao_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        FrmPrincipal.ImgAnimacao.Image = My.Resources.cloud
        FrmPrincipal.PictureGear.Show()
        FrmPrincipal.LblAcao.Text = "Em configuração..."
        MtbCodlojaMatriz.Text = mCstr(InfoLoja.CodlojaMatriz)
        If InfoLoja.TemBanco Then
            MtbCodlojaMatriz.Enabled = False
            BtnSalvar.Text = "Atualizar Banco"
        Else
            MtbCodlojaMatriz.Enabled = True
        End If

        ' The CNPJ digits are read as a number and given dots, slash and dash, so "12345678000195"
        ' shows as "12.345.678/0001-95".
        TboxCnpj.Text = If(InfoLoja.Cnpj.Length = 0, "",
                            Convert.ToUInt64(InfoLoja.Cnpj).ToString("00\.000\.000\/0000\-00"))
        TboxCodloja.Text = InfoLoja.Codloja
        TboxRazaoSocial.Text = InfoLoja.RazaoSocial
        TboxNomeFantasia.Text = InfoLoja.NomeFantasia

        ' Cancels any running worker and keeps pumping UI messages until it stops, so no routine
        ' runs while the form is open.
        If backWork.IsBusy Then
            backWork.CancelAsync()
            While backWork.IsBusy
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            End While
        End If
        timeRotina.Stop()

        If CloudBase.ModoRecovery Then
            ChecaBgroundBusy()
            AddHandler FimDeRotina, Sub()
                                        HabilitaForm()
                                    End Sub
            backWork.RunWorkerAsync(TypeRotina.Restauracao)
        End If
    End Sub

    Private Sub ChecaBgroundBusy()
        If backWork.IsBusy Then
            backWork.CancelAsync()
            While backWork.IsBusy
                Application.DoEvents()
                Threading.Thread.Sleep(100)
            End While
        End If
        ' The form stays disabled until the FimDeRotina handler, or a refused password, turns it back on.
        Me.Enabled = False
    End Sub

    Private Sub SalvaConfig(resultado As Boolean)
        Me.Enabled = True
        ' If InfoLoja is Nothing, the condition is Nothing, which counts as False, so the code
        ' field stays editable.
        If InfoLoja?.TemBanco Then
            MtbCodlojaMatriz.Enabled = False
            BtnSalvar.Text = "Atualizar Banco"
        Else
            MtbCodlojaMatriz.Enabled = True
        End If

    End Sub

    Private Sub BtnSalvar_Click(sender As Object, e As EventArgs) Handles BtnSalvar.Click
        Dim codlojaMatriz As Long = mCint(MtbCodlojaMatriz.Text)
        ' Codes of zero or less are refused.
        If codlojaMatriz > 0 Then
            ChecaBgroundBusy()
            AddHandler FimDeRotina, AddressOf SalvaConfig
            InfoLoja.CodlojaMatriz = CInt(codlojaMatriz)
            backWork.RunWorkerAsync(TypeRotina.CriarBanco)
        Else
            MsgBox("Não é possível salvar configuração sem identificar o Codloja Matriz!")
        End If
    End Sub

    Private Sub HabilitaForm()
        Me.Enabled = True
    End Sub

    Private Sub Btn_Click(sender As Object, e As EventArgs) Handles BtnZerar.Click, BtnRestaurarBD.Click
        ChecaBgroundBusy()
        Dim f As New FrmSenha(FrmSenha.TipoSenha.SuperRestrita)
        ' The password is only asked for once a parent-store code is set; without one, the routine
        ' runs with no prompt.
        If InfoLoja.CodlojaMatriz > 0 Then
            f.ShowDialog()
            If Not f.IsValidSenha Then
                MsgBox("Senha incorreta.", MsgBoxStyle.Critical, "Cloud Service")
                ' ChecaBgroundBusy disabled the form, so it is re-enabled here.
                HabilitaForm()
                Exit Sub
            End If
        End If

        AddHandler FimDeRotina, Sub()
                                    HabilitaForm()
                                End Sub
        ' Each button's Tag holds its own routine type.
        backWork.RunWorkerAsync(DirectCast(sender, Button).Tag)
    End Sub

End Class
