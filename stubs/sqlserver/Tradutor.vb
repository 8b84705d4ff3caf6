' Stand-in for the store's SQL Server: splits T-SQL into statements (no semicolons needed, IF ...
' BEGIN ... END ELSE BEGIN ... END) and rewrites only the forms the program's SQL uses into
' PostgreSQL.
Imports System.Text

Public Enum TipoToken
    Palavra
    Texto
    Numero
    Param
    Simbolo
End Enum

Public Class Token
    Public Tipo As TipoToken
    Public Texto As String

    Public Sub New(tipo As TipoToken, texto As String)
        Me.Tipo = tipo
        Me.Texto = texto
    End Sub

    Public Function Eh(ParamArray palavras As String()) As Boolean
        Return (Tipo = TipoToken.Palavra OrElse Tipo = TipoToken.Simbolo) AndAlso palavras.Any(Function(p) String.Equals(p, Texto, StringComparison.OrdinalIgnoreCase))
    End Function
End Class

''' <summary>A statement, or an IF with its two branches.</summary>
Public Class Instrucao
    Public Tokens As List(Of Token)
    Public Condicao As List(Of Token)
    Public Entao As New List(Of Instrucao)
    Public Senao As New List(Of Instrucao)
End Class

''' <summary>PostgreSQL text, its parameters in $n order, the TDS statement kind.</summary>
Public Class Traducao
    Public Sql As String
    Public Params As New List(Of String)
    Public Cmd As UShort
    Public Silencioso As Boolean
End Class

Public Module Tradutor
    Private ReadOnly Inicios As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "SET", "IF", "BEGIN", "EXEC", "EXECUTE", "DISABLE", "ENABLE", "DECLARE"}

    Public Function Tokens(sql As String) As List(Of Token)
        Dim l As New List(Of Token)
        Dim i = 0
        While i < sql.Length
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then
                i += 1
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf : i += 1 : End While
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "'"c) Then
                If c <> "'"c Then i += 1
                Dim j = i + 1
                While j < sql.Length
                    If sql(j) = "'"c Then
                        If j + 1 < sql.Length AndAlso sql(j + 1) = "'"c Then j += 2 : Continue While
                        Exit While
                    End If
                    j += 1
                End While
                l.Add(New Token(TipoToken.Texto, sql.Substring(i, Math.Min(j, sql.Length - 1) - i + 1)))
                i = j + 1
            ElseIf c = "["c Then
                Dim j = sql.IndexOf("]"c, i)
                ' A bracketed name ends at the first ], so a name written with a doubled ]]
                ' inside, as SQL Server allows, is cut short in this stub.
                l.Add(New Token(TipoToken.Palavra, sql.Substring(i + 1, j - i - 1)))
                i = j + 1
            ElseIf c = "@"c OrElse Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                Dim j = i + 1
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse "_$#@".Contains(sql(j))) : j += 1 : End While
                l.Add(New Token(If(c = "@"c, TipoToken.Param, TipoToken.Palavra), sql.Substring(i, j - i)))
                i = j
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < sql.Length AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim j = i + 1
                While j < sql.Length AndAlso (Char.IsLetterOrDigit(sql(j)) OrElse sql(j) = "."c) : j += 1 : End While
                l.Add(New Token(TipoToken.Numero, sql.Substring(i, j - i)))
                i = j
            Else
                Dim duplo = If(i + 1 < sql.Length, sql.Substring(i, 2), "")
                If {"<>", "<=", ">=", "!=", "||"}.Contains(duplo) Then
                    l.Add(New Token(TipoToken.Simbolo, duplo)) : i += 2
                Else
                    l.Add(New Token(TipoToken.Simbolo, c.ToString())) : i += 1
                End If
            End If
        End While
        Return l
    End Function

    Public Function Juntar(l As IEnumerable(Of Token)) As String
        Dim sb As New StringBuilder
        Dim anterior As Token = Nothing
        For Each t In l
            If anterior IsNot Nothing AndAlso Not anterior.Eh(".") AndAlso Not t.Eh(".") Then sb.Append(" "c)
            sb.Append(t.Texto)
            anterior = t
        Next
        Return sb.ToString()
    End Function

