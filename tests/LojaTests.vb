''' <summary>
''' EllaroServer is true for the two listed CNPJs and false both for a near-identical number and for
''' an unrelated one.
''' </summary>
Public Class LojaTests

    <Fact>
    Public Sub EllaroServerSoParaOsSeteCnpjs()
        Assert.True(New Loja With {.Cnpj = "65897910000407"}.EllaroServer)
        Assert.True(New Loja With {.Cnpj = "65897910001489"}.EllaroServer)
        Assert.False(New Loja With {.Cnpj = "65897910009999"}.EllaroServer)
        Assert.False(New Loja With {.Cnpj = "12345678000195"}.EllaroServer)
    End Sub

End Class
