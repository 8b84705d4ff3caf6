''' <summary>
''' Modal password prompt that checks the typed text against a code built from today's date and, in
''' the two super-restricted modes, from the store's CNPJ. The constructor fixes the mode and, for
''' the super modes, shows the formatted CNPJ and a matching label. The OK button, the Enter key and
''' the Closed event each copy the trimmed text into _Senha, so IsValidSenha gives a meaningful
''' answer only after the form has closed.
''' </summary>
Public Class FrmSenha

    Public Enum TipoSenha
        SuperRestrita
        SuperRestritaInvertida
        Restrita
    End Enum
    Private tipoValidacao As TipoSenha
    Private _Senha As String = ""
    Public Sub New(ByVal modoSenha As TipoSenha)

        ' Esta chamada é exigida pelo designer.
        InitializeComponent()

        ' Adicione qualquer inicialização após a chamada a InitializeComponent().
        tipoValidacao = modoSenha
        If modoSenha <> TipoSenha.Restrita Then
            TxCNPJ.Visible = True
            ' A 14-digit value such as 12345678000195 is shown as 12.345.678/0001-95; a
            ' non-numeric Cnpj makes Convert.ToUInt64 throw.
            TxCNPJ.Text = Convert.ToUInt64(Rotina.InfoLoja.Cnpj).ToString("00\.000\.000\/0000\-00")
            LblSenha.Text = "Senha Super Restrita" & vbCrLf & "Web"
            If modoSenha = TipoSenha.SuperRestritaInvertida Then
                LblSenha.Text &= " - Invertida"
            End If
        End If

    End Sub


    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click

        _Senha = TxSenha.Text.Trim
        Me.Close()

    End Sub

    Private Sub TxSenha_KeyDown(sender As Object, e As KeyEventArgs) Handles TxSenha.KeyDown

        If e.KeyCode = Keys.Enter Then
            _Senha = TxSenha.Text.Trim
            Me.Close()
        End If

    End Sub

    Private Sub FrmSenha_Closed(sender As Object, e As EventArgs) Handles MyBase.Closed
        ' Captures the text even when the form is closed some other way than OK or Enter, so the
        ' check always sees the last typed value.
        _Senha = TxSenha.Text.Trim
    End Sub


    Public ReadOnly Property IsValidSenha As Boolean
        Get
            Select Case tipoValidacao
                Case TipoSenha.Restrita
                    ' Day plus 35 and month plus 17 are joined as text, so day 5 of month 3
                    ' expects "4020".
                    Return String.Format("{0}{1}", Now.Day + 35, Now.Month + 17) = _Senha

                Case TipoSenha.SuperRestrita
                    Return CalculaSenhaSuperRestrita() = _Senha

                Case TipoSenha.SuperRestritaInvertida
                    Return CalculaSenhaSuperRestrita(True) = _Senha

                Case Else
                    Return False
            End Select
        End Get
    End Property

    Private Function CalculaSenhaSuperRestrita(Optional Invertida As Boolean = False) As String

        ' Only the first eight characters are used; each of the four parts sums four of these
        ' digits (Val gives 0 for a non-digit), two characters of the culture-dependent short date
        ' string and the weekday number 1 to 7 counted from Sunday.
        Dim cnpj = Mid(Rotina.InfoLoja.Cnpj, 1, 8)

        Dim soma As Integer
        Dim p1, p2, p3, p4 As String

        soma = CInt(Val(Mid(cnpj, 1, 1)) + Val(Mid(cnpj, 3, 1)) + Val(Mid(cnpj, 5, 1)) + Val(Mid(cnpj, 7, 1)) + Val(Mid(Now.ToShortDateString, 1, 2)) + Weekday(Now.Date, FirstDayOfWeek.Sunday))
        Do While True
            ' The loop moves the sum into 48..53 so that Chr gives a digit from "0" to "5"; for
            ' example, 30 steps up by 5 through 35, 40 and 45 to 50 and becomes "2".
            If soma >= 48 And soma <= 53 Then Exit Do
            If soma < 48 Then
                soma += 5
            ElseIf soma > 53 Then
                soma -= 3
            End If
        Loop
        p1 = Chr(soma)

        ' Characters 4 and 5 of the short date string are used here instead of 1 and 2, and the
        ' steps become +4 and -2.
        soma = CInt(Val(Mid(cnpj, 2, 1)) + Val(Mid(cnpj, 4, 1)) + Val(Mid(cnpj, 6, 1)) + Val(Mid(cnpj, 8, 1)) + Val(Mid(Now.ToShortDateString, 4, 2)) + Weekday(Now.Date, FirstDayOfWeek.Sunday))
        Do While True
            If soma >= 48 And soma <= 53 Then Exit Do
            If soma < 48 Then
                soma += 4
            ElseIf soma > 53 Then
                soma -= 2
            End If
        Loop
        p2 = Chr(soma)

        soma = CInt(Val(Mid(cnpj, 3, 1)) + Val(Mid(cnpj, 4, 1)) + Val(Mid(cnpj, 5, 1)) + Val(Mid(cnpj, 6, 1)) + Val(Mid(Now.ToShortDateString, 1, 2)) + Weekday(Now.Date, FirstDayOfWeek.Sunday))
        Do While True
            If soma >= 48 And soma <= 53 Then Exit Do
            If soma < 48 Then
                soma += 7
            ElseIf soma > 53 Then
                soma -= 5
            End If
        Loop
        p3 = Chr(soma)

        soma = CInt(Val(Mid(cnpj, 1, 1)) + Val(Mid(cnpj, 2, 1)) + Val(Mid(cnpj, 7, 1)) + Val(Mid(cnpj, 8, 1)) + Val(Mid(Now.ToShortDateString, 4, 2)) + Weekday(Now.Date, FirstDayOfWeek.Sunday))
        Do While True
            If soma >= 48 And soma <= 53 Then Exit Do
            If soma < 48 Then
                soma += 6
            ElseIf soma > 53 Then
                soma -= 4
            End If
        Loop
        p4 = Chr(soma)

        If Invertida Then
            ' The inverted mode returns the same four characters in reverse order.
            Return String.Format("{3}{2}{1}{0}", p1, p2, p3, p4)
        Else
            Return String.Format("{0}{1}{2}{3}", p1, p2, p3, p4)
        End If

    End Function
End Class