#Region "Statements"
    Public Function Analisar(sql As String) As List(Of Instrucao)
        Dim l = Tokens(sql)
        Dim pos = 0
        Return Lista(l, pos, False)
    End Function

    Private Function Lista(l As List(Of Token), ByRef pos As Integer, ateEnd As Boolean) As List(Of Instrucao)
        Dim r As New List(Of Instrucao)
        While pos < l.Count
            Dim t = l(pos)
            If t.Eh(";") Then
                pos += 1
            ElseIf t.Eh("END") Then
                If ateEnd Then Return r
                pos += 1
            Else
                r.AddRange(Bloco(l, pos))
            End If
        End While
        Return r
    End Function

    ''' <summary>BEGIN ... END, an IF, or one statement.</summary>
    Private Function Bloco(l As List(Of Token), ByRef pos As Integer) As List(Of Instrucao)
        Dim t = l(pos)
        If t.Eh("BEGIN") AndAlso Not (pos + 1 < l.Count AndAlso l(pos + 1).Eh("TRAN", "TRANSACTION")) Then
            pos += 1
            Dim dentro = Lista(l, pos, True)
            pos += 1
            Return dentro
        End If
        If t.Eh("IF") Then
            Dim i As New Instrucao With {.Condicao = New List(Of Token)}
            pos += 1
            Dim prof = 0
            While pos < l.Count AndAlso Not (prof = 0 AndAlso (l(pos).Eh("BEGIN") OrElse (l(pos).Eh(Inicios) AndAlso Not l(pos).Eh("SELECT"))))
                If l(pos).Eh("(") Then prof += 1
                If l(pos).Eh(")") Then prof -= 1
                i.Condicao.Add(l(pos))
                pos += 1
            End While
            i.Entao = Bloco(l, pos)
            While pos < l.Count AndAlso l(pos).Eh(";") : pos += 1 : End While
            If pos < l.Count AndAlso l(pos).Eh("ELSE") Then
                pos += 1
                i.Senao = Bloco(l, pos)
            End If
            Return New List(Of Instrucao) From {i}
        End If
        Return New List(Of Instrucao) From {Simples(l, pos)}
    End Function

    Private Function Simples(l As List(Of Token), ByRef pos As Integer) As Instrucao
        Dim cabeca = l(pos).Texto.ToUpperInvariant()
        Dim toks As New List(Of Token) From {l(pos)}
        pos += 1
        Dim prof = 0, casos = 0
        Dim viuSelect = False, viuSet = False
        While pos < l.Count
            Dim t = l(pos)
            If t.Eh("(") Then prof += 1
            If t.Eh(")") Then prof -= 1
            If prof = 0 Then
                If t.Eh(";") Then pos += 1 : Exit While
                If t.Eh("CASE") Then casos += 1
                If t.Eh("END") Then
                    If casos = 0 Then Exit While
                    casos -= 1
                End If
                If t.Eh("ELSE") AndAlso casos = 0 Then Exit While
                If t.Eh("VALUES") Then viuSelect = True
                If t.Eh(Inicios) Then
                    If t.Eh("SELECT") AndAlso cabeca = "INSERT" AndAlso Not viuSelect Then
                        viuSelect = True
                    ElseIf t.Eh("SET") AndAlso cabeca = "UPDATE" AndAlso Not viuSet Then
                        viuSet = True
                    Else
                        Exit While
                    End If
                End If
            End If
            toks.Add(t)
            pos += 1
        End While
        Return New Instrucao With {.Tokens = toks}
    End Function
#End Region

#Region "Rewrites"
    Public Function Traduzir(entrada As List(Of Token)) As Traducao
        Dim l As New List(Of Token)(entrada)
        Dim r As New Traducao
        Dim cabeca = l(0).Texto.ToUpperInvariant()
        r.Cmd = CUShort(Select1(cabeca))

        ' Any SET other than DATEFORMAT and IDENTITY_INSERT ... OFF, for example SET NOCOUNT ON or
        ' IDENTITY_INSERT ON, returns with Sql left as Nothing in this stub, whereas SQL Server
        ' applies the option.
        If cabeca = "SET" Then
            If l.Count >= 3 AndAlso l(1).Eh("DATEFORMAT") Then
                r.Sql = $"SET DateStyle TO 'ISO, {l(2).Texto.ToUpperInvariant()}'"
            ElseIf l.Count >= 4 AndAlso l(1).Eh("IDENTITY_INSERT") AndAlso l(l.Count - 1).Eh("OFF") Then
                ' Explicit ids were written: the identity goes on after the highest one.
                r.Sql = $"SELECT reseed_identity('{Juntar(l.Skip(2).Take(l.Count - 3)).ToLowerInvariant()}')"
                r.Silencioso = True
            End If
            Return r
        End If
        If cabeca = "DISABLE" OrElse cabeca = "ENABLE" Then
            r.Sql = $"ALTER TABLE {Juntar(l.Skip(4))} {cabeca} TRIGGER USER"
            Return r
        End If
        If (cabeca = "EXEC" OrElse cabeca = "EXECUTE") AndAlso l.Count > 1 AndAlso l(1).Eh("Identificacao") Then
            r.Sql = Identificacao.Consulta()
            Return r
        End If

        RemoverNolock(l)
        Top(l)
        Funcoes(l)
        Dim i = 0
        While i < l.Count
            Dim t = l(i)
            If t.Eh("+") AndAlso ((i > 0 AndAlso l(i - 1).Tipo = TipoToken.Texto) OrElse (i + 1 < l.Count AndAlso l(i + 1).Tipo = TipoToken.Texto)) Then
                l(i) = New Token(TipoToken.Simbolo, "||")
            ElseIf t.Eh("LIKE") AndAlso i + 1 < l.Count AndAlso l(i + 1).Tipo = TipoToken.Texto AndAlso l(i + 1).Texto.Contains("["c) Then
                l(i) = New Token(TipoToken.Palavra, "SIMILAR TO")
            ElseIf t.Eh("INFORMATION_SCHEMA") AndAlso i + 2 < l.Count AndAlso l(i + 2).Eh("COLUMNS") Then
                l(i) = New Token(TipoToken.Palavra, "sqlserver_columns")
                l.RemoveRange(i + 1, 2)
            ElseIf t.Tipo = TipoToken.Numero AndAlso t.Texto.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
                l(i) = New Token(TipoToken.Texto, $"'\x{t.Texto.Substring(2)}'::bytea")
            End If
            i += 1
        End While
        If cabeca = "UPDATE" Then UpdateFrom(l)
        For j = 0 To l.Count - 1
            Dim nome = l(j).Texto
            If l(j).Tipo = TipoToken.Param AndAlso Not nome.StartsWith("@@") Then
                Dim k = r.Params.FindIndex(Function(p) p.Equals(nome, StringComparison.OrdinalIgnoreCase))
                If k < 0 Then r.Params.Add(nome) : k = r.Params.Count - 1
                l(j) = New Token(TipoToken.Param, "$" & (k + 1))
            End If
        Next
        r.Sql = Juntar(l)
        Return r
    End Function

    Private Function Select1(cabeca As String) As Integer
        Select Case cabeca
            Case "SELECT" : Return &HC1
            Case "INSERT" : Return &HC3
            Case "DELETE" : Return &HC4
            Case "UPDATE" : Return &HC5
            Case Else : Return 0
        End Select
    End Function

    Private Sub RemoverNolock(l As List(Of Token))
        For i = l.Count - 1 To 0 Step -1
            If i < l.Count AndAlso l(i).Eh("NOLOCK") Then
                If i > 0 AndAlso i + 1 < l.Count AndAlso l(i - 1).Eh("(") AndAlso l(i + 1).Eh(")") Then
                    l.RemoveRange(i - 1, 3)
                Else
                    l.RemoveAt(i)
                End If
            End If
        Next
    End Sub

    ''' <summary>SELECT TOP n ... becomes SELECT ... LIMIT n, at the end of that SELECT's scope.</summary>
    Private Sub Top(l As List(Of Token))
        Dim i = 0
        While i < l.Count - 2
            ' Only TOP followed by a bare value is moved to LIMIT; the TOP (n) and TOP n PERCENT
            ' forms that SQL Server accepts are not handled in this stub.
            If l(i).Eh("SELECT") AndAlso l(i + 1).Eh("TOP") Then
                Dim n = l(i + 2)
                l.RemoveRange(i + 1, 2)
                Dim prof = 0, j = i + 1
                While j < l.Count
                    If l(j).Eh("(") Then prof += 1
                    If l(j).Eh(")") Then
                        If prof = 0 Then Exit While
                        prof -= 1
                    End If
                    j += 1
                End While
                l.InsertRange(j, {New Token(TipoToken.Palavra, "LIMIT"), n})
            End If
            i += 1
        End While
    End Sub

    ''' <summary>Index of the ')' that closes the '(' at abre, and the top-level commas between.</summary>
    Private Function Argumentos(l As List(Of Token), abre As Integer, ByRef fecha As Integer) As List(Of List(Of Token))
        Dim args As New List(Of List(Of Token)) From {New List(Of Token)}
        Dim prof = 0
        For j = abre + 1 To l.Count - 1
            If l(j).Eh("(") Then prof += 1
            If l(j).Eh(")") Then
                If prof = 0 Then fecha = j : Return args
                prof -= 1
            End If
            If prof = 0 AndAlso l(j).Eh(",") Then args.Add(New List(Of Token)) Else args.Last.Add(l(j))
        Next
        fecha = l.Count - 1
        Return args
    End Function

    Private Sub Funcoes(l As List(Of Token))
        For i = l.Count - 2 To 0 Step -1
            If l(i).Tipo <> TipoToken.Palavra OrElse Not l(i + 1).Eh("(") Then Continue For
            Dim nome = l(i).Texto.ToUpperInvariant()
            Select Case nome
                Case "ISNULL" : l(i) = New Token(TipoToken.Palavra, "COALESCE")
                Case "SCOPE_IDENTITY" : l(i) = New Token(TipoToken.Palavra, "lastval")
                Case "MONTH", "YEAR"
                    l(i) = New Token(TipoToken.Palavra, "date_part")
                    l.InsertRange(i + 2, {New Token(TipoToken.Texto, $"'{nome.ToLowerInvariant()}'"), New Token(TipoToken.Simbolo, ",")})
                Case "CHARINDEX", "CONVERT"
                    Dim fecha = 0
                    Dim args = Argumentos(l, i + 1, fecha)
                    Dim novo As New List(Of Token)
                    If nome = "CHARINDEX" Then
                        novo.Add(New Token(TipoToken.Palavra, "strpos")) : novo.Add(l(i + 1))
                        novo.AddRange(args(1)) : novo.Add(New Token(TipoToken.Simbolo, ",")) : novo.AddRange(args(0))
                    ElseIf args.Count > 2 AndAlso args(2).Count = 1 AndAlso args(2)(0).Texto = "103" Then
                        novo.Add(New Token(TipoToken.Palavra, "to_char")) : novo.Add(l(i + 1))
                        novo.AddRange(args(1)) : novo.Add(New Token(TipoToken.Simbolo, ",")) : novo.Add(New Token(TipoToken.Texto, "'DD/MM/YYYY'"))
                    Else
                        novo.Add(New Token(TipoToken.Palavra, "CAST")) : novo.Add(l(i + 1))
                        novo.AddRange(args(1)) : novo.Add(New Token(TipoToken.Palavra, "AS")) : novo.AddRange(args(0))
                    End If
                    novo.Add(New Token(TipoToken.Simbolo, ")"))
                    l.RemoveRange(i, fecha - i + 1)
                    l.InsertRange(i, novo)
            End Select
        Next
    End Sub

    Private Function IndiceTopo(l As List(Of Token), palavra As String, desde As Integer) As Integer
        Dim prof = 0
        For j = desde To l.Count - 1
            If l(j).Eh("(") Then prof += 1
            If l(j).Eh(")") Then prof -= 1
            If prof = 0 AndAlso l(j).Eh(palavra) Then Return j
        Next
        Return -1
    End Function

    ''' <summary>
    ''' UPDATE alias SET ... FROM t AS alias [JOIN u ON c | , u] WHERE w becomes
    ''' UPDATE t AS alias SET ... [FROM u] WHERE c AND (w), with the SET targets unqualified.
    ''' </summary>
    Private Sub UpdateFrom(l As List(Of Token))
        Dim iSet = IndiceTopo(l, "SET", 1)
        Dim iFrom = IndiceTopo(l, "FROM", Math.Max(iSet, 0))
        If iSet <> 2 OrElse iFrom < 0 Then Return
        Dim iWhere = IndiceTopo(l, "WHERE", iFrom)
        If iWhere < 0 Then iWhere = l.Count
        Dim aliasAlvo = l(1)
        Dim de = l.GetRange(iFrom + 1, iWhere - iFrom - 1)
        Dim comAs = de.Count > 2 AndAlso de(1).Eh("AS")
        Dim posAlias = If(comAs, 2, 1)
        If de.Count <= posAlias OrElse Not de(posAlias).Eh(aliasAlvo.Texto) Then Return
        Dim alvo = de.GetRange(0, posAlias + 1)
        Dim resto = de.Skip(posAlias + 1).ToList()
        Dim condicao As New List(Of Token)
        If resto.Count > 0 AndAlso resto(0).Eh(",") Then
            resto.RemoveAt(0)
        ElseIf resto.Count > 0 Then
            If resto(0).Eh("INNER") Then resto.RemoveAt(0)
            resto.RemoveAt(0)
            Dim iOn = IndiceTopo(resto, "ON", 0)
            condicao = resto.Skip(iOn + 1).ToList()
            resto = resto.Take(iOn).ToList()
        End If
        Dim sets = l.GetRange(iSet + 1, iFrom - iSet - 1)
        Dim novo As New List(Of Token) From {l(0)}
        novo.AddRange(alvo)
        novo.Add(l(iSet))
        Dim prof = 0
        For j = 0 To sets.Count - 1
            Dim inicio = j = 0 OrElse (prof = 0 AndAlso sets(j - 1).Eh(","))
            If sets(j).Eh("(") Then prof += 1
            If sets(j).Eh(")") Then prof -= 1
            If inicio AndAlso j + 2 < sets.Count AndAlso sets(j).Eh(aliasAlvo.Texto) AndAlso sets(j + 1).Eh(".") Then
                j += 1
                Continue For
            End If
            novo.Add(sets(j))
        Next
        If resto.Count > 0 Then novo.Add(New Token(TipoToken.Palavra, "FROM")) : novo.AddRange(resto)
        Dim onde = l.Skip(iWhere + 1).ToList()
        If condicao.Count > 0 OrElse onde.Count > 0 Then novo.Add(New Token(TipoToken.Palavra, "WHERE"))
        novo.AddRange(condicao)
        If condicao.Count > 0 AndAlso onde.Count > 0 Then novo.Add(New Token(TipoToken.Palavra, "AND"))
        If onde.Count > 0 Then
            novo.Add(New Token(TipoToken.Simbolo, "(")) : novo.AddRange(onde) : novo.Add(New Token(TipoToken.Simbolo, ")"))
        End If
        l.Clear()
        l.AddRange(novo)
    End Sub
#End Region
End Module
