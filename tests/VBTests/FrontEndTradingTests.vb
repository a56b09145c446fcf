Imports DALLEDEX.T4Screen2
Imports Xunit

''' <summary>
''' 019 (the front-end), trading windows: the order parameters a trading window's toolbar shares.
''' </summary>
Public Class FrontEndTradingTests

    ''' <summary>
    ''' Each change tells the toolbar at once; a batch between BeginUpdates and EndUpdates tells it
    ''' once, when RaiseConfigChanged ends the batch.
    ''' </summary>
    <Fact>
    Public Sub OrderParameters_ChangesAreToldAtOnceOrOncePerBatch()
        Dim loConfig As New OrderParameterConfig
        Dim liTold As Integer = 0
        AddHandler loConfig.ConfigurationChanged, Sub(s, e) liTold += 1

        loConfig.GTCChecked = True
        Assert.Equal(1, liTold)

        loConfig.BeginUpdates()
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.StopMarket
        loConfig.PriceTypeChecked = True
        loConfig.OrderLinkDisplayed = DALLEDEX.OrderLink.AutoOCO
        loConfig.EndUpdates()
        Assert.Equal(1, liTold)
        loConfig.RaiseConfigChanged()
        Assert.Equal(2, liTold)

        Assert.True(loConfig.GTCChecked)
        Assert.Equal(DALLEDEX.PriceType.StopMarket, loConfig.PriceTypeDisplayed)
        Assert.Equal(DALLEDEX.OrderLink.AutoOCO, loConfig.OrderLinkDisplayed)
    End Sub

End Class
