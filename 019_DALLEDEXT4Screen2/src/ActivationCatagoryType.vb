' Lists activation categories, from market mode and time to trade, bid or offer price, market on
' close and queued. Each has display text, and Undefined (0) shows empty.
Imports System.ComponentModel
Imports DALLEDEX.T4Screen2.OrderToolbarsFilter

Public Enum ActivationCatagoryType
    <Description("")>
    Undefined
    <Description("Market Mode")>
    MarketMode
    <Description("Time")>
    Time
    <Description("Trade Price")>
    TradePrice
    <Description("Bid Price")>
    BidPrice
    <Description("Offer Price")>
    OfferPrice
    <Description("Market On Close")>
    MarketOnClose
    <Description("Queued")>
    Queued
End Enum
