''' <summary>
''' Pairs a price with its market conversion so display needs no market lookup.
''' </summary>
Public Class PriceAndMarket

    Public ReadOnly Price As Price? 'The price to be displayed
    Public ReadOnly Market As Price.IMarketConversion 'The market for this price, previously, point methods were walking the marketspec, which is computationally expensive

    Public Sub New(poMarket As Price.IMarketConversion, poPrice As Price?)
        Market = poMarket
        Price = poPrice
    End Sub

    Public Overrides Function ToString() As String
        ' Without a market the raw price text is used; with neither a market nor a price, the
        ' result is empty.
        If Market IsNot Nothing Then
            Return DALLEDEX.Price.ToDisplay(Market, Price)
        ElseIf Price IsNot Nothing Then
            Return Price.ToString
        Else
            Return ""
        End If
    End Function

End Class
