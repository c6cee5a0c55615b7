' Sends the desktop app's data to a sync API over HTTP. A call without a payload is a GET to
' /api/sync/ping, and a call with a JSON payload is a POST to /api/sync/push. Both public calls
' normalize the URL first and then share one send routine. When a localhost API can't be reached,
' that routine launches a bundled API executable, waits and tries once more.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

Public Class SyncClient
    ''' <summary>
    ''' Shared by every call so connections are reused. A request that runs past 60 seconds fails
    ''' with a cancellation, not an HttpRequestException, so it is not retried.
    ''' </summary>
    Private Shared ReadOnly Http As HttpClient = New HttpClient With {.Timeout = TimeSpan.FromSeconds(60)}

    Private Shared Function NormalizeBaseUrl(apiUrl As String) As String
        Dim baseUrl = If(apiUrl, "").Trim().TrimEnd("/"c)
        If String.IsNullOrWhiteSpace(baseUrl) Then
            Throw New InvalidOperationException("Informe a URL da API on-line.")
        End If
        ' Rejects a database address given in place of the API, recognized by a ".mysql." fragment
        ' or a trailing ":3306", e.g. "host:3306".
        If baseUrl.IndexOf(".mysql.", StringComparison.OrdinalIgnoreCase) >= 0 OrElse baseUrl.EndsWith(":3306", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Informe a URL da API de sincronizacao, por exemplo http://localhost:5088. O endereco do MySQL ja fica configurado dentro da API.")
        End If
        If Not baseUrl.StartsWith("http://", StringComparison.OrdinalIgnoreCase) AndAlso
           Not baseUrl.StartsWith("https://", StringComparison.OrdinalIgnoreCase) Then
            baseUrl = "http://" & baseUrl
        End If
        Return baseUrl
    End Function

    Private Shared Function IsLocalApi(baseUrl As String) As Boolean
        ' Only plain http on these two host prefixes counts as local, so an https or remote URL
        ' never triggers an auto-start.
        Return baseUrl.StartsWith("http://localhost", StringComparison.OrdinalIgnoreCase) OrElse
               baseUrl.StartsWith("http://127.0.0.1", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Sub TryStartLocalApi()
        Dim candidates As String() = {
            System.IO.Path.Combine(AppContext.BaseDirectory, "OnlineApi", "SistemaRomaneio.exe"),
            "C:\Sistema Romaneio\OnlineApi\SistemaRomaneio.exe"
        }

        ' Only the first existing candidate is started, hidden and with its own folder as the
        ' working directory. If none exists, nothing starts and the retry simply fails again.
        For Each path In candidates
            If System.IO.File.Exists(path) Then
                Process.Start(New ProcessStartInfo(path) With {
                    .WorkingDirectory = System.IO.Path.GetDirectoryName(path),
                    .UseShellExecute = False,
                    .CreateNoWindow = True
                })
                Return
            End If
        Next
    End Sub

    Private Shared Sub AddAuth(request As HttpRequestMessage, apiToken As String)
        Dim token = If(apiToken, "").Trim()
        ' A missing or blank token sends no Authorization header at all.
        If Not String.IsNullOrWhiteSpace(token) Then
            request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", token)
        End If
    End Sub

    Public Async Function TestConnectionAsync(apiUrl As String, apiToken As String) As Task(Of String)
        Dim baseUrl = NormalizeBaseUrl(apiUrl)
        Return Await SendWithOptionalLocalApiStartAsync(baseUrl, apiToken, Nothing)
    End Function

    Public Async Function PushSnapshotAsync(apiUrl As String, apiToken As String, jsonPayload As String) As Task(Of String)
        Dim baseUrl = NormalizeBaseUrl(apiUrl)
        Return Await SendWithOptionalLocalApiStartAsync(baseUrl, apiToken, jsonPayload)
    End Function

    Private Shared Async Function SendWithOptionalLocalApiStartAsync(baseUrl As String, apiToken As String, jsonPayload As String) As Task(Of String)
        Dim firstError As Exception = Nothing

        Try
            Return Await SendAsync(baseUrl, apiToken, jsonPayload)
        Catch ex As HttpRequestException
            ' Only an API that could not be reached is started and tried again; an answer or a
            ' timeout reaches the caller as it is, so a push is never sent twice.
            firstError = ex
        End Try

        If IsLocalApi(baseUrl) Then
            Try
                TryStartLocalApi()
                ' Fixed wait for the launched API to begin listening. Any failure of this second
                ' attempt is dropped, and the first network error is rethrown below.
                Await Task.Delay(3500)
                Return Await SendAsync(baseUrl, apiToken, jsonPayload)
            Catch
            End Try
        End If

        If firstError IsNot Nothing Then
            Throw firstError
        End If

        Throw New InvalidOperationException("Nao foi possivel testar a sincronizacao.")
    End Function

    Private Shared Async Function SendAsync(baseUrl As String, apiToken As String, jsonPayload As String) As Task(Of String)
        ' Only Nothing selects the ping, so an empty string is still POSTed as a push.
        Dim hasPayload = jsonPayload IsNot Nothing
        Dim url = If(hasPayload, $"{baseUrl}/api/sync/push", $"{baseUrl}/api/sync/ping")
        Dim method = If(hasPayload, HttpMethod.Post, HttpMethod.Get)

        Using request As New HttpRequestMessage(method, url)
            AddAuth(request, apiToken)
            If hasPayload Then
                request.Content = New StringContent(jsonPayload, Encoding.UTF8, "application/json")
            End If

            Using response As HttpResponseMessage = Await Http.SendAsync(request)
                ' The body is read before the status check so that the server's error text ends up
                ' in the exception, e.g. "Servidor respondeu 401: ...".
                Dim body As String = Await response.Content.ReadAsStringAsync()
                If Not response.IsSuccessStatusCode Then
                    Throw New InvalidOperationException($"Servidor respondeu {CInt(response.StatusCode)}: {body}")
                End If
                If String.IsNullOrWhiteSpace(body) Then
                    Return If(hasPayload, "Sincronizacao enviada com sucesso.", "Conexao OK.")
                End If
                Return body
            End Using
        End Using
    End Function
End Class
