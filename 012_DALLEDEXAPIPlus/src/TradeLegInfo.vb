''' <summary>
''' Records one fill of a trade leg: side, exchange time, trade identifier, price and volume.
''' </summary>
Public Class TradeLegInfo
    Public BuySell As BuySell
    Public ExchangeTime As DateTime
    Public TradeID As String
    Public Price As Decimal
    Public Volume As Integer

    Public Function CloneWithVolume(newVolume As Integer) As TradeLegInfo
        ' A shallow copy, so changing the volume leaves the original fill untouched.
        Dim clone = DirectCast(MemberwiseClone(), TradeLegInfo)
        clone.Volume = newVolume
        Return clone
    End Function
End Class
