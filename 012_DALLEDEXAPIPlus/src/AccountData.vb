Imports DALLEDEX.Messages

''' <summary>
''' The account side of the Host: the accounts and their positions and orders, the firms, the
''' order book over all real accounts, and the factories for order submissions and revisions.
''' Account, position, order and firm messages reach it through Message.
''' </summary>
Public Class AccountData
    Implements IDisposable

    Private ReadOnly moHost As Host
    Private ReadOnly moAccounts As AccountList
    Private ReadOnly moFirms As FirmList
    Private moOrderbook As OrderbookAll
    Private ReadOnly moOrderbookLock As New Object
    Private moUserAccounts As New List(Of String)
    Private mbDisposed As Boolean = False

    Friend Sub New(ByVal poHost As Host)
        moHost = poHost
        moAccounts = New AccountList(poHost)
        moFirms = New FirmList(poHost)
    End Sub

    Public ReadOnly Property Host() As Host
        Get
            Return moHost
        End Get
    End Property

    Public ReadOnly Property Accounts() As AccountList
        Get
            Return moAccounts
        End Get
    End Property

    Public ReadOnly Property Firms() As FirmList
        Get
            Return moFirms
        End Get
    End Property

    ''' <summary>The account IDs the server listed for the user at login.</summary>
    Public ReadOnly Property UserAccounts() As List(Of String)
        Get
            Return moUserAccounts
        End Get
    End Property

    ''' <summary>The order book over every real account, made on first use.</summary>
    Public ReadOnly Property Orderbook() As Orderbook
        Get
            SyncLock moOrderbookLock
                If moOrderbook Is Nothing Then
                    moOrderbook = New OrderbookAll(moHost)
                End If
                Return moOrderbook
            End SyncLock
        End Get
    End Property

    ''' <summary>A new batch of orders to submit, tagged with where it came from.</summary>
    Public Function OrderSubmit(ByVal penOrderSource As OrderSource, Optional ByVal penOrderSourceMethod As OrderSourceMethod = 0) As OrderSubmit
        Return New OrderSubmit(moHost, penOrderSource, penOrderSourceMethod)
    End Function

    ''' <summary>A new batch of revisions and pulls.</summary>
    Public Function OrderRevise() As OrderRevise
        Return New OrderRevise(moHost)
    End Function

    Friend Sub Message(ByVal poMessage As Message)
        Select Case poMessage.MessageType
            Case MessageType.FirmDetails
                ProcessFirmDetails(DirectCast(poMessage, MsgFirmDetails))
            Case Else
                moAccounts.Message(poMessage)
        End Select
    End Sub

    Friend Sub ProcessLoginResponse(ByVal poMessage As MsgLoginResponse2)
        If goSwitchTrace.TraceInfo Then
            Trace.WriteLine(String.Format("AccountData::ProcessLoginResponse User: {0}", poMessage.UserName), "T4APIPlus")
        End If
    End Sub

    Friend Sub ProcessUserAccounts(ByVal poMessage As MsgUserAccounts)
        ' The server subscribes the accounts itself (AutoAccountSubscribe); their details arrive as
        ' MsgAccountDetails, which creates them.
        Dim loList As New List(Of String)
        If poMessage.Accounts IsNot Nothing Then loList.AddRange(poMessage.Accounts)
        moUserAccounts = loList
    End Sub

    Friend Sub ProcessFirmDetails(ByVal poMessage As MsgFirmDetails)
        moFirms.LoadUpdateFirm(poMessage)
    End Sub

    Friend Sub InitialiseConnectionData()
        moAccounts.InitialiseConnectionData()
    End Sub

    Friend Sub DeInitialiseConnectionData()
        moAccounts.DeInitialiseConnectionData()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not mbDisposed Then
            mbDisposed = True
            moAccounts.Dispose()
        End If
    End Sub

End Class
