<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmSenha
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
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

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Ele pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.TxCNPJ = New System.Windows.Forms.Label()
        Me.LblSenha = New System.Windows.Forms.Label()
        Me.TxSenha = New System.Windows.Forms.TextBox()
        Me.BtnOk = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TxCNPJ
        '
        Me.TxCNPJ.Location = New System.Drawing.Point(44, 76)
        Me.TxCNPJ.Name = "TxCNPJ"
        Me.TxCNPJ.Size = New System.Drawing.Size(179, 13)
        Me.TxCNPJ.TabIndex = 8
        Me.TxCNPJ.Text = "TxCNPJ"
        Me.TxCNPJ.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.TxCNPJ.Visible = False
        '
        'LblSenha
        '
        Me.LblSenha.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.LblSenha.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LblSenha.Location = New System.Drawing.Point(-7, 1)
        Me.LblSenha.Name = "LblSenha"
        Me.LblSenha.Size = New System.Drawing.Size(279, 41)
        Me.LblSenha.TabIndex = 7
        Me.LblSenha.Text = "Senha Super Restrita"
        Me.LblSenha.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TxSenha
        '
        Me.TxSenha.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxSenha.Location = New System.Drawing.Point(44, 48)
        Me.TxSenha.Name = "TxSenha"
        Me.TxSenha.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxSenha.Size = New System.Drawing.Size(179, 26)
        Me.TxSenha.TabIndex = 5
        '
        'BtnOk
        '
        Me.BtnOk.Location = New System.Drawing.Point(91, 100)
        Me.BtnOk.Name = "BtnOk"
        Me.BtnOk.Size = New System.Drawing.Size(85, 29)
        Me.BtnOk.TabIndex = 6
        Me.BtnOk.Text = "OK"
        Me.BtnOk.UseVisualStyleBackColor = True
        '
        'FrmSenha
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(266, 140)
        Me.Controls.Add(Me.TxCNPJ)
        Me.Controls.Add(Me.LblSenha)
        Me.Controls.Add(Me.TxSenha)
        Me.Controls.Add(Me.BtnOk)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmSenha"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Senha"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TxCNPJ As Label
    Friend WithEvents LblSenha As Label
    Friend WithEvents TxSenha As TextBox
    Friend WithEvents BtnOk As Button
End Class
