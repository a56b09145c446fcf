' Tracks the at-the-money cash price and the time in days for one volatility profile's expiry, and
' tells listeners when these or related inputs change. Init binds the handler to a profile and
' wires the contract, shared-settings and static-price events. With no timer, Init calculates at
' once; with a timer, the work waits for the ticks. Subscribe then hooks the underlying market's
' depth and settlement feeds and requests level-1 depth. Most handlers set change flags and, in
' timer mode, only mark a calculation as required; each tick runs Calculate when marked and raises
' Changed when it reports a change. Dispose unsubscribes and unhooks everything.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath
Imports T4.Serialization
Imports DALLEDEX.T4Screen2.OptionSheet.EventArgs
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet
    ''' <summary>
    ''' core dynamic data handler (either useable in a strand-out or strand-in window)
    ''' </summary>
    Class DynamicDataHandler
        Implements IDisposable

        ''' <summary>
        ''' Forwards the underlying's depth updates unchanged; raised only in timer mode, since the
        ''' market handlers are hooked only when a timer exists.
        ''' </summary>
        Public Event UnderlyingMarketDepthUpdate(ByVal poMarket As ReferenceMarket, ByVal poDepth As MarketDepth)
        Public Event UnderlyingMarketSettlement(ByVal poMarket As ReferenceMarket, ByVal poSettle As MarketSettlement)

        Public Event Tick(ByVal sender As Object, ByVal e As DynamicDataChangedEventArgs)
        ''' <summary>
        ''' Raised only when Calculate returns args whose Changed is set, either directly from a
        ''' handler (no timer) or from the timer tick.
        ''' </summary>
        Public Event Changed(ByVal sender As Object, ByVal e As DynamicDataChangedEventArgs) 'different from tick which always fires, this one checks for changes.

        ''' <summary>
        ''' In timer mode, handlers set this flag and the next tick consumes it; without a timer,
        ''' handlers call Calculate themselves instead.
        ''' </summary>
        Private mblnCalculationRequired As Boolean = False 'calculations could be done when a change happen on the underlying
        ''' <summary>
        ''' The series, shared-settings, settlement and static-price flags accumulate between
        ''' calculations and are copied into the event args, then cleared together.
        ''' </summary>
        Private mblnSeriesChanged As Boolean = False 'series volatility change could happen on the expiry level
        Private mblnSharedSettingsChanged As Boolean = False 'shared settings could change the time to expiry calc type
        Private mblnSettlementChanged As Boolean = False
        Private mblnUserStaticPriceChanged As Boolean = False
        Private mbIsDisposed As Boolean = False 'set to true when disposed called
        Private moEvents As New ComponentModel.EventHandlerList 'used to handle the disposal of the events

        ''' <summary>
        ''' Overwritten by Init and passed to the ATM price lookup in Calculate.
        ''' </summary>
        Private meFuturesPriceCalculationScope As FuturesPriceCalculationScopeType = FuturesPriceCalculationScopeType.Expire
        ''' <summary>
        ''' Nullable so "no price yet" is distinct from zero; Calculate replaces it only with a new
        ''' value that has a value, so the last known ATM survives a lookup returning Nothing.
        ''' </summary>
        Private mdblAtTheMoneyCash As Double? = Nothing 'could changed with settlement prices
        Private mblnApplyFirstCenter As Boolean = False
        ''' <summary>
        ''' Updated only when the model returns a value, just like the ATM cash.
        ''' </summary>
        Private mdblTimeInDays As Double? = Nothing 'required for normals
        Private moCalculationTimer As CalculationTimer
        Private mblnHasResults As Boolean = False
        Private moProfile As VolatilityProfileBase 'in use global series profile
        Private moContractExpiry As ContractExpiry = Nothing
        Private moUnderlyingMarket As Market = Nothing ''needed to recover the market object in the formulas callback (market.security, via ReferenceSecurity. ReferenceSecurity isnt enough, we need all bid/ask...)
        Private mbIsSubscribed As Boolean = False

        ''' <summary>
        ''' initialize the object
        ''' </summary>
        ''' <param name="profile"> in global series profile</param>
        ''' <param name="futurespricecalculationscope"></param>
        ''' <remarks></remarks>
        Public Sub Init(profile As VolatilityProfileBase, futurespricecalculationscope As FuturesPriceCalculationScopeType, ByVal timer As CalculationTimer)
            ' Errors are traced and swallowed, so a failing Init gives the caller no exception and
            ' may leave the old or partly set state.
            Try
                If profile Is Nothing Then Throw New System.Exception("DynamicDataHandler::Init profile cannot be nothing")

                meFuturesPriceCalculationScope = futurespricecalculationscope

                ' Init can be called again to rebind to another profile, so handlers on the
                ' previous expiry's contract are detached first to avoid duplicate subscriptions.
                If moContractExpiry IsNot Nothing Then
                    With moContractExpiry
                        RemoveHandler .Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                        RemoveHandler .Contract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                        RemoveHandler .Contract.ContractSeriesCheckInUse, AddressOf ContractSeriesCheckInUseHandler
                        RemoveHandler .Contract.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
                    End With
                End If
                If GlobalCore IsNot Nothing AndAlso GlobalCore.Host IsNot Nothing AndAlso GlobalCore.Host.MarketData IsNot Nothing Then
                    RemoveHandler GlobalCore.Host.MarketData.Markets.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
                End If
                If SharedSettingsHost.HasInstance() = True Then
                    RemoveHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
                End If
                ' Runs while the old timer and market are still in the fields, so their hooks and
                ' depth subscription are released before being replaced.
                Unsubscribe()

                moCalculationTimer = Nothing
                moProfile = profile 'in use series profile
                moProfile.TryGetContractExpiry(moContractExpiry)
                moProfile.TryGetUnderlyingMarket(moUnderlyingMarket)

                ' A freshly bound profile has no results until a calculation reports a change.
                mblnHasResults = False

                ' Contract, settings and static-price events are wired only when the profile
                ' yields an expiry.
                If moContractExpiry IsNot Nothing Then
                    With moContractExpiry
                        AddHandler .Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                        AddHandler .Contract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                        AddHandler .Contract.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
                    End With
                    ' Unlike the guarded removals above, these additions assume the shared
                    ' settings host and the market data host exist whenever an expiry is found.
                    AddHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
                    AddHandler GlobalCore.Host.MarketData.Markets.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
                End If

                ' The timer is stored here, but its Tick is not hooked until Subscribe runs.
                moCalculationTimer = timer
                ' Without a shared timer, calculate immediately so the ATM values are available
                ' right after Init.
                If moCalculationTimer Is Nothing Then
                    Dim oArgs = Calculate()
                    If oArgs.Changed Then
                        RaiseEvent Changed(Me, oArgs)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Sub Subscribe()
            Try
                ' Repeated calls do nothing while subscribed, and nothing is subscribed until the
                ' profile has supplied an underlying market.
                If Not mbIsSubscribed AndAlso moUnderlyingMarket IsNot Nothing Then
                    If moCalculationTimer IsNot Nothing Then
                        AddHandler moCalculationTimer.Tick, AddressOf moCalculationTimer_Tick
                    End If

                    ' Auto series need skew data, so this handler both requests skew and answers
                    ' the contract's later checks on whether the subscription is still needed.
                    If moProfile IsNot Nothing AndAlso moProfile.Series.IsAuto Then
                        AddHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
                        moProfile.Series.Contract.SubscribeSkew()
                    End If
                    ' Market feeds are hooked only in timer mode, because those handlers just set
                    ' flags for the tick to consume.
                    If moCalculationTimer IsNot Nothing Then
                        AddHandler moUnderlyingMarket.Reference.MarketDepthUpdate, AddressOf moUnderlyingMarket_MarketDepthUpdate
                        AddHandler moUnderlyingMarket.Reference.MarketSettlement, AddressOf moUnderlyingMarket_MarketSettlement
                        AddHandler moUnderlyingMarket.Reference.MarketCheckSubscription, AddressOf moUnderlyingMarket_MarketCheckSubscription

                        ' Depth buffer comes from global settings, while the level is fixed at
                        ' level 1.
                        moUnderlyingMarket.Reference.DepthSubscribe(GlobalCore.Settings.GlobalSettings.DepthBuffer, DepthLevels.Level1)
                        ' Forces the first tick after subscribing to calculate, even if no market
                        ' update has arrived yet.
                        mblnCalculationRequired = True
                    End If
                    mbIsSubscribed = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Can be called repeatedly; removing a handler that is not attached has no effect.
        ''' </summary>
        Public Sub Unsubscribe()
            Try
                'kill active procs
                If moCalculationTimer IsNot Nothing Then
                    RemoveHandler moCalculationTimer.Tick, AddressOf moCalculationTimer_Tick 'remove the formulas callback
                End If
                If moUnderlyingMarket IsNot Nothing Then
                    RemoveHandler moUnderlyingMarket.Reference.MarketDepthUpdate, AddressOf moUnderlyingMarket_MarketDepthUpdate
                    RemoveHandler moUnderlyingMarket.Reference.MarketSettlement, AddressOf moUnderlyingMarket_MarketSettlement
                    RemoveHandler moUnderlyingMarket.Reference.MarketCheckSubscription, AddressOf moUnderlyingMarket_MarketCheckSubscription

                    'on unsubscribe just remove last depth subscription
                    moUnderlyingMarket.Reference.DepthSubscribe(DepthBuffer.None, DepthLevels.Level1)

                End If
                ' Skew hook and subscription are released whenever an expiry and a profile exist,
                ' whether or not the series is auto.
                If moContractExpiry IsNot Nothing AndAlso moProfile IsNot Nothing Then
                    RemoveHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf ContractSkewSubscriptionNeeded
                    moProfile.Series.Contract.UnsubscribeSkew()
                End If
                mbIsSubscribed = False

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public ReadOnly Property IsSubscribed As Boolean
            Get
                Return mbIsSubscribed
            End Get
        End Property

        Public ReadOnly Property AtTheMoneyCash As Double?
            Get
                Return mdblAtTheMoneyCash
            End Get
        End Property

        ''' <summary>
        ''' Derived on each read from the strike group closest to the ATM cash; Nothing when there
        ''' is no ATM cash, no expiry or no strike group.
        ''' </summary>
        Public ReadOnly Property AtTheMoneyStrikeCash As Double?
            Get
                Dim dblStrikecash As Double? = Nothing
                TryGetATMStrikeCash(dblStrikecash)
                Return dblStrikecash
            End Get
        End Property

        Public ReadOnly Property HasResults() As Boolean
            Get
                Return mblnHasResults
            End Get
        End Property

        Public ReadOnly Property Profile() As VolatilityProfileBase
            Get
                Return moProfile
            End Get
        End Property

        Public ReadOnly Property ContractExpiry() As ContractExpiry
            Get
                Return moContractExpiry
            End Get
        End Property


        Private Sub MarketUserStaticPriceChangeHandler(ByVal poMarket As Market)
            If mbIsDisposed Then Return
            ' Reacts only when the changed market is the very same object as this handler's
            ' underlying.
            If (poMarket IsNot Nothing) AndAlso (poMarket Is moUnderlyingMarket) AndAlso (moProfile IsNot Nothing) Then
                mblnUserStaticPriceChanged = True
                If moCalculationTimer Is Nothing Then
                    Dim oArgs = Calculate()
                    If oArgs.Changed Then
                        RaiseEvent Changed(Me, oArgs)
                    End If
                Else
                    mblnCalculationRequired = True
                End If
            End If
        End Sub


        Private Sub ContractSeriesChangedHandler(contract As Contract, e As ContractSeriesChangedEventArgs)
            ' Only trade-profile changes matter; the profile is reloaded for this expiry date from
            ' the trade series, falling back to the empty series when the trade series has none.
            If mbIsDisposed OrElse e.ProfileUse <> ProfileUseType.Trade Then Return
            If contract.TradeSeries.TryGetProfile(ContractExpiry.ExpiryDate, moProfile) = False Then
                contract.EmptySeries.TryGetProfile(ContractExpiry.ExpiryDate, moProfile)
            End If

            mblnSeriesChanged = True
            If moCalculationTimer Is Nothing Then

                Dim oArgs = Calculate()
                If oArgs.Changed Then
                    RaiseEvent Changed(Me, oArgs)
                End If
            Else
                mblnCalculationRequired = True
            End If
        End Sub

        ''' <summary>
        ''' the 5 triggers for a strand out : underlying update (volatility screen), series update (all screen), 
        ''' expiry date change (where series is coming from global series), config expiry calc change (normals), target expiration for the pricing
        ''' and shared settings changed, event this is a pain since here its always considering the first entry as the strand's creator (an may changed based on content).
        ''' </summary>
        Private Sub ContractSeriesUpdateHandler(contract As Contract, series As ModelSeriesBase)
            ' Ignores updates to any series other than the one behind the current profile.
            If mbIsDisposed OrElse moProfile Is Nothing OrElse (Not moProfile.Series Is series) Then Return

            mblnSeriesChanged = True
            ' Never calculates directly, even without a timer; in that case the pending series
            ' flag is reported by the next Calculate that another trigger runs.
            mblnCalculationRequired = True

        End Sub

        Private Sub ContractSkewSubscriptionNeeded(contract As Contract, ByRef subscribe As Boolean)
            ' Acts as a vote passed by reference: it only ever sets True, so another listener's
            ' True is never cleared.
            If moProfile IsNot Nothing AndAlso moProfile.Series.IsAuto Then
                subscribe = True
            End If
        End Sub

        Private Sub ContractUserDataUpdateHandler(ByVal contract As Contract)
            If mbIsDisposed Then Return

            ' Any user-data change on the contract is reported as a series change, but only once
            ' an underlying market is known.
            If moUnderlyingMarket IsNot Nothing Then
                mblnSeriesChanged = True
                If moCalculationTimer Is Nothing Then
                    Dim oArgs = Calculate()
                    If oArgs.Changed Then
                        RaiseEvent Changed(Me, oArgs)
                    End If
                Else
                    mblnCalculationRequired = True
                End If
            End If
        End Sub
        ''' <summary>
        ''' keep suscription active triggers for the non central models
        ''' </summary>
        Private Sub ContractSeriesCheckInUseHandler(ByVal contract As Contract, ByVal series As ModelSeriesBase, ByRef inuse As Boolean)
            ' Same voting pattern as the skew check: marks the series in use only when it backs
            ' the current profile.
            If moProfile.Series Is series Then inuse = True
        End Sub


        Private Sub SharedSettingsHost_SettingsChanged(sender As Object, e As SharedSettingsChangedEventArgs)
            If mbIsDisposed Then Return

            mblnSharedSettingsChanged = True
            If moCalculationTimer Is Nothing Then
                Dim oArgs = Calculate()
                If oArgs.Changed Then
                    RaiseEvent Changed(Me, oArgs)
                End If
            Else
                mblnCalculationRequired = True
            End If
        End Sub

        Private Sub moUnderlyingMarket_MarketDepthUpdate(ByVal poMarket As ReferenceMarket, ByVal poDepth As MarketDepth)
            If mbIsDisposed Then Return
            ' Only marks the work; the ATM is recalculated on the next tick, while subscribers get
            ' the raw depth immediately.
            mblnCalculationRequired = True
            RaiseEvent UnderlyingMarketDepthUpdate(poMarket, poDepth)
        End Sub

        Private Sub moUnderlyingMarket_MarketSettlement(ByVal poMarket As ReferenceMarket, ByVal poSettle As MarketSettlement)
            If mbIsDisposed Then Return
            ' Flagged so the next Calculate reports a settlement even if the ATM cash itself did
            ' not move.
            mblnSettlementChanged = True
            mblnCalculationRequired = True
            RaiseEvent UnderlyingMarketSettlement(poMarket, poSettle)
        End Sub

        Private Sub moUnderlyingMarket_MarketCheckSubscription(poMarket As ReferenceMarket, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
            If mbIsDisposed Then Return
            ' The market asks each listener in turn; raising the requested buffer and levels to at
            ' least what this handler needs keeps a subscription that satisfies every listener.
            penDepthBuffer = poMarket.Reference.DepthSubscribeAtLeast(GlobalCore.Settings.GlobalSettings.DepthBuffer, penDepthBuffer)
            penDepthLevels = poMarket.Reference.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                ' The flag is set before teardown, so handlers firing during disposal return early
                ' and a second Dispose does nothing.
                If mbIsDisposed Then Return
                mbIsDisposed = True

                'kill active procs
                Unsubscribe()
                If moEvents IsNot Nothing Then moEvents.Dispose()

                If moContractExpiry IsNot Nothing Then
                    With moContractExpiry
                        RemoveHandler .Contract.ContractSeriesUpdate, AddressOf ContractSeriesUpdateHandler
                        RemoveHandler .Contract.ContractSeriesChanged, AddressOf ContractSeriesChangedHandler
                        RemoveHandler .Contract.ContractUserDataUpdate, AddressOf ContractUserDataUpdateHandler
                    End With
                End If
                If SharedSettingsHost.HasInstance() = True Then
                    RemoveHandler SharedSettingsHost.Instance.SettingsChanged, AddressOf SharedSettingsHost_SettingsChanged
                End If
                If GlobalCore IsNot Nothing AndAlso GlobalCore.Host IsNot Nothing AndAlso GlobalCore.Host.MarketData IsNot Nothing Then
                    RemoveHandler GlobalCore.Host.MarketData.Markets.MarketUserStaticPriceChange, AddressOf MarketUserStaticPriceChangeHandler
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        Public Function IsStrikeAtTheMoney(ByVal strikecash As Double?) As Boolean
            Dim blnIsATM As Boolean = False
            Try
                If AtTheMoneyCash.HasValue AndAlso moContractExpiry IsNot Nothing Then
                    ' Compares the strike cash passed in with whatever strike the model returns as
                    ' closest to the ATM cash; false with no ATM, no expiry, or on error.
                    If moProfile.Model.GetClosestStrikeCash(AtTheMoneyCash).Equals(strikecash) = True Then blnIsATM = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return blnIsATM
        End Function

        ''' <summary>
        ''' internal calculations from dynamic data unknowns
        ''' </summary>
        ''' <returns>result returned in a DynamicDataChangedEventArgs object</returns>
        Private Function Calculate() As DynamicDataChangedEventArgs
            ' Returned as constructed when no change condition holds or an exception is traced.
            Dim oPrevArgs As New DynamicDataChangedEventArgs()

            Try
                Dim blnDTEChanged As Boolean = False
                Dim blnTimeInDaysChanged As Boolean = False

                Dim dblOldATMCash = mdblAtTheMoneyCash
                Dim dblOldAdjustDTE = moProfile.Series.Config.AdjustDTE
                Dim eOldDTECalcType = moProfile.Series.Config.DTECalcType

                ''the user can select whcih case to use (always front, always back or hybrid)
                ''default case is front/hybrid (old t4 compatibility)
                Dim dblNewAtTheMoneyCash As Double? = modOptions.GetAtTheMoneyCash(moUnderlyingMarket, moContractExpiry.UnderlyingMarket.Contract.UserData.ATMPriceMethod, meFuturesPriceCalculationScope)

                'ATM price nullable type
                If dblNewAtTheMoneyCash.HasValue Then
                    ' The stored ATM changes only on a new non-null value.
                    If Not mdblAtTheMoneyCash.HasValue OrElse Not dblNewAtTheMoneyCash.Value.Equals(mdblAtTheMoneyCash.Value) Then
                        mdblAtTheMoneyCash = dblNewAtTheMoneyCash
                    End If
                End If

                Dim dblNewTimeInDays As Double? = moProfile.Model.GetTimeInDays(False)
                If dblNewTimeInDays.HasValue Then
                    If Not mdblTimeInDays.HasValue OrElse Not dblNewTimeInDays.Value.Equals(mdblTimeInDays.Value) Then
                        mdblTimeInDays = dblNewTimeInDays
                        blnTimeInDaysChanged = True
                    End If
                End If

                ''args to pass back in the event (nothing is nulls)
                ''ok...we have something to tell to the UI 
                If (dblOldATMCash.Equals(dblNewAtTheMoneyCash) = False OrElse blnTimeInDaysChanged = True OrElse mblnSeriesChanged OrElse mblnSharedSettingsChanged OrElse mblnSettlementChanged) OrElse mblnUserStaticPriceChanged Then
                    ' HasResults stays true once any change has been reported, until Init rebinds.
                    ' For example, ATM moving from 100.5 to 100.75 with no flags set builds args
                    ' carrying old 100.5 and new 100.75.
                    mblnHasResults = True
                    'build the event args
                    oPrevArgs = New DynamicDataChangedEventArgs(dblOldATMCash, dblNewAtTheMoneyCash, blnTimeInDaysChanged, mblnSeriesChanged, mblnSharedSettingsChanged, mblnSettlementChanged, mblnUserStaticPriceChanged)
                    'reset the flags
                    mblnSeriesChanged = False
                    ' Flags are cleared only after being copied into the args, so each trigger is
                    ' reported once; the calculation-required flag is handled by the tick instead.
                    mblnSharedSettingsChanged = False
                    mblnSettlementChanged = False
                    mblnUserStaticPriceChanged = False
                End If

            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return oPrevArgs
        End Function

        ''' <summary>
        ''' Leaves the ByRef argument untouched when it returns False.
        ''' </summary>
        Public Function TryGetATMStrikeGroup(ByRef strikegroup As ContractExpiryStrike) As Boolean
            Dim blnResult As Boolean = False
            Try
                If AtTheMoneyCash.HasValue AndAlso moContractExpiry IsNot Nothing Then
                    Dim oStrike = moContractExpiry.GetClosestStrikeGroup(AtTheMoneyCash)
                    If oStrike IsNot Nothing Then
                        strikegroup = oStrike
                        blnResult = True
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return blnResult
        End Function

        ''' <summary>
        ''' Backs AtTheMoneyStrikeCash by taking the StrikeCash of the closest strike group.
        ''' </summary>
        Private Function TryGetATMStrikeCash(ByRef atmstrikecash As Double?) As Boolean
            Dim blnResult As Boolean = False
            Try
                Dim oStrikeGroup As ContractExpiryStrike = Nothing
                If TryGetATMStrikeGroup(oStrikeGroup) = True Then
                    atmstrikecash = oStrikeGroup.StrikeCash
                    blnResult = True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return blnResult
        End Function

        ''' <summary>
        ''' Converts the stored ATM cash into a Price for the underlying market; sets Nothing when
        ''' either the market or the ATM is missing.
        ''' </summary>
        Public Function TryGetATMPrice(ByRef poPrice As Price?) As Boolean
            Dim blnReturn As Boolean = False
            Try
                If moUnderlyingMarket IsNot Nothing AndAlso AtTheMoneyCash.HasValue Then
                    poPrice = Price.FromCash(moUnderlyingMarket, AtTheMoneyCash.Value)
                    blnReturn = True
                Else
                    poPrice = Nothing
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return blnReturn
        End Function

        ''' <summary>
        ''' called from either the shared timer or internally from the init method in case there is no shared timer 
        ''' </summary>
        Private Sub moCalculationTimer_Tick()
            If mbIsDisposed Then Return

            Dim oArgs As New DynamicDataChangedEventArgs()

            ' Measures both the calculation and the Tick subscribers, so slow listeners show up in
            ' the total.
            Dim oTimer As New PerformanceTimer(True)
            If mblnCalculationRequired Then

                ' Cleared before Calculate, so a trigger arriving during the calculation schedules
                ' another run on the next tick.
                mblnCalculationRequired = False

                oArgs = Calculate()
                If oArgs.Changed Then
                    RaiseEvent Changed(Me, oArgs)
                End If
            End If

            ' Elapsed time up to here covers only the calculation; the later reading adds the time
            ' spent in Tick subscribers.
            Dim cSetup As Decimal = oTimer.StopMilliseconds

            ' Tick is raised on every tick while a timer is set, with default args when no
            ' calculation ran.
            If moCalculationTimer IsNot Nothing Then
                RaiseEvent Tick(Me, oArgs)
            End If

            Dim cTotal As Decimal = oTimer.StopMilliseconds
            ' At 1000 ms or more an error is traced, and from 100 to 999 ms a warning; for
            ' example, 250 ms total with 40 ms of calculation yields a warning.
            If cTotal >= 1000 Then
                Tracing.ErrorTrace("DynamicDataHandler.moCalculationTimer_Tick(), Total time {0:#,##0}ms exceeded {1:#,##0}ms threshold. Calc: {2:#,##0}ms", cTotal, 1000, cSetup)
            ElseIf cTotal >= 100 Then
                Tracing.WarnTrace("DynamicDataHandler.moCalculationTimer_Tick(), Total time {0:#,##0}ms exceeded {1:#,##0}ms threshold. Calc: {2:#,##0}ms", cTotal, 100, cSetup)
            End If
        End Sub

    End Class
End Namespace
