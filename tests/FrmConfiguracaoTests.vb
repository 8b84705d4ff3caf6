''' <summary>
''' Checks that a wrong password stops BtnZerar of the configuration window. A Windows Forms timer
''' polls the open forms every 200 ms. It answers the password window after recording the CNPJ shown
''' there, and it counts and closes each message box. The timer ticks only while messages are
''' pumped, so it acts during the dialogs opened inside PerformClick. The test expects one prompt
''' with the formatted CNPJ, one message, the window enabled again and Rotina.backWork idle. Finally
''' stops the timer and hides the window.
''' </summary>
Public Class FrmConfiguracaoTests

    <Fact>
    Public Sub SenhaErradaReabilitaAJanela()
        Rotina.InfoLoja = New Loja With {.Cnpj = "12345678000195", .Codloja = 1, .CodlojaMatriz = 9, .TemBanco = True}
        Dim config = CloudService.My.MyProject.Forms.FrmConfiguracao
        Dim senhas = 0, caixas = 0, cnpj = ""
        ' Answers the password window with a password no day can have (its digits run 0 to 5),
        ' then closes "Senha incorreta.".
        Dim responde As New Windows.Forms.Timer With {.Interval = 200}
        AddHandler responde.Tick, Sub()
                                      For Each f In Application.OpenForms.Cast(Of Form).ToList()
                                          Dim senha = TryCast(f, FrmSenha)
                                          If senha IsNot Nothing Then
                                              senhas += 1
                                              cnpj = senha.TxCNPJ.Text
                                              senha.TxSenha.Text = "9999"
                                              senha.BtnOk.PerformClick()
                                          ElseIf f.GetType().Name = "MessageBoxForm" Then
                                              caixas += 1
                                              f.Close()
                                          End If
                                      Next
                                  End Sub
        responde.Start()
        Try
            config.Show()
            config.BtnZerar.PerformClick()
        Finally
            responde.Stop()
            config.Hide()
        End Try
        Assert.Equal(1, senhas)
        Assert.Equal("12.345.678/0001-95", cnpj)
        Assert.Equal(1, caixas)
        Assert.True(config.Enabled)
        Assert.False(Rotina.backWork.IsBusy)
    End Sub

End Class
