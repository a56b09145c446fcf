Imports DALLEDEX
Imports DALLEDEX.APIPlus
Imports Xunit

''' <summary>
''' 012 (DALLEDEX.APIPlus, the client API): the market rules the API and the front-end share.
''' </summary>
Public Class APIPlusTests

    <Fact>
    Public Sub GetExpiryDate_CodeFormGivesMonthCodeAndYear()
        Assert.Equal("Z24", MarketUtil.GetExpiryDate(20241220, ExpiryDisplayMode.Code))
        ' A month contract (day 00 or yyyymm) and a January expiry.
        Assert.Equal("F25", MarketUtil.GetExpiryDate(20250100, ExpiryDisplayMode.Code))
        Assert.Equal("M27", MarketUtil.GetExpiryDate(202706, ExpiryDisplayMode.Code))
        Assert.Equal("", MarketUtil.GetExpiryDate(0, ExpiryDisplayMode.Code))
    End Sub

    <Fact>
    Public Sub DepthSubscribeAtLeast_KeepsACurrentFeedThatAlreadyCarriesTrades()
        ' Trades asked for while subscribed to book and trades: nothing to change.
        Assert.Equal(DepthBuffer.Book_Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Trades, DepthBuffer.Book_Trades))
        ' Not subscribed: the requirement is what gets subscribed.
        Assert.Equal(DepthBuffer.Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Trades, DepthBuffer.None))
        ' A trades-only feed does not give a book.
        Assert.Equal(DepthBuffer.Book_Trades, MarketUtil.DepthSubscribeAtLeast(DepthBuffer.Book_Trades, DepthBuffer.Trades))
        Assert.Equal(DepthLevels.All, MarketUtil.DepthSubscribeAtLeast(DepthLevels.Level1, DepthLevels.All))
    End Sub

    <Fact>
    Public Sub IsEMiniContract_ReadsTheDescriptionInEitherSpelling()
        Assert.True(MarketUtil.IsEMiniContract("E-mini S&P 500"))
        Assert.True(MarketUtil.IsEMiniContract("Emini Nasdaq"))
        Assert.False(MarketUtil.IsEMiniContract("Crude Oil"))
        Assert.False(MarketUtil.IsEMiniContract(Nothing))
    End Sub

End Class
