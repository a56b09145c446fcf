''' <summary>
''' Provides access to market settlement, volume and open interest information.
''' </summary>
Public Class MarketSettlement
    Private moHost As Host
    Private moMarket As Market
    Private moSettlement As DALLEDEX.Messages.MsgMarketSettlementD

    ''' <summary>
    ''' The <see cref="Host"/>, which provides the overall connection and subscription to market data.
    ''' </summary>
    ''' <value>Host</value>
    Public ReadOnly Property Host As Host
        Get
            Return moHost
        End Get
    End Property

    ''' <summary>
    ''' The <see cref="Market"/> for which the settlement, volume and open interest information are provided.
    ''' </summary>
    Public ReadOnly Property Market As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' The latest market settlement message
    ''' </summary>
    Friend ReadOnly Property MsgMarketSettlement() As DALLEDEX.Messages.MsgMarketSettlementD
        Get
            Return moSettlement
        End Get
    End Property

    ''' <summary>
    ''' The last settlement price.
    ''' </summary>
    Public ReadOnly Property Price As Price?
        Get
            ' A default Date has zero ticks, which means no settlement has been received yet.
            ' Nothing is returned rather than whatever default price the message holds.
            If moSettlement.SettlementTime.Ticks > 0 Then
                Return moSettlement.SettlementPrice
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the last settlement price.
    ''' </summary>
    Public ReadOnly Property Time() As Date
        Get
            Return moSettlement.SettlementTime
        End Get
    End Property

    ''' <summary>
    ''' The trading date of the last settlement price.
    ''' </summary>
    Public ReadOnly Property SettlementTradeDate() As Date
        Get
            Return moSettlement.SettlementTradeDate
        End Get
    End Property

    ''' <summary>
    ''' The end of day settlement price.
    ''' </summary>
    Public ReadOnly Property HeldPrice As Price?
        Get
            If moSettlement.SettlementHeldTime.Ticks > 0 Then
                Return moSettlement.SettlementHeldPrice
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the end of day settlement price.
    ''' </summary>
    Public ReadOnly Property HeldTime() As Date
        Get
            Return moSettlement.SettlementHeldTime
        End Get
    End Property

    ''' <summary>
    ''' Determines if the open interest changed from the previous.
    ''' </summary>
    Public ReadOnly Property OpenInterestChanged() As Boolean
        Get
            Return moSettlement.OpenInterestChanged
        End Get
    End Property

    ''' <summary>
    ''' The current open interest.
    ''' </summary>
    Public ReadOnly Property OpenInterest() As Integer
        Get
            Return moSettlement.OpenInterest
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the current open interest.
    ''' </summary>
    Public ReadOnly Property OpenInterestTime() As DateTime
        Get
            Return moSettlement.OpenInterestTime
        End Get
    End Property

    ''' <summary>
    ''' The trade date of the current open interest.
    ''' </summary>
    Public ReadOnly Property OpenInterestTradeDate() As DateTime
        Get
            Return moSettlement.OpenInterestTradeDate
        End Get
    End Property

    ''' <summary>
    ''' The previous day open interest.
    ''' </summary>
    Public ReadOnly Property PrevOpenInterest() As Integer
        Get
            Return moSettlement.PrevOpenInterest
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the previous day open interest.
    ''' </summary>
    Public ReadOnly Property PrevOpenInterestTime() As DateTime
        Get
            Return moSettlement.PrevOpenInterestTime
        End Get
    End Property

    ''' <summary>
    ''' The trade date of the previous day open interest.
    ''' </summary>
    Public ReadOnly Property PrevOpenInterestTradeDate() As DateTime
        Get
            Return moSettlement.PrevOpenInterestTradeDate
        End Get
    End Property

    ''' <summary>
    ''' The current cleared volume.
    ''' </summary>
    Public ReadOnly Property ClearedVolume() As Integer
        Get
            Return moSettlement.ClearedVolume
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the current cleared volume.
    ''' </summary>
    Public ReadOnly Property ClearedVolumeTime() As DateTime
        Get
            Return moSettlement.ClearedVolumeTime
        End Get
    End Property

    ''' <summary>
    ''' The trade date of the current cleared volume.
    ''' </summary>
    Public ReadOnly Property ClearedVolumeTradeDate() As DateTime
        Get
            Return moSettlement.ClearedVolumeTradeDate
        End Get
    End Property

    ''' <summary>
    ''' The current volume weighted average price.
    ''' </summary>
    Public ReadOnly Property VWAPrice() As Price?
        Get
            Return moSettlement.VWAPrice
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the current volume weighted average price.
    ''' </summary>
    Public ReadOnly Property VWAPTime() As DateTime
        Get
            Return moSettlement.VWAPTime
        End Get
    End Property

    ''' <summary>
    ''' The trade date of the current volume weighted average price.
    ''' </summary>
    Public ReadOnly Property VWAPTradeDate() As DateTime
        Get
            Return moSettlement.VWAPTradeDate
        End Get
    End Property

    ''' <summary>
    ''' The implied settlement price.
    ''' </summary>
    Public ReadOnly Property ImpliedPrice As Price?
        Get
            If moSettlement.ImpliedTime.Ticks > 0 Then
                Return moSettlement.ImpliedPrice
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The date and time of the implied settlement price.
    ''' </summary>
    Public ReadOnly Property ImpliedTime() As Date
        Get
            Return moSettlement.ImpliedTime
        End Get
    End Property

    ''' <summary>
    ''' The implied end of day settlement price.
    ''' </summary>
    Public ReadOnly Property ImpliedHeldPrice As Price?
        Get
            ' The held implied price has no time of its own, so it is gated on the same
            ' ImpliedTime as the session implied price.
            If moSettlement.ImpliedTime.Ticks > 0 Then
                Return moSettlement.ImpliedHeldPrice
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The display formatted current open interest.
    ''' </summary>
    Public ReadOnly Property DisplayOpenInterest() As String
        Get
            ' -1 means no value has been received, and it displays as an empty string rather
            ' than "-1".
            If OpenInterest <> -1 Then
                Return OpenInterest.ToString()
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The display formatted current cleared volume.
    ''' </summary>
    Public ReadOnly Property DisplayClearedVolume() As String
        Get
            ' -1 means no value has been received, and it displays as an empty string.
            If ClearedVolume <> -1 Then
                Return ClearedVolume.ToString()
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The display formatted current volume weighted average price.
    ''' </summary>
    Public ReadOnly Property DisplayVWAP() As String
        Get
            Return DALLEDEX.Price.ToDisplay(moMarket, VWAPrice)
        End Get
    End Property

    ''' <summary>
    ''' The current settlement price. Will use held settlement based on <see cref="Settings.UseHeldSettlement" />. Will use implied settlement based on <see cref="Settings.UseImpliedSettlement" />.
    ''' </summary>
    Public ReadOnly Property DisplaySettlement As Price?
        Get
            ' An implied price overrides the real one only once an implied time has arrived.
            ' UseHeldSettlement then chooses between the held and the session price, so there
            ' are four possible outcomes.
            If moHost.Settings.UseHeldSettlement Then
                If moHost.Settings.UseImpliedSettlement AndAlso ImpliedTime.Ticks > 0 Then
                    Return ImpliedHeldPrice
                Else
                    Return HeldPrice
                End If
            Else
                If moHost.Settings.UseImpliedSettlement AndAlso ImpliedTime.Ticks > 0 Then
                    Return ImpliedPrice
                Else
                    Return Price
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The current settlement price.
    ''' Will use held settlement based on <see cref="Settings.UseHeldSettlement" />.
    ''' Will use implied settlement based on <see cref="Settings.UseImpliedSettlement" />.
    ''' For held settlement this is based on <see cref="HeldPrice" />.
    ''' </summary>
    Public ReadOnly Property DisplayHeldSettlement() As Price?
        Get
            If moHost.Settings.UseImpliedSettlement AndAlso ImpliedTime.Ticks > 0 Then
                Return ImpliedHeldPrice
            Else
                Return HeldPrice
            End If

        End Get
    End Property

    ''' <summary>
    ''' The current settlement price.
    ''' </summary>
    Public ReadOnly Property DisplaySessionSettlement() As Price?
        Get
            If moHost.Settings.UseImpliedSettlement AndAlso ImpliedTime.Ticks > 0 Then
                Return ImpliedPrice
            Else
                Return Price
            End If

        End Get
    End Property

    ''' <summary>
    ''' The current settlement price.
    ''' Will use held settlement based on <see cref="Settings.UseHeldSettlement" />.
    ''' Will use implied settlement based on <see cref="Settings.UseImpliedSettlement" />.
    ''' </summary>
    Public ReadOnly Property DisplayLastSettlement() As String
        Get
            Return DALLEDEX.Price.ToDisplay(moMarket, DisplaySettlement)
        End Get
    End Property

    ''' <summary>
    ''' Last/Current settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplayLastSettlementPrice() As String
        Get
            Return DALLEDEX.Price.ToDisplay(moMarket, DisplaySettlement)
        End Get
    End Property

    ''' <summary>
    ''' Last/Current settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplayLastSettlementDecimal() As String
        Get
            ' Nullable ToString gives an empty string when there is no settlement.
            Return DisplaySettlement.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Last held settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplayHeldSettlementPrice() As String
        Get
            Return DALLEDEX.Price.ToDisplay(moMarket, DisplayHeldSettlement)
        End Get
    End Property

    ''' <summary>
    ''' Last held settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplayHeldSettlementDecimal() As String
        Get
            Return DisplayHeldSettlement.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Last settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplaySessionSettlementPrice() As String
        Get
            Return DALLEDEX.Price.ToDisplay(moMarket, DisplaySessionSettlement)
        End Get
    End Property

    ''' <summary>
    ''' Last settlement price as <c>String</c>.
    ''' </summary>
    Public ReadOnly Property DisplaySessionSettlementDecimal() As String
        Get
            Return DisplaySessionSettlement.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Settlement change from previous close.
    ''' </summary>
    Public ReadOnly Property SettleChangePrice() As Price?
        Get
            ' With the lifted nullable operator, the result is Nothing if either settlement is
            ' Nothing. The session settlement is subtracted from the held one, so a held price
            ' above the session price is positive.
            Return DisplayHeldSettlement - DisplaySessionSettlement
        End Get
    End Property

    ''' <summary>
    ''' Settlement change from previous close as a percentage as <c>Decimal</c>.
    ''' </summary>
    Public ReadOnly Property SettleChangePercent() As Decimal
        Get
            Dim lHeld = DisplayHeldSettlement
            Dim lSettle = DisplaySessionSettlement
            Dim lChange = lHeld - lSettle
            ' A zero or missing session settlement gives 0 rather than dividing by zero. A
            ' missing change counts as 0. Dividing by the absolute value keeps the sign of the
            ' change. For example, held 101.5 and session 100 give 1.5, and held -1 and
            ' session -2 give +50.
            Return If(lSettle.GetValueOrDefault <> 0.0, CDec(lChange.GetValueOrDefault / DALLEDEX.Price.Abs(lSettle.GetValueOrDefault) * 100.0), 0.0D)
        End Get
    End Property

    ''' <summary>
    ''' Creates a <see cref="MarketSettlement" /> with the incoming market settlement data provided.
    ''' </summary>
    ''' <param name="poHost">The <see cref="Host" /> for this market settlement.</param>
    ''' <param name="poMarket">The <see cref="Market" /> for this market settlement.</param>
    ''' <param name="poSettlement">The <see cref="Messages.MsgMarketSettlementD" /> data for the market.</param>
    Friend Sub New(poHost As Host, poMarket As Market, poSettlement As DALLEDEX.Messages.MsgMarketSettlementD)
        moHost = poHost
        moMarket = poMarket
        moSettlement = poSettlement
    End Sub

    ''' <summary>
    ''' Creates a <see cref="MarketSettlement" /> with <see cref="Messages.MsgMarketSettlementD" /> provided.
    ''' </summary>
    ''' <param name="poHost">The <see cref="Host" /> for this market settlement.</param>
    ''' <param name="poMarket">The <see cref="Market" /> for this market settlement.</param>
    Friend Sub New(poHost As Host, poMarket As Market)
        moHost = poHost
        moMarket = poMarket
        ' Starts from an empty message, so every time field has zero ticks and the nullable
        ' prices above return Nothing until data arrives.
        moSettlement = New Messages.MsgMarketSettlementD
    End Sub

    ''' <summary>
    ''' Builds a new settlement from the previous one plus a contract snapshot entry.
    ''' </summary>
    Friend Sub New(poSettlement As MarketSettlement, poMessage As DALLEDEX.Messages.MsgContractSnapshotResponseD, poItem As DALLEDEX.Messages.MsgContractSnapshotResponseD.Market)
        moHost = poSettlement.moHost
        moMarket = poSettlement.moMarket
        moSettlement = New Messages.MsgMarketSettlementD(poSettlement.moSettlement)

        ' Each Include flag overwrites one group of fields. Groups not flagged keep the values
        ' this constructor took from the previous settlement, so a partial snapshot never
        ' blanks out data it did not carry.
        If poMessage.Include.HasFlag(SnapshotInclude.Settlement) Then
            moSettlement.SettlementPrice = poItem.SettlementPrice
            moSettlement.SettlementTime = poItem.SettlementTime
            moSettlement.SettlementTradeDate = poItem.SettlementTradeDate
            moSettlement.SettlementHeldPrice = poItem.SettlementHeldPrice
            moSettlement.SettlementHeldTime = poItem.SettlementHeldTime
            moSettlement.SettlementHeldTradeDate = poItem.SettlementHeldTradeDate
        End If

        If poMessage.Include.HasFlag(SnapshotInclude.OpenInterest) Then
            moSettlement.OpenInterest = poItem.OpenInterest
            moSettlement.OpenInterestTime = poItem.OpenInterestTime
            moSettlement.OpenInterestTradeDate = poItem.OpenInterestTradeDate
            moSettlement.PrevOpenInterest = poItem.PrevOpenInterest
            moSettlement.PrevOpenInterestTime = poItem.PrevOpenInterestTime
            moSettlement.PrevOpenInterestTradeDate = poItem.PrevOpenInterestTradeDate
        End If

        If poMessage.Include.HasFlag(SnapshotInclude.Volume) Then
            moSettlement.ClearedVolume = poItem.ClearedVolume
            moSettlement.ClearedVolumeTime = poItem.ClearedVolumeTime
            moSettlement.ClearedVolumeTradeDate = poItem.ClearedVolumeTradeDate
        End If
    End Sub

    ''' <summary>
    ''' Builds a new settlement from the previous one plus a single trade-feed item.
    ''' </summary>
    Friend Sub New(poSettlement As MarketSettlement, poItem As DALLEDEX.Messages.MsgContractTradeD2.Item)
        moHost = poSettlement.moHost
        moMarket = poSettlement.moMarket
        moSettlement = New Messages.MsgMarketSettlementD(poSettlement.moSettlement)

        ' One trade item updates exactly one group of fields. Item types not listed here leave
        ' the settlement as built from the previous one.
        Select Case poItem.Type
            Case DALLEDEX.Messages.MsgContractTradeD2.ItemType.Settlement
                With DirectCast(poItem, DALLEDEX.Messages.MsgContractTradeD2.Settlement)
                    moSettlement.SettlementTime = .Time
                    moSettlement.SettlementTradeDate = .TradeDate
                    moSettlement.SettlementPrice = .Price
                End With
            Case DALLEDEX.Messages.MsgContractTradeD2.ItemType.HeldSettlement
                With DirectCast(poItem, DALLEDEX.Messages.MsgContractTradeD2.HeldSettlement)
                    moSettlement.SettlementHeldTime = .Time
                    moSettlement.SettlementHeldTradeDate = .TradeDate
                    moSettlement.SettlementHeldPrice = .Price
                End With
            Case DALLEDEX.Messages.MsgContractTradeD2.ItemType.ClearedVolume
                With DirectCast(poItem, DALLEDEX.Messages.MsgContractTradeD2.ClearedVolume)
                    moSettlement.ClearedVolumeTime = .Time
                    moSettlement.ClearedVolumeTradeDate = .TradeDate
                    moSettlement.ClearedVolume = .ClearedVolume
                End With
            Case DALLEDEX.Messages.MsgContractTradeD2.ItemType.OpenInterest
                With DirectCast(poItem, DALLEDEX.Messages.MsgContractTradeD2.OpenInterest)
                    moSettlement.OpenInterestTime = .Time
                    moSettlement.OpenInterestTradeDate = .TradeDate
                    moSettlement.OpenInterest = .OpenInterest
                End With
            Case DALLEDEX.Messages.MsgContractTradeD2.ItemType.PrevOpenInterest
                With DirectCast(poItem, DALLEDEX.Messages.MsgContractTradeD2.PrevOpenInterest)
                    moSettlement.PrevOpenInterestTime = .Time
                    moSettlement.PrevOpenInterestTradeDate = .TradeDate
                    ' The PrevOpenInterest item carries its value in a field named
                    ' OpenInterest, but it is stored as the previous-day figure here, not the
                    ' current one.
                    moSettlement.PrevOpenInterest = .OpenInterest
                End With
        End Select
    End Sub

End Class
