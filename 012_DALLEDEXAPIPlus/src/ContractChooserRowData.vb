' Wraps exchanges, contracts and single markets of a contract as row objects that a T4Grid reads
' column by column through an integer-indexed Item property. Each row keeps the sort item it was
' built from, so the sort index given to that item becomes a column value the grid can order by.
' ContractRowData computes its text and sort values once, in its constructors, from the contract
' or from one market. ExchangeRowData reads its exchange's display text each time a column is
' asked for. Writes through Item and UpdateData have no effect on either row.
Imports DALLEDEX.T4Grid

''' <summary>
''' One grid row for either a whole contract or one of its markets. The constructor used decides
''' which, and the fields below cache what the column indexer returns.
''' </summary>
Friend Class ContractRowData
    Implements T4Grid.IGridDataObject

    Private mblnIsOption As Boolean = False
    ''' <summary>
    ''' Stays StrategyType.None for contract-level rows, which makes the group helpers treat them as
    ''' plain rows.
    ''' </summary>
    Private meStrategyType As StrategyType = 0
    Private mstrExpiryDate As String = ""
    Private miExpiryDate As Integer = 0
    ''' <summary>
    ''' Only the market constructor sets this. It forms the high part of the group sort key.
    ''' </summary>
    Private miStrategySortIndex As Integer = 0
    Private mdblStrategyGroup As Double = 0
    Private mstrStrategyGroupDisplay As String = ""
    Private mstrExchangeDescription As String = ""
    Private mstrContractDescription As String = ""
    Private mstrMarketDescription As String = ""
    Private mstrExpiryDisplay As String = ""
    ''' <summary>
    ''' Keeps -1 for contract-level rows in the MarketStrategyType column. Market rows store their
    ''' strategy type as an integer.
    ''' </summary>
    Private miStrategyType As Integer = -1
    Private mstrMarketID As String = ""
    Private mstrUniqueID As String = ""
    ''' <summary>
    ''' Column numbers 0 to 13 passed to Item.
    ''' </summary>
    Public Enum DataIndex
        UniqueID = 0
        Contract = 1
        Market = 2
        ExchangeDescription = 3
        ExchangeID = 4
        ContractSort = 5
        ContractDescription = 6
        ContractID = 7
        MarketDescription = 8
        MarketID = 9
        MarketStrategyGroup = 10
        MarketStrategyType = 11
        ExpiryDisplay = 12
        MarketStrategyGroupDisplay = 13
        ' Names the contract picker uses for the same columns.
        ContractName = ContractDescription
        Exchange = ExchangeDescription
        StrategyType = MarketStrategyType
        StrategyGroup = MarketStrategyGroup
        ExpiryDate = ExpiryDisplay
        MarketKey = MarketID
    End Enum
    Public ReadOnly ContractSort As ContractSortItem
    Public ReadOnly Contract As Contract
    Public ReadOnly Market As Market
    ''' <summary>
    ''' Contract-level row with no market, so the sort index and expiry stay zero and the group key
    ''' is 0. The market column reads "Active" once the market list is complete; until then it stays
    ''' empty.
    ''' </summary>
    Public Sub New(ByVal contractsort As ContractSortItem)
        Me.ContractSort = contractsort
        Contract = contractsort.Contract
        mblnIsOption = Contract.IsOption
        meStrategyType = StrategyType.None
        ' The group helpers read mblnIsOption, meStrategyType and Contract, so those fields must
        ' be set before these two calls.
        mdblStrategyGroup = GetStrategyGroup()
        mstrStrategyGroupDisplay = GetStrategyGroupDisplay()
        mstrExchangeDescription = Contract.Exchange.Display.ExchangeDescription
        mstrContractDescription = Contract.Display.FullDetailedDescription
        If contractsort.Contract.MarketListComplete Then
            mstrMarketDescription = "Active"
        End If
        mstrUniqueID = Contract.UniqueKey
    End Sub
    ''' <summary>
    ''' Same contract-level row as above, except the caller's text always becomes the market
    ''' description, whatever state the market list is in.
    ''' </summary>
    Public Sub New(ByVal contractsort As ContractSortItem, marketdescriptionoverride As String)
        Me.ContractSort = contractsort
        Contract = contractsort.Contract
        mblnIsOption = Contract.IsOption
        meStrategyType = StrategyType.None
        mdblStrategyGroup = GetStrategyGroup()
        mstrStrategyGroupDisplay = GetStrategyGroupDisplay()
        mstrExchangeDescription = Contract.Exchange.Display.ExchangeDescription
        mstrContractDescription = Contract.Display.FullDetailedDescription
        mstrMarketDescription = marketdescriptionoverride
        mstrUniqueID = Contract.UniqueKey
    End Sub
    ''' <summary>
    ''' With a market, every value comes from that market, and both the unique ID and the market ID
    ''' columns carry its MarketID. With Nothing, it builds the same row as the first constructor
    ''' and ignores strategysortindex.
    ''' </summary>
    Public Sub New(ByVal contractsort As ContractSortItem, ByVal market As Market, ByVal strategysortindex As Integer)
        If Not market Is Nothing Then
            Me.Market = market
            Me.ContractSort = contractsort
            Contract = contractsort.Contract
            mblnIsOption = market.IsOption
            meStrategyType = market.StrategyType
            mstrExpiryDate = market.Display.ExpiryDate
            miExpiryDate = market.ExpiryDate
            miStrategySortIndex = strategysortindex
            ' Runs after the expiry and sort index fields are set, because the key and label are
            ' built from them.
            mdblStrategyGroup = GetStrategyGroup()
            mstrStrategyGroupDisplay = GetStrategyGroupDisplay()
            mstrExchangeDescription = Contract.Exchange.Display.ExchangeDescription
            mstrContractDescription = Contract.Display.FullDetailedDescription
            mstrMarketDescription = Me.Market.Display.Description(True)
            miStrategyType = Me.Market.StrategyType
            mstrMarketID = Me.Market.MarketID
            mstrUniqueID = Me.Market.MarketID
        Else
            Me.ContractSort = contractsort
            Contract = contractsort.Contract
            mblnIsOption = Contract.IsOption
            meStrategyType = StrategyType.None
            mdblStrategyGroup = GetStrategyGroup()
            mstrStrategyGroupDisplay = GetStrategyGroupDisplay()
            mstrExchangeDescription = Contract.Exchange.Display.ExchangeDescription
            mstrContractDescription = Contract.Display.FullDetailedDescription
            If Contract.MarketListComplete Then
                mstrMarketDescription = "Active"
            End If
            mstrUniqueID = Contract.UniqueKey
        End If
    End Sub
    ''' <summary>
    ''' The ContractSort column returns the integer sort index rather than the sort item. Any index
    ''' outside DataIndex returns Nothing.
    ''' </summary>
    Default Public Property Item(ByVal idx As Integer) As Object Implements T4Grid.IGridDataObject.Item
        Get
            Select Case idx
                Case DataIndex.UniqueID
                    Return mstrUniqueID
                Case DataIndex.Contract
                    Return Contract
                Case DataIndex.Market
                    Return Market
                Case DataIndex.ExchangeDescription
                    Return mstrExchangeDescription
                Case DataIndex.ExchangeID
                    Return Contract.ExchangeID
                Case DataIndex.ContractSort
                    Return ContractSort.SortIndex
                Case DataIndex.ContractDescription
                    Return mstrContractDescription
                Case DataIndex.ContractID
                    Return Contract.ContractID
                Case DataIndex.MarketDescription
                    Return mstrMarketDescription
                Case DataIndex.MarketID
                    Return mstrMarketID
                Case DataIndex.MarketStrategyGroup
                    Return mdblStrategyGroup
                Case DataIndex.MarketStrategyGroupDisplay
                    Return mstrStrategyGroupDisplay
                Case DataIndex.MarketStrategyType
                    Return miStrategyType
                Case DataIndex.ExpiryDisplay
                    Return mstrExpiryDate
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)

        End Set
    End Property
    ''' <summary>
    ''' Equals the fourteen distinct DataIndex values. The alias names reuse those values and add no
    ''' columns.
    ''' </summary>
    ReadOnly Property FieldCount As Integer Implements IGridDataObject.FieldCount
        Get
            Return 14
        End Get
    End Property
    Public Sub UpdateData(ByVal dataobject As T4Grid.IGridDataObject) Implements T4Grid.IGridDataObject.UpdateData

    End Sub
    ''' <summary>
    ''' Orders rows by strategy sort index first, then by expiry for plain option markets. For
    ''' example, index 2 with expiry 123456 gives 2 * 10000000000 + 123456 = 20000123456. A strategy
    ''' market or non-option at index 2 gives 20000000000, so those rows tie within the group.
    ''' </summary>
    Private Function GetStrategyGroup() As Double
        Dim strResult As String = ""
        Dim dblsortkey As Double = 0
        If mblnIsOption AndAlso meStrategyType = StrategyType.None Then
            dblsortkey = miStrategySortIndex * 10000000000 + miExpiryDate
        Else
            dblsortkey = miStrategySortIndex * 10000000000
        End If
        Return dblsortkey
    End Function
    ''' <summary>
    ''' Starts from the strategy type's description, adding the display expiry for options that have
    ''' one. The market-list state then overrides it: a complete list with zero markets gives the
    ''' "No Markets Found" resource text, and an incomplete list gives "Loading Markets..." on every
    ''' row of that contract.
    ''' </summary>
    Private Function GetStrategyGroupDisplay() As String
        Dim strResult As String = ""
        If mblnIsOption AndAlso Not String.IsNullOrWhiteSpace(mstrExpiryDate) Then
            strResult = Util.GetEnumAttributeDescription(meStrategyType) & " " & mstrExpiryDate
        Else
            strResult = Util.GetEnumAttributeDescription(meStrategyType)
        End If
        If Contract.MarketListComplete Then
            If Contract.Markets.Count = 0 Then
                strResult = ResourceManager.GetResourceString(Me.GetType, "No Markets Found")
            End If
        Else
            strResult = ResourceManager.GetResourceString(Me.GetType, "Loading Markets...")
        End If
        Return strResult
    End Function
End Class
''' <summary>
''' One row per exchange. It caches nothing and reads the exchange on each column request.
''' </summary>
Friend Class ExchangeRowData
    Implements T4Grid.IGridDataObject

    Public Enum DataIndex
        ExchangeID = 0
        Exchange = 1
        ExchangeDescription = 2
        ExchangeSort = 3
    End Enum

    Public ReadOnly ExchangeSort As ExchangeSortItem
    Public ReadOnly Exchange As Exchange
    Public Sub New(ByVal exchangesort As ExchangeSortItem)
        Me.ExchangeSort = exchangesort
        Me.Exchange = exchangesort.Exchange
    End Sub
    ''' <summary>
    ''' The ExchangeSort column returns the integer sort index. Indexes outside the four DataIndex
    ''' values return Nothing.
    ''' </summary>
    Default Public Property Item(ByVal idx As Integer) As Object Implements T4Grid.IGridDataObject.Item
        Get
            Select Case idx
                Case DataIndex.ExchangeSort
                    Return ExchangeSort.SortIndex
                Case DataIndex.Exchange
                    Return Exchange
                Case DataIndex.ExchangeDescription
                    Return Exchange.Display.ExchangeDescription
                Case DataIndex.ExchangeID
                    Return Exchange.ExchangeID
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)

        End Set
    End Property
    ReadOnly Property FieldCount As Integer Implements IGridDataObject.FieldCount
        Get
            Return 4
        End Get
    End Property
    Public Sub UpdateData(ByVal dataobject As T4Grid.IGridDataObject) Implements T4Grid.IGridDataObject.UpdateData

    End Sub
End Class
''' <summary>
''' Pairs an exchange with its sort position and copies its ExchangeID when constructed.
''' </summary>
Friend Class ExchangeSortItem
    Public ReadOnly SortIndex As Integer
    Public ReadOnly ExchangeID As String
    Public ReadOnly Exchange As Exchange
    Public Sub New(ByVal exchange As Exchange, ByVal sortindex As Integer)
        Me.SortIndex = sortindex
        Me.Exchange = exchange
        ExchangeID = exchange.ExchangeID
    End Sub
End Class
''' <summary>
''' Pairs a contract with its sort position and copies its UniqueKey. ContractRowData returns
''' SortIndex for its ContractSort column.
''' </summary>
Friend Class ContractSortItem
    Public ReadOnly SortIndex As Integer
    Public ReadOnly UniqueKey As String
    Public ReadOnly Contract As Contract
    Public Sub New(contract As Contract, sortindex As Integer)
        Me.SortIndex = sortindex
        Me.Contract = contract
        Me.UniqueKey = contract.UniqueKey
    End Sub
End Class
