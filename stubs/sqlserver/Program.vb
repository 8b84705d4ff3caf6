' Stand-in for the store's SQL Server (see the README): listens for TDS 7.4 on 127.0.0.1:1433,
' accepts any login and hands every statement to PostgreSQL through Npgsql, one PostgreSQL session
' per TDS connection. Arguments: the Npgsql connection string, then the port.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program
    Public ConexaoPg As String = "Host=/tmp;Port=5433;Username=postgres;Database=loja"

    Sub Main(args As String())
        If args.Length > 0 Then ConexaoPg = args(0)
        Dim porta = If(args.Length > 1, CInt(args(1)), 1433)
        Dim ouvinte As New TcpListener(IPAddress.Loopback, porta)
        ouvinte.Start()
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{porta}")
        While True
            Dim cliente = ouvinte.AcceptTcpClient()
            Dim s As New Sessao(cliente)
            Dim t As New Threading.Thread(AddressOf s.Atender) With {.IsBackground = True}
            t.Start()
        End While
    End Sub
End Module

''' <summary>One TDS connection: reads requests, answers with token streams.</summary>
Public Class Sessao
    Private ReadOnly cliente As TcpClient
    Private ReadOnly rede As NetworkStream
    Private tamanhoPacote As Integer = 4096
    Private ReadOnly resp As New MemoryStream
    Private ReadOnly w As BinaryWriter
    Private executor As Executor
    Private idTransacao As Long

    Public Sub New(c As TcpClient)
        cliente = c
        rede = c.GetStream()
        w = New BinaryWriter(resp, Encoding.Unicode)
    End Sub

    Public Sub Atender()
        Try
            Using cliente
                Dim status As Byte
                Do
                    Dim tipo As Integer = -1
                    Dim dados = LerMensagem(tipo, status)
                    If dados Is Nothing Then Exit Do
                    ' Either reset flag runs Reiniciar, which rolls back. SQL Server instead keeps
                    ' the open transaction when a request carries only the skip-transaction flag
                    ' (0x10).
                    If (status And &H18) <> 0 Then executor?.Reiniciar()
                    Select Case tipo
                        Case &H12 : PreLogin()
                        Case &H10 : Login(dados)
                        Case &H1 : Lote(dados)
                        Case &H3 : Rpc(dados)
                        Case &HE : Transacao(dados)
                        Case &H6 : Done(&HFD, &H20, 0, 0)
                    End Select
                    Enviar()
                Loop
            End Using
        Catch ex As IOException
        Catch ex As Exception
            Console.WriteLine(ex)
        Finally
            executor?.Dispose()
        End Try
    End Sub

    Private Function LerMensagem(ByRef tipo As Integer, ByRef status As Byte) As Byte()
        Dim dados As New MemoryStream
        Dim primeiro = True
        Do
            Dim cab = LerExato(8)
            If cab Is Nothing Then Return Nothing
            If primeiro Then tipo = cab(0) : status = cab(1) : primeiro = False
            Dim tamanho = cab(2) * 256 + cab(3)
            Dim corpo = LerExato(tamanho - 8)
            If corpo Is Nothing Then Return Nothing
            dados.Write(corpo, 0, corpo.Length)
            If (cab(1) And 1) = 1 Then Return dados.ToArray()
        Loop
    End Function

    Private Function LerExato(n As Integer) As Byte()
        Dim buf(n - 1) As Byte
        Dim lidos = 0
        While lidos < n
            Dim r = rede.Read(buf, lidos, n - lidos)
            If r <= 0 Then Return Nothing
            lidos += r
        End While
        Return buf
    End Function

    Private Sub Enviar()
        Dim dados = resp.ToArray()
        resp.SetLength(0)
        Dim maximo = tamanhoPacote - 8
        Dim pos = 0
        Dim id As Byte = 1
        Do
            Dim n = Math.Min(maximo, dados.Length - pos)
            Dim ultimo = pos + n >= dados.Length
            Dim cab As Byte() = {4, If(ultimo, 1, 0), CByte((n + 8) >> 8), CByte((n + 8) And &HFF), 0, 0, id, 0}
            rede.Write(cab, 0, 8)
            rede.Write(dados, pos, n)
            pos += n
            id = CByte((id + 1) Mod 256)
            If ultimo Then Exit Do
        Loop
    End Sub

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, terminator.
        Dim opcoes As Byte()() = {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim desl = opcoes.Length * 5 + 1
        For i = 0 To opcoes.Length - 1
            w.Write(CByte(i)) : EscreverBE(desl) : EscreverBE(opcoes(i).Length)
            desl += opcoes(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In opcoes : w.Write(o) : Next
    End Sub

    Private Sub EscreverBE(v As Integer)
        w.Write(CByte((v >> 8) And &HFF)) : w.Write(CByte(v And &HFF))
    End Sub

    Private Sub Login(dados As Byte())
        tamanhoPacote = BitConverter.ToInt32(dados, 8)
        If tamanhoPacote < 512 OrElse tamanhoPacote > 32767 Then tamanhoPacote = 4096
        Dim ibBanco = BitConverter.ToUInt16(dados, 68), cchBanco = BitConverter.ToUInt16(dados, 70)
        Dim banco = If(cchBanco > 0, Encoding.Unicode.GetString(dados, ibBanco, cchBanco * 2), "master")
        ' The database named at login is only echoed back in the ENVCHANGE, and every session
        ' works on the PostgreSQL database in ConexaoPg. SQL Server would instead switch to the
        ' named database or refuse the login.
        executor = New Executor()
        EnvChangeTexto(1, banco, "master")
        EnvChangeBytes(7, Colacao, Array.Empty(Of Byte)())
        EnvChangeTexto(4, tamanhoPacote.ToString(), "4096")
        Dim nome = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(1 + 4 + 1 + nome.Length * 2 + 4))
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        BVarchar(nome)
        w.Write(New Byte() {15, 0, 7, &HD0})
        Done(&HFD, 0, 0, 0)
    End Sub

    Public Shared ReadOnly Colacao As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Sub BVarchar(s As String)
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub EnvChangeTexto(tipo As Byte, novo As String, antigo As String)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + (novo.Length + antigo.Length) * 2))
        w.Write(tipo) : BVarchar(novo) : BVarchar(antigo)
    End Sub

    Private Sub EnvChangeBytes(tipo As Byte, novo As Byte(), antigo As Byte())
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + novo.Length + antigo.Length))
        w.Write(tipo) : w.Write(CByte(novo.Length)) : w.Write(novo) : w.Write(CByte(antigo.Length)) : w.Write(antigo)
    End Sub

    Public Sub Done(token As Byte, status As UShort, cmd As UShort, linhas As Long)
        w.Write(token) : w.Write(status) : w.Write(cmd) : w.Write(linhas)
    End Sub

    Private Shared Function PularCabecalhos(dados As Byte()) As Integer
        Return BitConverter.ToInt32(dados, 0)
    End Function

    Private Sub Lote(dados As Byte())
        Dim p = PularCabecalhos(dados)
        Dim sql = Encoding.Unicode.GetString(dados, p, dados.Length - p)
        executor.Executar(sql, New Dictionary(Of String, ValorParam)(StringComparer.OrdinalIgnoreCase), New Escritor(w, &HFD))
        Done(&HFD, 0, 0, 0)
    End Sub

    Private Sub Rpc(dados As Byte())
        Dim r As New BinaryReader(New MemoryStream(dados), Encoding.Unicode)
        r.BaseStream.Position = PularCabecalhos(dados)
        Dim tam = r.ReadUInt16()
        Dim nome As String
        If tam = &HFFFF Then
            ' Only procedure ID 10 is recognised here. Any other ID becomes "?" and is refused
            ' below, though SQL Server also runs its other system procedures by ID.
            nome = If(r.ReadUInt16() = 10, "sp_executesql", "?")
        Else
            nome = Encoding.Unicode.GetString(r.ReadBytes(tam * 2))
        End If
        r.ReadUInt16()
        Dim valores As New List(Of KeyValuePair(Of String, ValorParam))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim nomeParam = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte()
            valores.Add(New KeyValuePair(Of String, ValorParam)(nomeParam, ValorParam.Ler(r)))
        End While
        If nome.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) AndAlso valores.Count > 0 Then
            Dim params As New Dictionary(Of String, ValorParam)(StringComparer.OrdinalIgnoreCase)
            ' The first two values are the statement and its parameter declaration. The
            ' declaration is dropped, so each parameter's type comes from its TDS value, and
            ' output parameters are never sent back.
            For Each v In valores.Skip(2)
                params(v.Key) = v.Value
            Next
            executor.Executar(CStr(valores(0).Value.Valor), params, New Escritor(w, &HFF))
        ElseIf nome.Equals("sp_reset_connection", StringComparison.OrdinalIgnoreCase) Then
            executor.Reiniciar()
        Else
            Escritor.Erro(w, $"Procedimento não suportado: {nome}")
        End If
        ' The RETURNSTATUS token always carries 0.
        w.Write(CByte(&H79)) : w.Write(0)
        Done(&HFE, 0, 0, 0)
    End Sub

    Private Sub Transacao(dados As Byte())
        Dim p = PularCabecalhos(dados)
        Dim tipo = BitConverter.ToUInt16(dados, p)
        Select Case tipo
            Case 5
                executor.Comando("BEGIN")
                idTransacao += 1
                EnvChangeBytes(8, BitConverter.GetBytes(idTransacao), Array.Empty(Of Byte)())
            Case 7, 8
                Try
                    executor.Comando(If(tipo = 7, "COMMIT", "ROLLBACK"))
                Catch ex As Exception
                    Escritor.Erro(w, ex.Message)
                End Try
                EnvChangeBytes(If(tipo = 7, 9, 10), Array.Empty(Of Byte)(), BitConverter.GetBytes(idTransacao))
        End Select
        Done(&HFD, 0, 0, 0)
    End Sub
End Class
