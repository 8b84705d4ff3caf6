Public Class FrmSenhaTests

    <Fact>
    Public Sub SenhaErradaERecusada()
        Rotina.InfoLoja.Cnpj = "12345678000195"
        Using f As New FrmSenha(FrmSenha.TipoSenha.SuperRestrita)
            f.Show()
            Assert.Equal("12.345.678/0001-95", f.TxCNPJ.Text)
            f.TxSenha.Text = "0000"
            f.BtnOk.PerformClick()
            Assert.False(f.IsValidSenha)
        End Using
    End Sub

End Class
