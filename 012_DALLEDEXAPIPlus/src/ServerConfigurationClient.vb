' Fetches server configuration as JSON from a login/servers endpoint and loads it into the given
' APIConfiguration with the given Settings. The constructor stores the query parts. Request builds
' the URL and fetches it synchronously through a shared HttpClient wrapped in a retry policy. It
' then hands the trimmed payload to the configuration loader, throwing if the payload is blank or
' every attempt fails.
Imports System.Net.Http
Imports Polly
Public Class ServerConfigurationClient
    Private ReadOnly _baseUrl As String

    Private ReadOnly _firm As String

    Private ReadOnly _appName As String

    Private ReadOnly _serverType As Integer
    Private ReadOnly moConfig As APIConfiguration

    Private ReadOnly _settings As Settings

    ' Retry policy with exponential backoff and jitter for transient failures
    Private Shared ReadOnly _retryPolicy As ISyncPolicy = Policy.
        Handle(Of Exception)().
        WaitAndRetry(
            retryCount:=3,
            sleepDurationProvider:=Function(attempt As Integer)
                                       ' Exponential backoff: the first retry waits 200 ms, the
                                       ' second 400 ms and the third 800 ms, each plus 0-99 ms
                                       ' jitter. That allows four attempts in all, and any
                                       ' exception type is retried.
                                       Dim backoff = TimeSpan.FromMilliseconds(200 * Math.Pow(2, attempt - 1))
                                       Dim jitter = TimeSpan.FromMilliseconds(New Random().Next(0, 100))
                                       Return backoff + jitter
                                   End Function,
            onRetry:=Sub(ex As Exception, ts As TimeSpan, retry As Integer, ctx As Context)
                         Trace.WriteLine($"ServerConfigurationClient retry {retry}: {ex.Message}", "ServerConfig")
                     End Sub)

    ''' <summary>
    ''' A single client is shared by all instances and calls.
    ''' </summary>
    Private Shared ReadOnly _httpClient As New HttpClient()

    ' Fetch JSON from the specified URL
    ' Throws an exception on failure
    Private Shared Function FetchJsonOnce(url As String) As String
        ' Blocks the calling thread until the response and its body arrive.
        Dim resp = _httpClient.GetAsync(url).GetAwaiter().GetResult()
        ' A non-success status throws here, so error responses are retried like network failures.
        resp.EnsureSuccessStatusCode()
        Return resp.Content.ReadAsStringAsync().GetAwaiter().GetResult().Trim()
    End Function

    Private Shared Function FetchJsonWithRetry(url As String) As String
        ' Wrap the call in the retry policy
        Return _retryPolicy.Execute(Function() FetchJsonOnce(url))
    End Function

    Public Sub New(baseUrl As String, firm As String, appName As String, _
                   serverType As Integer, config As APIConfiguration, _
                   settings As Settings)
        ' The base is appended as-is, so it must end in a slash for "login/servers" to form a
        ' proper path segment.
        _baseUrl = $"{baseUrl}login/servers"
        _firm = firm
        _appName = appName
        _serverType = serverType
        moConfig = config
        _settings = settings
    End Sub

    Public Sub Request(psUsername As String)
        ' Firm and app are cut to 30 characters and the user to 90 before escaping, which bounds
        ' the query length.
        Dim url = $"{_baseUrl}?firm={Uri.EscapeDataString(Left(_firm, 30))}" & _
                  $"&user={Uri.EscapeDataString(Left(psUsername, 90))}" & _
                  $"&app={Uri.EscapeDataString(Left(_appName, 30))}&sys={_serverType}"

        Trace.WriteLine($"ServerConfigurationClient URL = {url}", "ServerConfig")
        Dim payload = FetchJsonWithRetry(url)

        ' A whitespace-only body counts as failure and is not retried. Load is never called with
        ' it.
        If String.IsNullOrWhiteSpace(payload) Then
            Throw New System.Exception("Empty response from server")
        End If

        moConfig.Load(_settings, payload)

    End Sub
End Class
