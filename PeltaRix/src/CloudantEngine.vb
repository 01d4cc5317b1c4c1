Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text

''' <summary>
''' Reads and writes the documents of one Cloudant database, evac_{entityId}, under the account URL.
''' Every request carries HTTP Basic authentication with the station's API key and password. Paths
''' are relative to the database, for example "sitedetails" or "_bulk_docs".
''' </summary>
Public Class CloudantEngine

    Private Shared ReadOnly LogLock As New Object

    ''' <summary>
    ''' The diagnostic log shared by the whole service: CloudantService.log beside the program.
    ''' </summary>
    Public Shared ReadOnly Property LogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CloudantService.log")

    Private ReadOnly _httpClient As HttpClient

    ''' <summary>
    ''' A trailing "/" on the URL is optional. With a proxy all requests go through it; without one
    ''' the system's default proxy applies.
    ''' </summary>
    Public Sub New(url As String, entityId As Integer, apiKey As String, apiPassword As String, proxy As WebProxy)
        Dim handler As New HttpClientHandler()
        If proxy IsNot Nothing Then handler.Proxy = proxy
        _httpClient = New HttpClient(handler)
        _httpClient.BaseAddress = New Uri($"{url.TrimEnd("/"c)}/evac_{entityId}/")
        Dim credentials As Byte() = Encoding.ASCII.GetBytes(apiKey & ":" & apiPassword)
        _httpClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(credentials))
        _httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
    End Sub

    ''' <summary>
    ''' Returns the body, or "" when the server refuses the read: a missing document (404), and also
    ''' a refused login or database, which the start-up treats as details to forget. A connection
    ''' failure throws.
    ''' </summary>
    Public Function HttpGet(docPath As String) As String
        Using response = _httpClient.GetAsync(docPath).GetAwaiter().GetResult()
            Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
            If response.IsSuccessStatusCode Then Return body
            If response.StatusCode <> HttpStatusCode.NotFound Then
                WriteLog($"GET {docPath} returned {CInt(response.StatusCode)}: {body}")
            End If
            Return String.Empty
        End Using
    End Function

    ''' <summary>
    ''' Writes one document; the JSON carries the _rev of the revision it replaces. Returns the
    ''' reply body and throws when the write is refused, for example on a revision conflict.
    ''' </summary>
    Public Function HttpPut(docPath As String, json As String) As String
        Return Send(HttpMethod.Put, docPath, json)
    End Function

    ''' <summary>
    ''' Posts to the database, for example to _bulk_docs. Returns the reply body and throws when the
    ''' request is refused. _bulk_docs reports a failure of a single document inside the reply only.
    ''' </summary>
    Public Function HttpPost(path As String, json As String) As String
        Return Send(HttpMethod.Post, path, json)
    End Function

    Private Function Send(method As HttpMethod, path As String, json As String) As String
        Using request As New HttpRequestMessage(method, path) With {.Content = New StringContent(json, Encoding.UTF8, "application/json")}
            Using response = _httpClient.SendAsync(request).GetAwaiter().GetResult()
                Dim body = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                If Not response.IsSuccessStatusCode Then
                    Throw New HttpRequestException($"{method} {path} returned {CInt(response.StatusCode)}: {body}")
                End If
                Return body
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Appends one time-stamped line to <see cref="LogFile"/>. Callers log from their own error
    ''' handlers, so a line that cannot be written is dropped rather than thrown.
    ''' </summary>
    Public Shared Sub WriteLog(message As String)
        Try
            SyncLock LogLock
                File.AppendAllText(LogFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {message}{Environment.NewLine}")
            End SyncLock
        Catch
        End Try
    End Sub

End Class
