' Gathers the shared data-access helpers. GetConexao builds a SQL Server connection from the
' server name in a .UDL file beside the executable. GetBase posts JSON to the web API through
' WCliente and turns error responses into exceptions. ShowDebug decides how much error detail
' reaches the caller. The m-prefixed helpers turn raw or database values into decimals, dates or
' SQL literals.
Imports System.IO
Imports System.Net
Imports System.Data.SqlClient
Imports System.Text
Imports System.Windows.Forms

Public Module CloudBase

    Public ShowDebug As Boolean = False
    Public ModoRecovery As Boolean = False
    Private ReadOnly Property baseUrl As String
        Get
            ' The App.config key baseUrl wins; this address is the fallback.
            Return If(System.Configuration.ConfigurationManager.AppSettings("baseUrl"), "https://cloudweb.taltatix.com.br/api/")
        End Get
    End Property

    Public Function GetConexao() As SqlConnection

        If File.Exists(Path.GetDirectoryName(Application.ExecutablePath) & "\TALTATIX.UDL") = True Then
            Dim objReader As StreamReader
            objReader = New StreamReader(Path.GetDirectoryName(Application.ExecutablePath) & "\TALTATIX.UDL")
            Dim taltatixUdl As String = objReader.ReadToEnd()
            objReader.Close()
            ' InStr gives the 1-based start of "Data Source=", and adding its 12 characters points
            ' at the server name. If the key is missing, InStr returns 0, so reading starts at
            ' position 12.
            Dim inicioIpServer As Integer = InStr(taltatixUdl, "Data Source=", CompareMethod.Binary) + 12

            ' Takes everything after the key except the file's last character, then strips
            ' carriage returns.
            Dim NomeServer As String = Mid(taltatixUdl, inicioIpServer, Len(taltatixUdl) - inicioIpServer).Replace(vbCr, "")

            If NomeServer.Trim() = "" Then
                Throw New Exception("Nome do servidor ou IP não Informado")
            End If

            GetConexao = New SqlConnection("server=" & NomeServer & "; user id=sa; password=<password>; " & "database=" & "Taltatix2005" & "; Application Name=Cloud Service;")
        Else
            Throw New Exception("Arquivo taltatix.udl não encontrado.")
        End If
    End Function

    ''' <summary>
    ''' Posts the JSON of parametros, or parametros as given when serialize is False, to baseUrl
    ''' plus funcao. The response body is deserialized into T.
    ''' </summary>
    Public Function GetBase(Of T)(funcao As String, Optional parametros As Object = Nothing, Optional serialize As Boolean = True) As T
        Using web As New WCliente()
            Try
                web.Encoding = Encoding.UTF8
                web.Headers.Add("Content-Type", "application/json")
                web.Headers.Add("AppName", "Cloud Service")

                Dim url = baseUrl & funcao
                Dim p = ""
                If serialize Then
                    p = Newtonsoft.Json.JsonConvert.SerializeObject(parametros)
                Else
                    p = parametros
                End If

                Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of T)(web.UploadString(url, p))
            Catch ex As WebException
                Dim ErrorText = ""

                ' resp is Nothing when no HTTP response arrived, such as on a timeout, so every
                ' later use is null-conditional.
                Dim resp As HttpWebResponse = ex.Response
                Dim st As IO.Stream = resp?.GetResponseStream()

                If Not IsNothing(st) Then
                    Dim respSr As New StreamReader(st, Encoding.UTF8)
                    Dim result = Newtonsoft.Json.JsonConvert.DeserializeObject(respSr.ReadToEnd)

                    ' The error text is taken from a Message field, then a Mensagem field, else
                    ' the whole JSON.
                    If Not IsNothing(result("Message")) Then
                        ErrorText = result("Message").Value
                    ElseIf Not IsNothing(result("Mensagem")) Then
                        ErrorText = result("Mensagem").Value
                    Else
                        ErrorText = result.ToString()
                    End If

                    resp.Close()
                    respSr.Close()
                End If

                ' With ShowDebug on, any failure is rethrown, tagged with funcao when text was
                ' found.
                If ShowDebug Then
                    If ErrorText?.Length > 0 Then
                        Throw New Exception($"{ErrorText} | Na função: {funcao}")
                    Else
                        Throw ex
                    End If
                Else

                    ' Only 404 and 500 raise here. Any other failure falls through to Return
                    ' Nothing, the default of T.
                    If resp?.StatusCode = HttpStatusCode.NotFound Then
                        Throw New Exception("GetBase Detalhe: Não foi encontrada a função!")
                    ElseIf resp?.StatusCode = HttpStatusCode.InternalServerError Then
                        Throw New Exception($"GetBase Detalhe: {ErrorText}")
                    End If
                End If

                Return Nothing
            End Try
        End Using
    End Function

    Public Function mCdec(value As Object) As Decimal
        ' DBNull, blank or the text "NULL" gives 0; anything else is converted by late binding.
        Return If(IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value) OrElse value.ToString = "NULL", 0.0, value)
    End Function

    Public Function mCdate(value As Object) As Date
        ' The same empty cases map to the string "01/01/1900", which is converted to Date under
        ' the current culture.
        Return If(IsDBNull(value) OrElse String.IsNullOrWhiteSpace(value) OrElse value.ToString = "NULL", "01/01/1900", value)
    End Function

    ''' <summary>
    ''' Returns DBNull.Value for empty input, otherwise a SQL literal string. With aspas True,
    ''' O'Neil becomes 'O''Neil'.
    ''' </summary>
    Public Function mCtype(value As Object, Optional aspas As Boolean = True)
        If IsDBNull(value) OrElse String.IsNullOrEmpty(value) OrElse value.ToString = "NULL" Then
            mCtype = DBNull.Value
        Else
            ' Numeric types pass through mCdec first. The result is formatted in en-US, so the
            ' decimal separator is a dot.
            Dim converted As String = Convert.ToString(If("Decimal,Double,Int16,Int32,Int64".Contains(value.GetType.Name), mCdec(value.ToString.Replace(".", ",")), value), New Globalization.CultureInfo("en-US"))
            mCtype = If(aspas, "'" + converted.Replace("'", "''") + "'", converted)
        End If
    End Function

End Module

Public Class WCliente
    Inherits WebClient

    ''' <summary>
    ''' Milliseconds; 300000 gives five minutes.
    ''' </summary>
    Public TimeOut As Integer = 300000

    Protected Overrides Function GetWebRequest(ByVal address As System.Uri) As System.Net.WebRequest
        Dim result As System.Net.WebRequest = MyBase.GetWebRequest(address)
        result.Timeout = TimeOut
        ' The cast expects an HTTP or HTTPS address; it also applies the timeout to stream reads
        ' and writes, not only to the connection.
        CType(result, System.Net.HttpWebRequest).ReadWriteTimeout = TimeOut
        Return result
    End Function
End Class
