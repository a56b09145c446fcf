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

#If FRONTEND_WHOLE Then
    ' Through the volume pad and the order parameter rules, which build once 019 builds whole
    ' (FRONTEND_WHOLE is then defined in VBTests.vbproj).

    ''' <summary>
    ''' The parameter buttons' rules: a checked alert leaves only the alert button; an order type
    ''' other than stop-limit takes no order link and no trailing; a market-on-close leaves the
    ''' activation button but no alert or GTC.
    ''' </summary>
    <Fact>
    Public Sub OrderParameters_ButtonsFollowAlertOrderTypeAndMarketOnClose()
        Dim loConfig As New OrderParameterConfig
        Assert.True(loConfig.IsOCOToolButtonEnabled() AndAlso loConfig.IsTrailingToolButtonEnabled() AndAlso loConfig.IsGTCToolButtonEnabled())

        loConfig.AlertsChecked = True
        Assert.True(loConfig.IsAlertsToolButtonEnabled())
        Assert.False(loConfig.IsOCOToolButtonEnabled() OrElse loConfig.IsOrderTypesToolButtonEnabled() OrElse loConfig.IsHeldToolButtonEnabled() OrElse loConfig.IsGTCToolButtonEnabled())

        loConfig.AlertsChecked = False
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.MarketIfTouched
        loConfig.PriceTypeChecked = True
        Assert.False(loConfig.IsOCOToolButtonEnabled() OrElse loConfig.IsTrailingToolButtonEnabled())
        Assert.True(loConfig.IsGTCToolButtonEnabled())
        loConfig.PriceTypeDisplayed = DALLEDEX.PriceType.StopLimit
        Assert.True(loConfig.IsOCOToolButtonEnabled())

        loConfig.ActivationCatagory = ActivationCatagoryType.MarketOnClose
        loConfig.ActivationChecked = True
        Assert.True(loConfig.IsHeldToolButtonEnabled())
        Assert.False(loConfig.IsAlertsToolButtonEnabled() OrElse loConfig.IsGTCToolButtonEnabled() OrElse loConfig.IsOCOToolButtonEnabled())
    End Sub

    ''' <summary>The pad keeps its click volumes and max show in the contract window's workspace node.</summary>
    <Fact>
    Public Sub VolumePad_VolumesRoundTripThroughTheWorkspace()
        Dim loDoc As New Xml.XmlDocument
        Dim loNode As Xml.XmlNode = loDoc.AppendChild(loDoc.CreateElement("Contract"))
        Using loPad As New VolumeButtons, loRestored As New VolumeButtons
            loPad.LeftVolume = 3
            loPad.RightVolume = 7
            loPad.MaxShow = 5
            loPad.SaveSettings(loNode)
            loRestored.LoadSettings(loNode)
            Assert.Equal(3, loRestored.LeftVolume)
            Assert.Equal(7, loRestored.RightVolume)
            Assert.Equal(5, loRestored.MaxShow)
        End Using
    End Sub
#End If

End Class
