<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmConfiguracao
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
        Me.LblCodLojaMatriz = New System.Windows.Forms.Label()
        Me.MtbCodlojaMatriz = New System.Windows.Forms.MaskedTextBox()
        Me.LblCnpj = New System.Windows.Forms.Label()
        Me.TboxCnpj = New System.Windows.Forms.TextBox()
        Me.TboxCodloja = New System.Windows.Forms.TextBox()
        Me.LblCodloja = New System.Windows.Forms.Label()
        Me.LblRazaoSocial = New System.Windows.Forms.Label()
        Me.TboxRazaoSocial = New System.Windows.Forms.TextBox()
        Me.TboxNomeFantasia = New System.Windows.Forms.TextBox()
        Me.LblNomeFantasia = New System.Windows.Forms.Label()
        Me.BtnSalvar = New System.Windows.Forms.Button()
        Me.BtnRestaurarBD = New System.Windows.Forms.Button()
        Me.BtnZerar = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LblCodLojaMatriz
        '
        Me.LblCodLojaMatriz.AutoSize = True
        Me.LblCodLojaMatriz.Location = New System.Drawing.Point(12, 9)
        Me.LblCodLojaMatriz.Name = "LblCodLojaMatriz"
        Me.LblCodLojaMatriz.Size = New System.Drawing.Size(77, 13)
        Me.LblCodLojaMatriz.TabIndex = 0
        Me.LblCodLojaMatriz.Text = "CodLoja Matriz"
        '
        'MtbCodlojaMatriz
        '
        Me.MtbCodlojaMatriz.Location = New System.Drawing.Point(15, 28)
        Me.MtbCodlojaMatriz.Mask = "0000"
        Me.MtbCodlojaMatriz.Name = "MtbCodlojaMatriz"
        Me.MtbCodlojaMatriz.Size = New System.Drawing.Size(74, 20)
        Me.MtbCodlojaMatriz.TabIndex = 1
        Me.MtbCodlojaMatriz.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.MtbCodlojaMatriz.ValidatingType = GetType(Integer)
        '
        'LblCnpj
        '
        Me.LblCnpj.AutoSize = True
        Me.LblCnpj.Location = New System.Drawing.Point(106, 9)
        Me.LblCnpj.Name = "LblCnpj"
        Me.LblCnpj.Size = New System.Drawing.Size(72, 13)
        Me.LblCnpj.TabIndex = 2
        Me.LblCnpj.Text = "CNPJ da Loja"
        '
        'TboxCnpj
        '
        Me.TboxCnpj.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TboxCnpj.Enabled = False
        Me.TboxCnpj.Location = New System.Drawing.Point(109, 28)
        Me.TboxCnpj.Name = "TboxCnpj"
        Me.TboxCnpj.Size = New System.Drawing.Size(135, 20)
        Me.TboxCnpj.TabIndex = 3
        Me.TboxCnpj.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'TboxCodloja
        '
        Me.TboxCodloja.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TboxCodloja.Enabled = False
        Me.TboxCodloja.Location = New System.Drawing.Point(263, 28)
        Me.TboxCodloja.Name = "TboxCodloja"
        Me.TboxCodloja.Size = New System.Drawing.Size(82, 20)
        Me.TboxCodloja.TabIndex = 5
        Me.TboxCodloja.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'LblCodloja
        '
        Me.LblCodloja.AutoSize = True
        Me.LblCodloja.Location = New System.Drawing.Point(260, 9)
        Me.LblCodloja.Name = "LblCodloja"
        Me.LblCodloja.Size = New System.Drawing.Size(46, 13)
        Me.LblCodloja.TabIndex = 4
        Me.LblCodloja.Text = "CodLoja"
        '
        'LblRazaoSocial
        '
        Me.LblRazaoSocial.AutoSize = True
        Me.LblRazaoSocial.Location = New System.Drawing.Point(12, 59)
        Me.LblRazaoSocial.Name = "LblRazaoSocial"
        Me.LblRazaoSocial.Size = New System.Drawing.Size(70, 13)
        Me.LblRazaoSocial.TabIndex = 6
        Me.LblRazaoSocial.Text = "Razão Social"
        '
        'TboxRazaoSocial
        '
        Me.TboxRazaoSocial.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TboxRazaoSocial.Enabled = False
        Me.TboxRazaoSocial.Location = New System.Drawing.Point(15, 78)
        Me.TboxRazaoSocial.Name = "TboxRazaoSocial"
        Me.TboxRazaoSocial.Size = New System.Drawing.Size(330, 20)
        Me.TboxRazaoSocial.TabIndex = 7
        '
        'TboxNomeFantasia
        '
        Me.TboxNomeFantasia.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.TboxNomeFantasia.Enabled = False
        Me.TboxNomeFantasia.Location = New System.Drawing.Point(15, 127)
        Me.TboxNomeFantasia.Name = "TboxNomeFantasia"
        Me.TboxNomeFantasia.Size = New System.Drawing.Size(330, 20)
        Me.TboxNomeFantasia.TabIndex = 9
        '
        'LblNomeFantasia
        '
        Me.LblNomeFantasia.AutoSize = True
        Me.LblNomeFantasia.Location = New System.Drawing.Point(12, 108)
        Me.LblNomeFantasia.Name = "LblNomeFantasia"
        Me.LblNomeFantasia.Size = New System.Drawing.Size(78, 13)
        Me.LblNomeFantasia.TabIndex = 8
        Me.LblNomeFantasia.Text = "Nome Fantasia"
        '
        'BtnSalvar
        '
        Me.BtnSalvar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnSalvar.Location = New System.Drawing.Point(8, 163)
        Me.BtnSalvar.Name = "BtnSalvar"
        Me.BtnSalvar.Size = New System.Drawing.Size(111, 38)
        Me.BtnSalvar.TabIndex = 10
        Me.BtnSalvar.Text = "Salvar"
        Me.BtnSalvar.UseVisualStyleBackColor = True
        '
        'BtnRestaurarBD
        '
        Me.BtnRestaurarBD.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnRestaurarBD.Location = New System.Drawing.Point(125, 163)
        Me.BtnRestaurarBD.Name = "BtnRestaurarBD"
        Me.BtnRestaurarBD.Size = New System.Drawing.Size(111, 38)
        Me.BtnRestaurarBD.TabIndex = 12
        Me.BtnRestaurarBD.Tag = Rotina.TypeRotina.Restauracao
        Me.BtnRestaurarBD.Text = "Retomar Dados Nuvem"
        Me.BtnRestaurarBD.UseVisualStyleBackColor = True
        '
        'BtnZerar
        '
        Me.BtnZerar.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnZerar.Location = New System.Drawing.Point(242, 163)
        Me.BtnZerar.Name = "BtnZerar"
        Me.BtnZerar.Size = New System.Drawing.Size(111, 38)
        Me.BtnZerar.TabIndex = 13
        Me.BtnZerar.Tag = Rotina.TypeRotina.Reset
        Me.BtnZerar.Text = "Zerar"
        Me.BtnZerar.UseVisualStyleBackColor = True
        '
        'FrmConfiguracao
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.WhiteSmoke
        Me.ClientSize = New System.Drawing.Size(360, 211)
        Me.Controls.Add(Me.BtnZerar)
        Me.Controls.Add(Me.BtnRestaurarBD)
        Me.Controls.Add(Me.BtnSalvar)
        Me.Controls.Add(Me.TboxNomeFantasia)
        Me.Controls.Add(Me.LblNomeFantasia)
        Me.Controls.Add(Me.TboxRazaoSocial)
        Me.Controls.Add(Me.LblRazaoSocial)
        Me.Controls.Add(Me.TboxCodloja)
        Me.Controls.Add(Me.LblCodloja)
        Me.Controls.Add(Me.TboxCnpj)
        Me.Controls.Add(Me.LblCnpj)
        Me.Controls.Add(Me.MtbCodlojaMatriz)
        Me.Controls.Add(Me.LblCodLojaMatriz)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmConfiguracao"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuração"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LblCodLojaMatriz As Label
    Friend WithEvents MtbCodlojaMatriz As MaskedTextBox
    Friend WithEvents LblCnpj As Label
    Friend WithEvents TboxCnpj As TextBox
    Friend WithEvents TboxCodloja As TextBox
    Friend WithEvents LblCodloja As Label
    Friend WithEvents LblRazaoSocial As Label
    Friend WithEvents TboxRazaoSocial As TextBox
    Friend WithEvents TboxNomeFantasia As TextBox
    Friend WithEvents LblNomeFantasia As Label
    Friend WithEvents BtnSalvar As Button
    Friend WithEvents BtnRestaurarBD As Button
    Friend WithEvents BtnZerar As Button
End Class
