' Keeps one strategy's data ready for a grid row: it owns a StrategyItem, listens to its
' calculation, load, market-details and depth events, and raises Updated after refreshing DTE so
' subscribers can read the cells again through ToArray. UpdateStrategyItem replaces the item as a
' whole: it unhooks and disposes the old one, hooks a new one, adds the legs and then calls Init
' with the calculation timer given to the constructor. The row disposes the item it holds, but
' only drops its reference to the timer. ToArray builds a fixed 39-cell array whose positions are
' the columns, with the row itself last.
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.OptionStrategies

Namespace OptionStrategySolver2
Public Class StrategyItemGridRow
    Implements IDisposable

    ''' <summary>
    ''' Set once per row and put in cell 0, so the row keeps the same identity when
    ''' UpdateStrategyItem swaps in a new strategy item.
    ''' </summary>
    Public ReadOnly ID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Quantity, the edges and the last-trade fields are not set in this class; ToArray only copies
    ''' them into cells 3, 15, 17, 18 and 29 to 32.
    ''' </summary>
    Public Quantity As Integer
    Public DTE As Double

    Public BidEdge As Double?
    Public OfferEdge As Double?
    Public NetEdge As Double?

    Public LastTradePrice As Price?
    Public LastTradeVolume As Integer
    Public TTV As Integer
    Public LastTradeTime As HighResolutionDateTime
    ''' <summary>
    ''' Only passed to StrategyItem.Init in UpdateStrategyItem, and set to Nothing on Dispose.
    ''' </summary>
    Private moCalculationTimer As CalculationTimer
    ''' <summary>
    ''' The item created here is hooked by the constructor, but legs and Init come only from
    ''' UpdateStrategyItem, which works on a fresh instance.
    ''' </summary>
    Private moStrategyItem As New StrategyItem
    Friend ReadOnly Property StrategyItem As StrategyItem
        Get
            Return moStrategyItem
        End Get
    End Property

    ''' <summary>
    ''' The same four handlers are removed in Dispose and UpdateStrategyItem, so an event hooked
    ''' here must also be unhooked in both places.
    ''' </summary>
    Friend Sub New(oCalculationTimer As CalculationTimer)
        moCalculationTimer = oCalculationTimer
        AddHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
        AddHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
        AddHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
        AddHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes a second Dispose do nothing; handlers are removed before the item is
        ' disposed so it can no longer call back into this row.
        If Not Me.disposedValue Then
            If disposing Then
                If moStrategyItem IsNot Nothing Then
                    RemoveHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
                    RemoveHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
                    RemoveHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
                    RemoveHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate

                    moStrategyItem.Dispose()
                End If
            End If

            ' This runs even when disposing is False; the timer is not disposed, since the row
            ' does not own it.
            moCalculationTimer = Nothing
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Callback of the chart button placed in cell 36.
    ''' </summary>
    Private Sub OnClickContractWindow(ByVal state As Object)
        Try
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Callback of the "X" button placed in cell 37.
    ''' </summary>
    Private Sub OnRemoveLeg(ByVal state As Object)
        Try
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' oItems is set only after every cell is filled, so any exception while building the cells
    ''' makes this return Nothing.
    ''' </summary>
    Function ToArray() As Object()
        Dim oItems() As Object = Nothing
        Try
            ' Bounds 0 to 38 give 39 cells; each index is a fixed column, so inserting a cell
            ' shifts every later column.
            Dim oSplitItems(38) As Object
            oSplitItems(0) = ID
            ' The strategy's side (its template's bias) as a leg shows its side; none before it has legs.
            oSplitItems(1) = If(moStrategyItem Is Nothing OrElse moStrategyItem.Legs.Count = 0, Nothing, CObj(If(moStrategyItem.IsBuySideBias, BuySell.Buy, BuySell.Sell)))
            oSplitItems(2) = ""
            oSplitItems(3) = Quantity
            oSplitItems(4) = ""

            ' Without a market, the null-conditional cells (5, 8, 10, 12, 13) become Nothing,
            ' while cells 6, 11, 14 and 25 fall back to DateTime.MinValue or 0.
            oSplitItems(5) = moStrategyItem.Market?.Display.ExpiryDate
            oSplitItems(6) = If(moStrategyItem.Market Is Nothing, DateTime.MinValue, moStrategyItem.Market.LastTradingDate)

            oSplitItems(7) = DTE
            oSplitItems(8) = moStrategyItem.Market?.StrikeDetails.StrikePriceDisplay
            ' The strategy's type is its exchange name (Outright, Vertical, Generic...), where a leg shows call or put.
            oSplitItems(9) = If(moStrategyItem.Legs.Count = 0, Nothing, moStrategyItem.CMEName)
            oSplitItems(10) = moStrategyItem.Market?.Display.ShortDescription(False)
            oSplitItems(11) = If(moStrategyItem.Market Is Nothing, 0, moStrategyItem.Market.GetDepth.DisplayBestBid.Volume)
            oSplitItems(12) = moStrategyItem.Market?.GetDepth.DisplayBestBid.Price
            oSplitItems(13) = moStrategyItem.Market?.GetDepth.DisplayBestOffer.Price
            oSplitItems(14) = If(moStrategyItem.Market Is Nothing, 0, moStrategyItem.Market.GetDepth.DisplayBestOffer.Volume)
            oSplitItems(15) = BidEdge
            ' The theoretical value is rounded to the theo precision from the shared options
            ' settings, using the item's market conversion.
            oSplitItems(16) = Price.ToDisplayRounded(moStrategyItem.IMarketConversion, moStrategyItem.Theo, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
            oSplitItems(17) = OfferEdge
            oSplitItems(18) = NetEdge
            oSplitItems(19) = moStrategyItem?.Delta
            oSplitItems(20) = moStrategyItem?.Vega
            oSplitItems(21) = moStrategyItem?.Gamma
            oSplitItems(22) = moStrategyItem?.Theta
            oSplitItems(23) = moStrategyItem?.WeightedDelta
            oSplitItems(24) = moStrategyItem?.VegaDollars
            ' Theta is turned into cash through the market, a missing result becomes 0 via
            ' GetValueOrDefault, and it is rounded to a whole number.
            oSplitItems(25) = If(moStrategyItem.Market Is Nothing, 0D, System.Math.Round(Price.ToCash(moStrategyItem.Market, moStrategyItem.Theta).GetValueOrDefault))
            oSplitItems(26) = moStrategyItem?.OEV
            oSplitItems(27) = moStrategyItem?.OEG
            oSplitItems(28) = moStrategyItem?.OET
            oSplitItems(29) = LastTradePrice
            oSplitItems(30) = LastTradeVolume
            oSplitItems(31) = TTV
            oSplitItems(32) = LastTradeTime
            oSplitItems(33) = moStrategyItem?.DebitCredit
            ' Without legs, the name and exchange-name cells are empty strings rather than
            ' Nothing.
            oSplitItems(34) = If(moStrategyItem.Legs.Count = 0, "", moStrategyItem.Name)
            oSplitItems(35) = If(moStrategyItem.Legs.Count = 0, "", moStrategyItem.CMEName)
            oSplitItems(36) = New ButtonValue(APIPlus.Resources.GetImage(PngResource.Chart), AddressOf OnClickContractWindow, Nothing)
            oSplitItems(37) = New ButtonValue("X", AddressOf OnRemoveLeg, Nothing)

            ' The row object itself sits in the last cell, so a holder of the array can reach the
            ' row.
            oSplitItems(38) = Me

            oItems = oSplitItems

        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
        Return oItems
    End Function

    ''' <summary>
    ''' Raised (on the calculation timer's or the market's thread) when the strategy's data changed: its legs
    ''' loaded, its market, its depth or a calculation; the row's cells (ToArray) are to be shown again.
    ''' </summary>
    Public Event Updated As EventHandler

    ''' <summary>The row takes the strategy's days to expiry (its nearest leg's) and raises Updated.</summary>
    Private Sub RaiseUpdated()
        ' DTE is refreshed before the event, so a handler that calls ToArray sees a current cell
        ' 7; a missing DTE becomes 0.
        DTE = moStrategyItem.DTE.GetValueOrDefault()
        RaiseEvent Updated(Me, System.EventArgs.Empty)
    End Sub

    Private Sub moStrategyItem_CalculationUpdate(sender As Object, e As System.EventArgs)
        ' Each handler traces exceptions, including ones thrown by Updated subscribers, instead of
        ' letting them reach the code that raised the StrategyItem event.
        Try
            RaiseUpdated()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moStrategyItem_Loaded(sender As Object, e As System.EventArgs)
        Try
            RaiseUpdated()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Private Sub moStrategyItem_NewMarketDetails(sender As Object, e As System.EventArgs)
        Try
            RaiseUpdated()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' The depth argument is not used; every one of the four events triggers the same refresh.
    ''' </summary>
    Private Sub moStrategyItem_StrategyMarketDepthUpdate(sender As Object, poDepth As MarketDepth)
        Try
            RaiseUpdated()
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub UpdateStrategyItem(oStrategyLegs As List(Of StrategyLegBase))
        Try
            ' The old item is unhooked before it is disposed, so late events from it no longer
            ' update this row.
            If moStrategyItem IsNot Nothing Then
                RemoveHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
                RemoveHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
                RemoveHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
                RemoveHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate
                moStrategyItem.Dispose()
            End If
            moStrategyItem = New StrategyItem
            AddHandler moStrategyItem.CalculationUpdate, AddressOf moStrategyItem_CalculationUpdate
            AddHandler moStrategyItem.Loaded, AddressOf moStrategyItem_Loaded
            AddHandler moStrategyItem.NewMarketDetails, AddressOf moStrategyItem_NewMarketDetails
            AddHandler moStrategyItem.StrategyMarketDepthUpdate, AddressOf moStrategyItem_StrategyMarketDepthUpdate
            ' Legs are added before Init, and Init gets the shared calculation timer with False.
            moStrategyItem.AddLegs(oStrategyLegs)
            moStrategyItem.Init(moCalculationTimer, False)
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub
End Class
End Namespace
