''' <summary>
''' Read-only view of a position's fill counts and fill-price totals, whole and for the day, plus
''' implied-position flags. Price totals are nullable, while counts are plain integers.
''' </summary>
Public Interface IPositionImpl : Inherits IDisposable
    Sub Init()

    ReadOnly Property IsImplied As Boolean
    ReadOnly Property ImpliedBalanced As Boolean
    ReadOnly Property Buys As Integer
    ReadOnly Property Sells As Integer
    ReadOnly Property CalculateUPL As Boolean
    ReadOnly Property AverageOpenPrice As Price
    ReadOnly Property DayBuys As Integer
    ReadOnly Property DaySells As Integer
    ReadOnly Property DayTotalBuyFillPrice As Price?
    ReadOnly Property DayTotalSellFillPrice As Price?
    ReadOnly Property TotalBuyFillPrice As Price?
    ReadOnly Property TotalSellFillPrice As Price?


End Interface
