' Base for synthetic contracts. It passes the market type to Contract, sets the trade date from
' Host.RemoteTime at construction and requires subclasses to build markets from market detail
' messages.
Imports T4.Definitions
Imports DALLEDEX.Messages
Public MustInherit Class ContractSynthetic
    Inherits Contract

#Region "Constructors"
    Protected Sub New(ByVal poHost As Host,
                     ByVal poExchange As Exchange,
                     ByVal penType As MarketType)
        MyBase.New(poHost,
                  poExchange,
                  penType)

        UpdateTradeDate(Host.RemoteTime)
    End Sub ' New
#End Region ' Constructors

#Region "Public Methods"
    Public MustOverride Overloads Function CreateMarket(ByVal poDetails As MsgMarketDetails) As Market
#End Region

End Class ' ContractSynthetic
