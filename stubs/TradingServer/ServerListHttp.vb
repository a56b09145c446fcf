' Stand-in trading server (stands in for the trading server these machines lack): the web server
' the client asks for its server list at login (GET /Servers/GetServers.aspx) and the firm's disclaimer
' (GET /Disclaimers/FIRM.rtf, shown after login), on 127.0.0.1 only.

Public Class ServerListHttp
    Implements IDisposable

    Private ReadOnly moListener As TcpListener
    Private ReadOnly miTcpPort As Integer
    Private ReadOnly moData As ServerData
    Private mbStopping As Boolean

    Public Sub New(piHttpPort As Integer, piTcpPort As Integer, poData As ServerData)
        miTcpPort = piTcpPort
        moData = poData
        moListener = New TcpListener(IPAddress.Loopback, piHttpPort)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(moListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public ReadOnly Property BaseUrl As String
        Get
            Return "http://127.0.0.1:" & Port
        End Get
    End Property

    Public Sub Start()
        moListener.Start()
        moListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
    End Sub

    Private Sub OnAccept(ar As IAsyncResult)
        Dim oClient As TcpClient = Nothing
        Try
            oClient = moListener.EndAcceptTcpClient(ar)
        Catch ex As Exception
            If mbStopping Then Return
        End Try
        If Not mbStopping Then
            Try
                moListener.BeginAcceptTcpClient(AddressOf OnAccept, Nothing)
            Catch
            End Try
        End If
        If oClient IsNot Nothing Then
            Try
                Serve(oClient)
            Catch ex As Exception
                Trace.WriteLine("ServerListHttp::Serve Error: " & ex.Message, "Error")
            Finally
                oClient.Close()
            End Try
        End If
    End Sub

    Private Sub Serve(poClient As TcpClient)
        poClient.ReceiveTimeout = 10000
        Dim oStream = poClient.GetStream
        Dim oReader As New StreamReader(oStream, Text.Encoding.ASCII)
        Dim sRequest As String = oReader.ReadLine
        If sRequest Is Nothing Then Return
        ' The headers are read and ignored.
        Dim sLine As String = oReader.ReadLine
        While Not String.IsNullOrEmpty(sLine)
            sLine = oReader.ReadLine
        End While
        Dim asParts() As String = sRequest.Split(" "c)
        Dim iStatus As Integer = 404
        Dim sBody As String = "Not found"
        Dim sType As String = "text/plain"
        If asParts.Length >= 2 AndAlso asParts(0) = "GET" Then
            Dim sPath As String = asParts(1)
            Dim sQuery As String = ""
            Dim iQuery As Integer = sPath.IndexOf("?"c)
            If iQuery >= 0 Then
                sQuery = sPath.Substring(iQuery + 1)
                sPath = sPath.Substring(0, iQuery)
            End If
            If String.Equals(sPath, "/Servers/GetServers.aspx", StringComparison.OrdinalIgnoreCase) Then
                iStatus = 200
                sBody = GetServersXml()
                sType = "text/xml; charset=utf-8"
            ElseIf moData.Disclaimer <> "" AndAlso String.Equals(sPath, "/Disclaimers/" & moData.Firm & ".rtf", StringComparison.OrdinalIgnoreCase) Then
                iStatus = 200
                sBody = "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0\fs20 " & moData.Disclaimer.Replace("\", "\\").Replace("{", "\{").Replace("}", "\}") & "\par}"
                sType = "application/rtf"
            End If
        ElseIf asParts.Length >= 1 Then
            iStatus = 405
            sBody = "Method not allowed"
        End If
        Dim abBody() As Byte = Text.Encoding.UTF8.GetBytes(sBody)
        Dim sHead As String = "HTTP/1.0 " & iStatus & If(iStatus = 200, " OK", If(iStatus = 404, " Not Found", " Method Not Allowed")) & vbCrLf &
            "Content-Type: " & sType & vbCrLf & "Content-Length: " & abBody.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Dim abHead() As Byte = Text.Encoding.ASCII.GetBytes(sHead)
        oStream.Write(abHead, 0, abHead.Length)
        oStream.Write(abBody, 0, abBody.Length)
        oStream.Flush()
    End Sub

    ''' <summary>
    ''' The server list: this web server's URL, today's date, the version element the client checks,
    ''' and one plain-socket connection (trading and chart data) to this server's TCP port. Its log
    ''' categories are what a client's connection log records once the client's Connection Logs
    ''' switch gives the connection a log (Log=True).
    ''' </summary>
    Public Function GetServersXml() As String
        Dim oNow As Date = Date.UtcNow
        Dim sConnection As String = "<Main Type=""SocketConnection"" HostAddress=""127.0.0.1:" & miTcpPort & """ InternetProvider="""" Timer=""30000"" MaxPendingHeartbeats=""3"" LogOrders=""True"" LogAccounts=""True"" LogDepth=""True"" LogMisc=""True"" />"
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<T4API URL=""" & BaseUrl & """ UTCDate=""" & oNow.Year & " " & oNow.Month & " " & oNow.Day & """>" &
            "<NewVersion Version=""0.0.0"" MinVersion=""0.0.0"" LatestVersion=""0.0.0"" BetaLatestVersion=""0.0.0"" URL="""" BetaURL="""" UpgradeURL="""" />" &
            "<Connections>" & sConnection & "</Connections>" &
            "<ChartDataConnections>" & sConnection & "</ChartDataConnections>" &
            "<Support />" &
            "</T4API>"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mbStopping = True
        Try
            moListener.Stop()
        Catch
        End Try
    End Sub
End Class
