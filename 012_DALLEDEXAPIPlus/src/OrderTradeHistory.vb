''' <summary>
''' Class to the warehouse order / trade history response 
''' (ex_ord_trd_hstry_response ) message from the service
''' </summary>
Public Class OrderTradeHistory

    ''' <summary>
    ''' Set once in the constructor from the caller's argument and returned unchanged. No conversion
    ''' or check is made on it.
    ''' </summary>
    Public ReadOnly Host As Host
    ''' <summary>
    ''' The response message that the properties and lists below read from. A reference to it is
    ''' kept rather than a copy of its values, so each read reports the message's contents at the
    ''' time of that read.
    ''' </summary>
    Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse

    ''' <summary>
    ''' Each of the five list fields is built once in the constructor and keeps the same wrapper
    ''' object for the life of this instance. The entries those lists return are different: a new
    ''' wrapper is created on each read.
    ''' </summary>
    Public ReadOnly Exchanges As ExchangeList
    Public ReadOnly Contracts As ContractList
    Public ReadOnly Markets As MarketList
    Public ReadOnly Users As UserList
    ''' <summary>
    ''' Trades refer to markets and users through MarketID and UserID strings. No code here joins
    ''' Trades to Markets or Users, so a caller matching them must search those lists by ID itself.
    ''' </summary>
    Public ReadOnly Trades As TradeList

    ''' <summary>
    ''' The lists wrap the message's own lists rather than copying them, so changes to those
    ''' lists show here. If a list in the message is Nothing, its Count and Item throw
    ''' NullReferenceException.
    ''' </summary>
    Friend Sub New(ByVal poHost As Host, ByVal poMessage As DALLEDEX.Messages.MsgOrderTradeHistoryResponse)
        ' Src must be assigned before the list wrappers below, because each of them reads a list
        ' from Src. If they ran first, Src would still be Nothing and the constructor would throw
        ' NullReferenceException.
        Host = poHost
        Src = poMessage
        ' If poMessage is Nothing, this line throws NullReferenceException, so no list wrapper is
        ' built.
        Exchanges = New ExchangeList(Src.Exchanges)
        Contracts = New ContractList(Src.Contracts)
        Markets = New MarketList(Src.Markets)
        Users = New UserList(Src.Users)
        Trades = New TradeList(Src.Trades)
    End Sub

#Region "Response Properties"
    ''' <summary>
    ''' Read straight from the message on each call with no conversion or check. Whatever the
    ''' message holds is returned, including Nothing.
    ''' </summary>
    Public ReadOnly Property AccountID As String
        Get
            Return Src.AccountID
        End Get
    End Property

    ''' <summary>
    ''' The property type is Date, a value type, so callers always get a Date and never Nothing.
    ''' </summary>
    Public ReadOnly Property TradeDate As Date
        Get
            Return Src.TradeDate
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Thin read-only wrappers, each holding one message entry.
    ''' </summary>
    Public Class Exchange
        ''' <summary>
        ''' Reference to one entry of the message's Exchanges list. The wrapper copies nothing out
        ''' of the entry.
        ''' </summary>
        Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Exchange

        ''' <summary>
        ''' Declared Friend, so only code in this assembly, such as ExchangeList's indexer, can
        ''' create one.
        ''' </summary>
        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Exchange)
            Src = poSrc
        End Sub

        Public ReadOnly Property ExchangeID As String
            Get
                Return Src.ExchangeID
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Src.Description
            End Get
        End Property

    End Class

    ''' <summary>
    ''' The same pattern holds for ExchangeList, ContractList, MarketList, UserList and
    ''' TradeList. Each offers only Count and an indexer and implements no enumeration, so For
    ''' Each cannot be used on it.
    ''' </summary>
    Public Class ExchangeList
        ''' <summary>
        ''' The message's own list, held by reference. Its length and entries are read from the
        ''' message at each call.
        ''' </summary>
        Private ReadOnly Src As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Exchange)

        Friend Sub New(ByVal poSrc As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Exchange))
            Src = poSrc
        End Sub

        ''' <summary>
        ''' Returns the list's count at the moment of the call. An empty list gives 0, and valid
        ''' indexes run from 0 to Count - 1. For example, with Count 3 the last entry is Item(2).
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Src.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Exchange
            Get
                ' A new wrapper is created on every read, so two reads of the same index are
                ' not the same object; compare them by their IDs. An index outside 0 to Count
                ' - 1 throws ArgumentOutOfRangeException.
                Return New Exchange(Src(index))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one contract entry. CurrencyRate and TickValue go through CDec; every other property
    ''' returns the entry's field unchanged.
    ''' </summary>
    Public Class Contract
        Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Contract

        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Contract)
            Src = poSrc
        End Sub

        Public ReadOnly Property ExchangeID As String
            Get
                Return Src.ExchangeID
            End Get
        End Property

        Public ReadOnly Property ContractID As String
            Get
                Return Src.ContractID
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Src.Description
            End Get
        End Property

        Public ReadOnly Property Currency As String
            Get
                Return Src.Currency
            End Get
        End Property

        ''' <summary>
        ''' The CDec conversion runs on every read. A value outside Decimal's range therefore throws
        ''' when this property is read, not when the Contract wrapper is created.
        ''' </summary>
        Public ReadOnly Property CurrencyRate As Decimal
            Get
                ' CDec throws OverflowException when the value lies outside Decimal's range.
                Return CDec(Src.CurrencyRate)
            End Get
        End Property

    End Class

    Public Class ContractList
        Private ReadOnly Src As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Contract)

        Friend Sub New(ByVal poSrc As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Contract))
            Src = poSrc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Src.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Contract
            Get
                Return New Contract(Src(index))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one market entry, reading the field on each call. No property here goes through CDec,
    ''' so none of them throws on a value outside Decimal's range.
    ''' </summary>
    Public Class Market
        Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Market

        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Market)
            Src = poSrc
        End Sub

        Public ReadOnly Property MarketID As String
            Get
                Return Src.MarketID
            End Get
        End Property

        Public ReadOnly Property ExchangeID As String
            Get
                Return Src.ExchangeID
            End Get
        End Property

        ''' <summary>
        ''' A plain string, as in Contract.ContractID. Finding the Contract that matches this market
        ''' is left to the caller, because no code here links the two lists.
        ''' </summary>
        Public ReadOnly Property ContractID As String
            Get
                Return Src.ContractID
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return Src.Description
            End Get
        End Property

        ''' <summary>
        ''' ExpiryDate is an Integer while DelistDate is a Date. Both pass through exactly as
        ''' the message holds them.
        ''' </summary>
        Public ReadOnly Property ExpiryDate As Integer
            Get
                Return Src.ExpiryDate
            End Get
        End Property

        Public ReadOnly Property Details As String
            Get
                Return Src.Details
            End Get
        End Property

        Public ReadOnly Property DelistDate As Date
            Get
                Return Src.DelistDate
            End Get
        End Property

        Public ReadOnly Property ContractType As ContractType
            Get
                Return Src.ContractType
            End Get
        End Property

        Public ReadOnly Property StrategyType As StrategyType
            Get
                Return Src.StrategyType
            End Get
        End Property

        ''' <summary>
        ''' Passed through as a raw Integer, unconverted.
        ''' </summary>
        Public ReadOnly Property OrderTypes As Integer
            Get
                Return Src.OrderTypes
            End Get
        End Property

        ''' <summary>
        ''' Denominator and Numerator are returned as two separate Integers and no ratio is computed
        ''' here. A caller that divides them must handle a zero Denominator itself.
        ''' </summary>
        Public ReadOnly Property Denominator As Integer
            Get
                Return Src.Denominator
            End Get
        End Property

        Public ReadOnly Property Numerator As Integer
            Get
                Return Src.Numerator
            End Get
        End Property

        ''' <summary>
        ''' Returned as the message holds it, with no parsing or check.
        ''' </summary>
        Public ReadOnly Property PriceCode As String
            Get
                Return Src.PriceCode
            End Get
        End Property

        Public ReadOnly Property TickValue As Decimal
            Get
                ' CDec throws OverflowException when the value lies outside Decimal's range.
                Return CDec(Src.TickValue)
            End Get
        End Property

    End Class

    Public Class MarketList
        Private ReadOnly Src As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Market)

        Friend Sub New(ByVal poSrc As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Market))
            Src = poSrc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Src.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Market
            Get
                Return New Market(Src(index))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one user entry with two string pass-throughs. Trade.UserID holds a string of the same
    ''' name, but no lookup between the two is done here.
    ''' </summary>
    Public Class User
        Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.User

        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.User)
            Src = poSrc
        End Sub

        Public ReadOnly Property UserID As String
            Get
                Return Src.UserID
            End Get
        End Property

        Public ReadOnly Property Username As String
            Get
                Return Src.Username
            End Get
        End Property

    End Class

    Public Class UserList
        Private ReadOnly Src As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.User)

        Friend Sub New(ByVal poSrc As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.User))
            Src = poSrc
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Src.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As User
            Get
                Return New User(Src(index))
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Wraps one trade entry. Price is the one property whose source may hold no value, and
    ''' GetValueOrDefault flattens that case into Price's default value.
    ''' </summary>
    Public Class Trade
        Private ReadOnly Src As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Trade

        Friend Sub New(ByVal poSrc As DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Trade)
            Src = poSrc
        End Sub

        Public ReadOnly Property UniqueID As String
            Get
                Return Src.UniqueID
            End Get
        End Property

        Public ReadOnly Property AccountID As String
            Get
                Return Src.AccountID
            End Get
        End Property

        ''' <summary>
        ''' A plain string, with no check that Markets contains an entry with this ID.
        ''' </summary>
        Public ReadOnly Property MarketID As String
            Get
                Return Src.MarketID
            End Get
        End Property

        Public ReadOnly Property UserID As String
            Get
                Return Src.UserID
            End Get
        End Property

        Public ReadOnly Property BuySell As BuySell
            Get
                Return Src.BuySell
            End Get
        End Property

        Public ReadOnly Property Price As Price
            Get
                ' A trade without a price returns Price's default value, not Nothing, so a
                ' missing price cannot be told apart from that default.
                Return Src.Price.GetValueOrDefault()
            End Get
        End Property

        Public ReadOnly Property Volume As Integer
            Get
                Return Src.Volume
            End Get
        End Property

        ''' <summary>
        ''' Returned as held. TradeList keeps the message's list order and never sorts by this
        ''' value, so a caller that needs trades in sequence order must sort them itself.
        ''' </summary>
        Public ReadOnly Property SequenceOrder As Integer
            Get
                Return Src.SequenceOrder
            End Get
        End Property

        ''' <summary>
        ''' Time and SubmitTime are both passed through unchanged. No time zone conversion or
        ''' ordering check between the two is done here.
        ''' </summary>
        Public ReadOnly Property Time As Date
            Get
                Return Src.Time
            End Get
        End Property

        Public ReadOnly Property SubmitTime As Date
            Get
                Return Src.SubmitTime
            End Get
        End Property

        Public ReadOnly Property PriceType As PriceType
            Get
                Return Src.PriceType
            End Get
        End Property

        Public ReadOnly Property RTS As Boolean
            Get
                Return Src.RTS
            End Get
        End Property

    End Class

    Public Class TradeList
        Private ReadOnly Src As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Trade)

        Friend Sub New(ByVal poSrc As List(Of DALLEDEX.Messages.MsgOrderTradeHistoryResponse.Trade))
            Src = poSrc
        End Sub

        ''' <summary>
        ''' Reads the message list's count at the moment of the call. If that list grows after a
        ''' loop bound was taken from Count, the loop covers only the entries that existed when
        ''' Count was read.
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                Return Src.Count
            End Get
        End Property

        ''' <summary>
        ''' Because each read builds a new Trade, reading several properties as TradeList(i).Price
        ''' and then TradeList(i).Volume creates two wrappers. Keep the returned Trade in a variable
        ''' when several of its properties are needed.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As Trade
            Get
                Return New Trade(Src(index))
            End Get
        End Property

    End Class

End Class
