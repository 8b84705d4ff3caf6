Public Class FrmPrincipal

    Private Sub FrmPrincipal_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ImgAnimacao.Image = My.Resources.cloud
        start()
    End Sub

    ''' <summary>
    ''' Reads the store and asks the cloud, then runs one tick at once; the tick's routine starts
    ''' the timer again when it ends. A failure is shown with the alert picture.
    ''' </summary>
    Public Sub start()
        Try
            Rotina.Inicializa()
            Rotina.timeRotina_Tick(Me, EventArgs.Empty)
        Catch ex As Exception
            PictureGear.Hide()
            ImgAnimacao.Image = My.Resources.attention_cloud
            LblAcao.Text = ex.Message
            Dim IndE = DgvRelatorio.Rows.Add(Now.ToShortTimeString & " - " & ex.Message)
            DgvRelatorio.CurrentCell = DgvRelatorio.Rows.Item(IndE).Cells(0)
        End Try
    End Sub

    Private Sub BtnConfig_Click(sender As Object, e As EventArgs) Handles BtnConfig.Click
        FrmConfiguracao.Show()
        FrmConfiguracao.Activate()
    End Sub

End Class
