' Stand-in for the cloud API (see the README): HttpListener on 127.0.0.1:8088 under /api/, the data
' in memory for its run, record keys upper-case. Arguments: the folder of pending documents (one
' JSON document a file, read at each LancamentosNuvem), then the batch size (NRegistro).
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Sub Main(args As String())
        Dim nuvem As New Nuvem(If(args.Length > 0, args(0), "documentos"), If(args.Length > 1, CInt(args(1)), 20),
                               Path.Combine(AppContext.BaseDirectory, "tabelas.json"))
        Dim ouvinte As New HttpListener
        ouvinte.Prefixes.Add("http://127.0.0.1:8088/api/")
        ouvinte.Start()
        Console.WriteLine("Cloud stand-in on http://127.0.0.1:8088/api/")
        While True
            Dim ctx = ouvinte.GetContext()
            Dim status = 200, resposta As String
            Try
                Dim corpo = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                Dim funcao = ctx.Request.Url.AbsolutePath.Substring("/api/".Length)
                SyncLock nuvem
                    resposta = JsonConvert.SerializeObject(nuvem.Chamar(funcao, If(corpo = "", JValue.CreateNull(), JToken.Parse(corpo))))
                End SyncLock
            Catch ex As KeyNotFoundException
                status = 404 : resposta = JsonConvert.SerializeObject(New With {.Message = ex.Message})
            Catch ex As Exception
                status = 500 : resposta = JsonConvert.SerializeObject(New With {.Message = ex.Message})
            End Try
            Dim b = Encoding.UTF8.GetBytes(resposta)
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "application/json; charset=utf-8"
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        End While
    End Sub
End Module
