' Exposes one contract's chart data for a trading day as a forward-only cursor over its markets.
' ContractChartDataReal wraps a received MsgChartContractData: the trade date, exchange and
' contract come straight from the message, while MarketID and TotalTradeVolume read whichever
' market the cursor is on. Callers must call NextMarket and get True before reading the per-market
' values.
Imports DALLEDEX.Messages

Public MustInherit Class ContractChartData
    Public ReadOnly RequestID As String

    ''' <summary>
    ''' Only code in this assembly can create instances; each carries the ID of the request it
    ''' answers.
    ''' </summary>
    Friend Sub New(ByVal psRequestID As String)
        RequestID = psRequestID
    End Sub

    Public MustOverride Function NextMarket() As Boolean
    Public MustOverride ReadOnly Property TradeDate() As Date
    Public MustOverride ReadOnly Property ExchangeID() As String
    Public MustOverride ReadOnly Property ContractID() As String
    Public MustOverride ReadOnly Property MarketID() As String
    Public MustOverride ReadOnly Property TotalTradeVolume() As Integer

End Class

Public Class ContractChartDataReal
    Inherits ContractChartData

    Private moReader As ChartDataReaderText
    Private mMarketEnumerator As IEnumerator
    Private moMessage As MsgChartContractData

    Friend Sub New(ByVal poMessage As MsgChartContractData)

        MyBase.New(poMessage.RequestID)

        moMessage = poMessage
        ' The enumerator is created once, so the markets can be walked only one time per instance.
        mMarketEnumerator = moMessage.Markets.GetEnumerator
    End Sub

    ''' <summary>
    ''' Advances to the next market; it returns False once the message's markets are used up.
    ''' </summary>
    Public Overrides Function NextMarket() As Boolean
        Return mMarketEnumerator.MoveNext
    End Function

    Public Overrides ReadOnly Property TradeDate() As Date
        Get
            Return moMessage.TradeDate
        End Get
    End Property

    Public Overrides ReadOnly Property ExchangeID() As String
        Get
            Return moMessage.ExchangeID
        End Get
    End Property

    Public Overrides ReadOnly Property ContractID() As String
        Get
            Return moMessage.ContractID
        End Get
    End Property

    Public Overrides ReadOnly Property MarketID() As String
        Get
            ' If Current fails, as before the first NextMarket or after the last, this yields
            ' Nothing instead of throwing.
            Try
                Return CType(mMarketEnumerator.Current, MsgChartContractData.MarketData).MarketID
            Catch
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property TotalTradeVolume() As Integer
        Get
            Dim liReturn As Integer

            ' Any failure reading the current market, including a failed cast, reports 0 volume.
            Try
                liReturn = CType(mMarketEnumerator.Current, MsgChartContractData.MarketData).TTV
            Catch
                liReturn = 0
            End Try

            Return liReturn
        End Get
    End Property

End Class
