<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmPrincipal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ImgAnimacao = New System.Windows.Forms.PictureBox()
        Me.PictureGear = New System.Windows.Forms.PictureBox()
        Me.LblAcao = New System.Windows.Forms.Label()
        Me.PbAndamento = New System.Windows.Forms.ProgressBar()
        Me.DgvRelatorio = New System.Windows.Forms.DataGridView()
        Me.ColRelatorio = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.BtnConfig = New System.Windows.Forms.Button()
        CType(Me.ImgAnimacao, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureGear, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DgvRelatorio, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'ImgAnimacao
        '
        Me.ImgAnimacao.Location = New System.Drawing.Point(12, 12)
        Me.ImgAnimacao.Name = "ImgAnimacao"
        Me.ImgAnimacao.Size = New System.Drawing.Size(64, 64)
        Me.ImgAnimacao.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ImgAnimacao.TabIndex = 0
        Me.ImgAnimacao.TabStop = False
        '
        'PictureGear
        '
        Me.PictureGear.Location = New System.Drawing.Point(52, 52)
        Me.PictureGear.Name = "PictureGear"
        Me.PictureGear.Size = New System.Drawing.Size(24, 24)
        Me.PictureGear.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureGear.TabIndex = 1
        Me.PictureGear.TabStop = False
        Me.PictureGear.Visible = False
        '
        'LblAcao
        '
        Me.LblAcao.Location = New System.Drawing.Point(88, 12)
        Me.LblAcao.Name = "LblAcao"
        Me.LblAcao.Size = New System.Drawing.Size(320, 36)
        Me.LblAcao.TabIndex = 2
        '
        'PbAndamento
        '
        Me.PbAndamento.Location = New System.Drawing.Point(88, 53)
        Me.PbAndamento.Maximum = 100
        Me.PbAndamento.Minimum = 0
        Me.PbAndamento.Name = "PbAndamento"
        Me.PbAndamento.Size = New System.Drawing.Size(320, 23)
        Me.PbAndamento.TabIndex = 3
        '
        'DgvRelatorio
        '
        Me.DgvRelatorio.AllowUserToAddRows = False
        Me.DgvRelatorio.AllowUserToDeleteRows = False
        Me.DgvRelatorio.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
        Me.DgvRelatorio.BackgroundColor = System.Drawing.Color.WhiteSmoke
        Me.DgvRelatorio.ColumnHeadersVisible = False
        Me.DgvRelatorio.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.ColRelatorio})
        Me.DgvRelatorio.Location = New System.Drawing.Point(12, 88)
        Me.DgvRelatorio.Name = "DgvRelatorio"
        Me.DgvRelatorio.ReadOnly = True
        Me.DgvRelatorio.RowHeadersVisible = False
        Me.DgvRelatorio.Size = New System.Drawing.Size(396, 180)
        Me.DgvRelatorio.TabIndex = 4
        '
        'ColRelatorio
        '
        Me.ColRelatorio.HeaderText = "Relatório"
        Me.ColRelatorio.Name = "ColRelatorio"
        Me.ColRelatorio.ReadOnly = True
        '
        'BtnConfig
        '
        Me.BtnConfig.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnConfig.Location = New System.Drawing.Point(297, 278)
        Me.BtnConfig.Name = "BtnConfig"
        Me.BtnConfig.Size = New System.Drawing.Size(111, 30)
        Me.BtnConfig.TabIndex = 5
        Me.BtnConfig.Text = "Configuração"
        Me.BtnConfig.UseVisualStyleBackColor = True
        '
        'FrmPrincipal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(420, 318)
        Me.Controls.Add(Me.BtnConfig)
        Me.Controls.Add(Me.DgvRelatorio)
        Me.Controls.Add(Me.PbAndamento)
        Me.Controls.Add(Me.LblAcao)
        Me.Controls.Add(Me.PictureGear)
        Me.Controls.Add(Me.ImgAnimacao)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "FrmPrincipal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Cloud Service"
        CType(Me.ImgAnimacao, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureGear, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DgvRelatorio, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImgAnimacao As PictureBox
    Friend WithEvents PictureGear As PictureBox
    Friend WithEvents LblAcao As Label
    Friend WithEvents PbAndamento As ProgressBar
    Friend WithEvents DgvRelatorio As DataGridView
    Friend WithEvents ColRelatorio As DataGridViewTextBoxColumn
    Friend WithEvents BtnConfig As Button
End Class
