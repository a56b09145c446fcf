Imports DALLEDEX.APIPlus.T4APIPlus

Partial Public Class Host

    Private mbConnectionLogsAccountEnable As Boolean

    ''' <summary>The web API address of the server kind logged in to, without the closing "/".</summary>
    Public ReadOnly Property BaseUrl As String
        Get
            Return Settings.ServerType.GetBaseUrl().TrimEnd("/"c)
        End Get
    End Property

    ''' <summary>Whether the account streaming connection writes a connection log.</summary>
    Public Property ConnectionLogsAccountEnable As Boolean
        Get
            Return mbConnectionLogsAccountEnable
        End Get
        Set(ByVal value As Boolean)
            mbConnectionLogsAccountEnable = value
        End Set
    End Property

End Class
