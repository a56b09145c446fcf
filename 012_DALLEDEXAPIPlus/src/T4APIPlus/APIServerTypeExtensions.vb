' Extension method that maps an API server type to the base address its requests are built on;
' each address ends in a slash.
Namespace T4APIPlus
    Public Module APIServerTypeExtensions
        <System.Runtime.CompilerServices.Extension>
        Public Function GetBaseUrl(serverType As APIServerType) As String
            Select Case serverType
                Case APIServerType.Dev : Return "https://api-test.trading.example/"
                Case APIServerType.Sim : Return "https://api-sim.trading.example/"
                Case APIServerType.Live : Return "https://api.trading.example/"
                Case APIServerType.Mirror : Return "https://api-mirror.trading.example/"
                ' Any value outside the four named cases, such as a cast integer, falls back to
                ' the Dev address.
                Case Else : Return "https://api-test.trading.example/"
            End Select
        End Function
    End Module
End Namespace
