' Letter codes for market refresh exchanges, where case matters: "R" marks a request and "r" a
' response.
Namespace Miax.SesM.Market.Types

    Public Enum RequestResponseType As Byte
        RefreshRequest = Asc("R")
        RefreshResponse = Asc("r")
        EndOfRefresh = Asc("E")
    End Enum

    Public Enum RefreshMessageType As Byte
        InstrumentDefition = Asc("I")
        InstrumentTradingStatus = Asc("T")
        SystemState = Asc("S")
        TopOfMarket = Asc("Q")
        OrderBook = Asc("O")
    End Enum

End Namespace
