Namespace OrderBook
Partial Public Class OrderBookGrid
    Inherits ctlCoreBase
    Implements DALLEDEX.APIPlus.ISettings

End Class
End Namespace
