Imports System.Configuration
Imports System.Net.Sockets

''' <summary>
''' The internet providers the servers can be reached through, best (fastest to connect) first.
''' Every provider reaches the server list web server at the base URL of the appSettings key
''' "ServerListURL" (a key "ServerListURL.&lt;provider&gt;" overrides it for one provider);
''' without a setting it is DefaultServerListURL, on the loopback address.
''' </summary>
Public NotInheritable Class BestInternetProvider

    Public Const ServerListURLKey As String = "ServerListURL"
    Public Const DefaultServerListURL As String = "http://127.0.0.1:8088"
    Public Const PingTimeout As Integer = 2000

    Public Class InternetProvider
        Public ReadOnly Property Name As String
        Public ReadOnly Property BaseURL As String
        ''' <summary>Connect time in ms; -1 until measured or when the server cannot be reached.</summary>
        Public Property Ping As Integer = -1

        Public Sub New(ByVal psName As String, ByVal psBaseURL As String)
            Name = psName
            BaseURL = psBaseURL.TrimEnd("/"c)
        End Sub

        ''' <summary>The server list URL for a server type (APIServerType); every type shares the base URL.</summary>
        Public Function GetServerURL(ByVal piServerType As Integer) As String
            Return BaseURL
        End Function

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Private Shared ReadOnly msProviderNames() As String = {"Internap", "Level3", "Yipes", "ATT"}
    Private Shared moProviders As List(Of InternetProvider)
    Private Shared ReadOnly moLock As New Object

    Private Sub New()
    End Sub

    Private Shared Function GetSetting(ByVal psKey As String) As String
        Try
            Return ConfigurationManager.AppSettings(psKey)
        Catch ex As ConfigurationErrorsException
            Return Nothing
        End Try
    End Function

    ''' <summary>Reads the provider URLs and measures each provider's connect time.</summary>
    Public Shared Sub Init()
        Dim lsBase As String = GetSetting(ServerListURLKey)
        If String.IsNullOrWhiteSpace(lsBase) Then lsBase = DefaultServerListURL
        Dim loProviders As New List(Of InternetProvider)
        For Each lsName As String In msProviderNames
            Dim lsURL As String = GetSetting(ServerListURLKey & "." & lsName)
            loProviders.Add(New InternetProvider(lsName, If(String.IsNullOrWhiteSpace(lsURL), lsBase, lsURL)))
        Next
        Dim loPings As New Dictionary(Of String, Integer)
        For Each loProvider As InternetProvider In loProviders
            If Not loPings.ContainsKey(loProvider.BaseURL) Then loPings(loProvider.BaseURL) = MeasurePing(loProvider.BaseURL)
            loProvider.Ping = loPings(loProvider.BaseURL)
        Next
        SyncLock moLock
            moProviders = loProviders
        End SyncLock
    End Sub

    Private Shared Function MeasurePing(ByVal psURL As String) As Integer
        Try
            Dim loUri As New Uri(psURL)
            Dim loTimer As New PerformanceTimer(True)
            Using loClient As New TcpClient
                Dim loConnect = loClient.ConnectAsync(loUri.Host, loUri.Port)
                If Not loConnect.Wait(PingTimeout) OrElse Not loClient.Connected Then Return -1
            End Using
            Return CInt(Math.Ceiling(loTimer.StopMilliseconds()))
        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>The providers, sorted best first when pbSorted (unreachable ones last).</summary>
    Public Shared Function GetInternetProviderList(ByVal pbSorted As Boolean) As List(Of InternetProvider)
        SyncLock moLock
            If moProviders Is Nothing Then Init()
            Dim loList As New List(Of InternetProvider)(moProviders)
            If pbSorted Then loList = loList.OrderBy(Function(p) If(p.Ping < 0, Integer.MaxValue, p.Ping)).ToList()
            Return loList
        End SyncLock
    End Function

    ''' <summary>The provider's connect time in ms, -1 when unknown.</summary>
    Public Shared Function GetPing(ByVal psName As String) As Integer
        SyncLock moLock
            If moProviders Is Nothing Then Return -1
            Dim loProvider As InternetProvider = moProviders.FirstOrDefault(Function(p) String.Equals(p.Name, psName, StringComparison.OrdinalIgnoreCase))
            Return If(loProvider Is Nothing, -1, loProvider.Ping)
        End SyncLock
    End Function

End Class
