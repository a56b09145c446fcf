Option Explicit On
Imports System.Collections.Concurrent
Imports System.Net
Imports System.Net.Sockets

Namespace Global.DALLEDEX.T4NameResolver

    ''' <summary>
    ''' A small DNS cache: host names resolve to an IPv4 address where one exists, and the last good
    ''' answer is kept for when a later lookup fails. Reverse lookups are cached for trace text.
    ''' </summary>
    Public NotInheritable Class NameResolver

        Private Shared ReadOnly moAddresses As New ConcurrentDictionary(Of String, IPAddress)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly moHostNames As New ConcurrentDictionary(Of String, String)

        Private Sub New()
        End Sub

        Public Shared Function GetHostIPAddress(ByVal psHost As String) As IPAddress
            Dim loAddress As IPAddress = Nothing
            If IPAddress.TryParse(psHost, loAddress) Then Return loAddress
            Try
                Dim loAddresses() As IPAddress = Dns.GetHostAddresses(psHost)
                loAddress = loAddresses.FirstOrDefault(Function(a) a.AddressFamily = AddressFamily.InterNetwork)
                If loAddress Is Nothing Then loAddress = loAddresses.FirstOrDefault()
                If loAddress Is Nothing Then Throw New SocketException(SocketError.HostNotFound)
                moAddresses(psHost) = loAddress
                Return loAddress
            Catch ex As Exception
                If moAddresses.TryGetValue(psHost, loAddress) Then
                    Trace.WriteLine("NameResolver::GetHostIPAddress [" & psHost & "] lookup failed, using cached " & loAddress.ToString & ": " & ex.Message, "Warning")
                    Return loAddress
                End If
                Throw
            End Try
        End Function

        ''' <summary>
        ''' The host name of an IP address, looked up once; the address itself when it has no name.
        ''' </summary>
        Public Shared Function GetCachedHostName(ByVal psIPAddress As String) As String
            Return moHostNames.GetOrAdd(psIPAddress, AddressOf LookupHostName)
        End Function

        Private Shared Function LookupHostName(ByVal psIPAddress As String) As String
            Try
                Dim lsName As String = Dns.GetHostEntry(IPAddress.Parse(psIPAddress)).HostName
                If Not String.IsNullOrEmpty(lsName) Then Return lsName
            Catch
            End Try
            Return psIPAddress
        End Function

    End Class

End Namespace
