' Stand-in for the store's SQL Server: the TDS value formats, read from RPC parameters and written
' in result sets (COLMETADATA, ROW, DONE, ERROR).
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>An RPC parameter's value; Texto marks the string types, sent to PostgreSQL untyped.</summary>
Public Class ValorParam
    Public Valor As Object
    Public Texto As Boolean

    Private Shared ReadOnly Base As New Date(1900, 1, 1)

    Public Shared Function Ler(r As BinaryReader) As ValorParam
        Dim tipo = r.ReadByte()
        Dim p As New ValorParam
        Select Case tipo
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24
                r.ReadByte()
                Dim b = r.ReadBytes(r.ReadByte())
                p.Valor = If(b.Length = 0, DBNull.Value, Fixo(tipo, b))
            Case &H6A, &H6C
                r.ReadByte() : r.ReadByte()
                Dim escala = r.ReadByte()
                Dim n = r.ReadByte()
                If n = 0 Then
                    p.Valor = DBNull.Value
                Else
                    Dim sinal = r.ReadByte()
                    Dim mag = New BigInteger(r.ReadBytes(n - 1), isUnsigned:=True)
                    Dim d = CDec(mag) / CDec(BigInteger.Pow(10, escala))
                    p.Valor = If(sinal = 1, d, -d)
                End If
            Case &HE7, &HA7, &HAF, &HEF, &HA5, &HAD
                Dim maximo = r.ReadUInt16()
                Dim texto = tipo <> &HA5 AndAlso tipo <> &HAD
                If texto Then r.ReadBytes(5)
                Dim b = If(maximo = &HFFFF, LerPlp(r), LerCurto(r))
                p.Texto = texto
                If b Is Nothing Then
                    p.Valor = DBNull.Value
                ElseIf Not texto Then
                    p.Valor = b
                Else
                    ' Single-byte strings are decoded as Latin-1 whatever collation the parameter
                    ' carries, because the five collation bytes were skipped above.
                    p.Valor = If(tipo = &HE7 OrElse tipo = &HEF, Encoding.Unicode.GetString(b), Encoding.Latin1.GetString(b))
                End If
            Case &H2A, &H28
                Dim escala = If(tipo = &H2A, r.ReadByte(), 0)
                Dim b = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then
                    p.Valor = DBNull.Value
                Else
                    Dim dias = b(b.Length - 3) Or (CInt(b(b.Length - 2)) << 8) Or (CInt(b(b.Length - 1)) << 16)
                    Dim t As Long = 0
                    For i = b.Length - 4 To 0 Step -1 : t = t * 256 + b(i) : Next
                    p.Valor = New Date(1, 1, 1).AddDays(dias).AddTicks(t * CLng(10 ^ (7 - escala)))
                End If
            Case Else
                ' Parameter types not listed here, such as xml, time or datetimeoffset, are
                ' refused here, though SQL Server accepts them.
                Throw New NotSupportedException($"Tipo de parâmetro TDS não suportado: {tipo:X2}")
        End Select
        Return p
    End Function

    Private Shared Function Fixo(tipo As Byte, b As Byte()) As Object
        Select Case tipo
            Case &H26
                Select Case b.Length
                    Case 1 : Return CShort(b(0))
                    Case 2 : Return BitConverter.ToInt16(b, 0)
                    Case 4 : Return BitConverter.ToInt32(b, 0)
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H68 : Return b(0) <> 0
            Case &H6D : Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H6E
                Dim v = If(b.Length = 4, BitConverter.ToInt32(b, 0), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                Return CDec(v) / 10000D
            Case &H24 : Return New Guid(b)
            Case Else
                If b.Length = 4 Then Return Base.AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return Base.AddDays(BitConverter.ToInt32(b, 0)).AddTicks(CLng(BitConverter.ToUInt32(b, 4)) * 100000L / 3L)
        End Select
    End Function

    Private Shared Function LerCurto(r As BinaryReader) As Byte()
        Dim n = r.ReadUInt16()
        Return If(n = &HFFFF, Nothing, r.ReadBytes(n))
    End Function

    Private Shared Function LerPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim m As New MemoryStream
        Do
            Dim n = r.ReadUInt32()
            If n = 0 Then Return m.ToArray()
            m.Write(r.ReadBytes(CInt(n)))
        Loop
    End Function
End Class

''' <summary>Writes one reply's tokens: result sets, DONE per statement, errors.</summary>
Public Class Escritor
    Private ReadOnly w As BinaryWriter
    Public ReadOnly TokenDone As Byte

    Public Sub New(w As BinaryWriter, tokenDone As Byte)
        Me.w = w
        Me.TokenDone = tokenDone
    End Sub

    Public Sub Done(cmd As UShort, linhas As Long, contar As Boolean)
        w.Write(TokenDone) : w.Write(CUShort(If(contar, &H11, &H1))) : w.Write(cmd) : w.Write(linhas)
    End Sub

    Public Shared Sub Erro(w As BinaryWriter, msg As String)
        If msg.Length > 2000 Then msg = msg.Substring(0, 2000)
        w.Write(CByte(&HAA)) : w.Write(CUShort(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + 1 + 4))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(msg.Length)) : w.Write(Encoding.Unicode.GetBytes(msg))
        w.Write(CByte(0)) : w.Write(CByte(0)) : w.Write(1)
    End Sub

    Public Sub Erro(msg As String)
        Erro(w, msg)
        w.Write(TokenDone) : w.Write(CUShort(&H3)) : w.Write(CUShort(0)) : w.Write(0L)
    End Sub

    ''' <summary>COLMETADATA and one ROW per row. Types follow the .NET types Npgsql gave.</summary>
    Public Sub Resultado(nomes As IList(Of String), tipos As IList(Of Type), linhas As List(Of Object()))
        Dim n = nomes.Count
        Dim escalas(n - 1) As Integer
        Dim longo(n - 1) As Boolean
        For Each l In linhas
            For i = 0 To n - 1
                If TypeOf l(i) Is Decimal Then
                    ' Decimal columns get precision 38 and the largest scale seen in the rows,
                    ' capped at 10, rather than the column's declared precision and scale. Values
                    ' are rounded to that scale.
                    escalas(i) = Math.Min(Math.Max(escalas(i), (Decimal.GetBits(l(i))(3) >> 16) And &HFF), 10)
                ElseIf TypeOf l(i) Is String Then
                    longo(i) = longo(i) OrElse CStr(l(i)).Length > 4000
                End If
            Next
        Next
        w.Write(CByte(&H81)) : w.Write(CUShort(n))
        For i = 0 To n - 1
            w.Write(0) : w.Write(CUShort(1))
            Dim t = tipos(i)
            If t Is GetType(Int16) Then
                w.Write(New Byte() {&H26, 2})
            ElseIf t Is GetType(Int32) Then
                w.Write(New Byte() {&H26, 4})
            ElseIf t Is GetType(Int64) Then
                w.Write(New Byte() {&H26, 8})
            ElseIf t Is GetType(Boolean) Then
                w.Write(New Byte() {&H68, 1})
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) Then
                w.Write(New Byte() {&H6D, 8})
            ElseIf t Is GetType(Decimal) Then
                w.Write(New Byte() {&H6A, 17, 38, CByte(escalas(i))})
            ElseIf t Is GetType(Date) Then
                ' Timestamps go out as 8-byte datetime, so any fraction finer than datetime's
                ' 1/300-second steps is rounded away.
                w.Write(New Byte() {&H6F, 8})
            ElseIf t Is GetType(Byte()) Then
                w.Write(CByte(&HA5)) : w.Write(CUShort(&HFFFF))
            Else
                ' Any other .NET type, such as Guid or TimeSpan, is sent as nvarchar text (max
                ' once a value passes 4000 characters), not as its own SQL Server type.
                w.Write(CByte(&HE7)) : w.Write(CUShort(If(longo(i), &HFFFF, 8000))) : w.Write(Sessao.Colacao)
            End If
            w.Write(CByte(nomes(i).Length)) : w.Write(Encoding.Unicode.GetBytes(nomes(i)))
        Next
        For Each l In linhas
            w.Write(CByte(&HD1))
            For i = 0 To n - 1
                Valor(tipos(i), l(i), escalas(i), longo(i))
            Next
        Next
    End Sub

    Private Sub Valor(t As Type, v As Object, escala As Integer, longo As Boolean)
        Dim nulo = v Is Nothing OrElse IsDBNull(v)
        If t Is GetType(Int16) OrElse t Is GetType(Int32) OrElse t Is GetType(Int64) Then
            Dim tam As Byte = If(t Is GetType(Int16), 2, If(t Is GetType(Int32), 4, 8))
            If nulo Then w.Write(CByte(0)) : Return
            w.Write(tam)
            If tam = 2 Then w.Write(CShort(v)) Else If tam = 4 Then w.Write(CInt(v)) Else w.Write(CLng(v))
        ElseIf t Is GetType(Boolean) Then
            If nulo Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
        ElseIf t Is GetType(Double) OrElse t Is GetType(Single) Then
            If nulo Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(v))
        ElseIf t Is GetType(Decimal) Then
            If nulo Then w.Write(CByte(0)) : Return
            Dim d = Decimal.Round(CDec(v), escala)
            Dim mag = New BigInteger(Math.Abs(d) * CDec(BigInteger.Pow(10, escala)))
            Dim b(15) As Byte
            mag.TryWriteBytes(b, Nothing, isUnsigned:=True)
            w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1))) : w.Write(b)
        ElseIf t Is GetType(Date) Then
            If nulo Then w.Write(CByte(0)) : Return
            Dim d = CDate(v)
            Dim base As New Date(1900, 1, 1)
            w.Write(CByte(8)) : w.Write(CInt((d.Date - base).TotalDays)) : w.Write(CUInt(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0)))
        ElseIf t Is GetType(Byte()) Then
            Plp(If(nulo, Nothing, CType(v, Byte())))
        Else
            Dim b = If(nulo, Nothing, Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)))
            If longo Then
                Plp(b)
            ElseIf b Is Nothing Then
                w.Write(CUShort(&HFFFF))
            Else
                w.Write(CUShort(b.Length)) : w.Write(b)
            End If
        End If
    End Sub

    Private Sub Plp(b As Byte())
        If b Is Nothing Then w.Write(&HFFFFFFFFFFFFFFFFUL) : Return
        w.Write(CULng(b.Length))
        If b.Length > 0 Then w.Write(CUInt(b.Length)) : w.Write(b)
        w.Write(0UI)
    End Sub
End Class
