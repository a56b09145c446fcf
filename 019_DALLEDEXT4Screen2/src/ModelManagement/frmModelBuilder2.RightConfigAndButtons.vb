' Decides how each property on the model builder's right-hand configuration sheet is presented
' (Normal, Advanced or Disabled), and exposes the fit buttons and series selector as properties
' decorated with PropertyConfig. Selecting a series runs SelectSeries, then SetProfile(series,
' expiry), then SetProfile(profile). The last step replaces moProfile and moves the contract skew
' subscription. It also re-reads the cached moUnderlyingMarket, moProfileConfigEx and
' moSeriesConfigEx, then rebuilds the tab strip and refreshes the display. RightConfigMemberFilter
' reads those cached fields and moFitCalculator's snapshot state, so the answers it gives depend
' on SetProfile having loaded a profile first.
Imports System.Reflection
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace ModelManagement

Partial Friend Class frmModelBuilder2 : Inherits frmCore

    ''' <summary>
    ''' Declared WithEvents so the form can handle its events; RightConfigMemberFilter reads its
    ''' IsSnapshotInProgress to disable every fit, adapt and shift button while a snapshot is
    ''' running.
    ''' </summary>
    Private WithEvents moFitCalculator As FitCalculator2


#Region "CONFIG PAGEs and GROUPS"

    ''' <summary>
    ''' Returns the display level for one member, matched by declaring type and by property name as
    ''' a string. Renaming any property listed below silently drops it to the Advanced default.
    ''' Members that are not properties return the initial Nothing unchanged.
    ''' </summary>
    Private Function RightConfigMemberFilter(memberinfo As MemberInfo, filterreason As FilterReason) As ConfigFilter

        Dim level As ConfigFilter = Nothing

        Try

            If memberinfo.MemberType = MemberTypes.Property Then

                ' Default for any property not matched by a case below, and for matched cases
                ' whose conditions fail and have no Else branch.
                level = ConfigFilter.Advanced

                ' Read before any null check on moProfile, so with no profile this line throws.
                ' The Catch then logs it and the method returns Advanced, already assigned above.
                Dim knotlist As SortedList(Of Double, VolatilityItem) = moProfile.Config.Knots

                ' Compares Type objects exactly, so only properties declared directly on these
                ' four types are matched; a property declared on a base class falls through to
                ' Advanced.
                Select Case memberinfo.DeclaringType
                    Case GetType(frmModelBuilder2)
                        Select Case memberinfo.Name
                            ' Locked (Disabled) when an underlying market was resolved and the
                            ' profile config already holds a CruxCash value; otherwise it stays
                            ' Advanced.
                            Case "CruxPrice"
                                If moProfile IsNot Nothing AndAlso moUnderlyingMarket IsNot Nothing AndAlso moProfile.Config.CruxCash.HasValue Then
                                    level = ConfigFilter.Disabled
                                Else
                                    level = ConfigFilter.Advanced
                                End If
                            ' Same pattern as CruxPrice, but keyed on the snapshot's
                            ' UnderlyingCash rather than the config.
                            Case "FuturesPrice"
                                If moProfile IsNot Nothing AndAlso moUnderlyingMarket IsNot Nothing AndAlso moProfile.Snapshot.UnderlyingCash.HasValue Then
                                    level = ConfigFilter.Disabled
                                Else
                                    level = ConfigFilter.Advanced
                                End If
                            ' Fit-all, refresh and shift-all buttons need only a loaded, non-empty
                            ' profile. They are Disabled during a snapshot, Normal otherwise, and
                            ' stay Advanced when no profile is loaded.
                            Case "RefreshMarketDataButton", "FitAllElectronicButton", "FitAllSettlementButton", "ShiftAllATMButton"
                                If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False Then
                                    If moFitCalculator.IsSnapshotInProgress Then
                                        level = ConfigFilter.Disabled
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                End If
                            ' Single-expiration fits are also withheld (left Advanced) when the
                            ' knot create method is Force34 or ForceAbsolute.
                            Case "FitElectronicButton", "FitSettlementButton"
                                If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False AndAlso moProfile.Config.KnotCreateMethod <> KnotCreateMethodType.Force34 AndAlso moProfile.Config.KnotCreateMethod <> KnotCreateMethodType.ForceAbsolute Then
                                    If moFitCalculator.IsSnapshotInProgress Then
                                        level = ConfigFilter.Disabled
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                End If
                            ' Adapt, shift-ATM and the exclude checkbox additionally need at least
                            ' one knot, since they work on existing control points.
                            Case "AdaptElectronicButton", "AdaptSettlementButton", "FitAllExclude", "ShiftATMButton"
                                If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False AndAlso knotlist.Count > 0 Then
                                    If moFitCalculator.IsSnapshotInProgress Then
                                        level = ConfigFilter.Disabled
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                End If
                        End Select
                    Case GetType(VolatilitySkewIncrementConfig)
                        ' The whole increments group requires a non-empty profile with knots;
                        ' without them every increment stays Advanced.
                        If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False AndAlso knotlist.Count > 0 Then
                            Select Case memberinfo.Name
                                Case "UpSideIncrement", "DownSideIncrement", "VolatilityIncrement"
                                    level = ConfigFilter.Normal
                                Case "TiltIncrement", "WidthIncrement"
                                    ' Mirrors the Tilt and Width rule in VolatilitySkewConfig, so
                                    ' an increment is only shown when its matching skew parameter
                                    ' is. If moProfileConfigEx is Nothing this throws, and the
                                    ' caught exception leaves Advanced.
                                    If moProfileConfigEx.SkewConfig.EnablePivotPoint AndAlso moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Advanced
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                            End Select
                        End If
                    Case GetType(VolatilitySkewConfig)
                        If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False AndAlso knotlist.Count > 0 Then
                            Select Case memberinfo.Name
                                Case "FlattenChanges"
                                    level = ConfigFilter.Normal
                                ' The pivot toggle is only offered for the Force12 knot create
                                ' method.
                                Case "EnablePivotPoint"
                                    If moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Normal
                                    Else
                                        level = ConfigFilter.Advanced
                                    End If
                                ' PivotCash and Tilt/Width/HShift use opposite conditions. With
                                ' the pivot enabled and Force12, PivotCash is Normal and Tilt,
                                ' Width and HShift are Advanced; with the pivot off, or any other
                                ' method, the reverse holds.
                                Case "PivotCash"
                                    If moProfileConfigEx.SkewConfig.EnablePivotPoint AndAlso moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Normal
                                    Else
                                        level = ConfigFilter.Advanced
                                    End If
                                Case "VShift"
                                    level = ConfigFilter.Normal
                                ' Hidden for ForceAbsolute, which also hides HShift below.
                                Case "UpSide", "DownSide"
                                    If moProfile.Config.KnotCreateMethod = KnotCreateMethodType.ForceAbsolute Then
                                        level = ConfigFilter.Advanced
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                Case "Tilt", "Width"
                                    If moProfileConfigEx.SkewConfig.EnablePivotPoint AndAlso moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Advanced
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                ' Hidden in pivot mode (pivot enabled with Force12) and also for
                                ' ForceAbsolute; Normal in every other case.
                                Case "HShift"
                                    If moProfileConfigEx.SkewConfig.EnablePivotPoint AndAlso moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Advanced
                                    ElseIf moProfile.Config.KnotCreateMethod = KnotCreateMethodType.ForceAbsolute Then
                                        level = ConfigFilter.Advanced
                                    Else
                                        level = ConfigFilter.Normal
                                    End If
                                Case "Increments"
                                    level = ConfigFilter.Normal
                            End Select
                        End If
                    ' Advanced options need only a non-empty profile; the chart options further
                    ' down also check for knots themselves.
                    Case GetType(ProfileAdvancedConfig)
                        If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False Then
                            Select Case memberinfo.Name

                                Case "EnableStrikeSelected"
                                    level = ConfigFilter.Normal
                                ' Follows its own toggle: checking EnableStrikeSelected promotes
                                ' the cash field from Advanced to Normal.
                                Case "StrikeSelectedCash"
                                    If moProfileConfigEx.AdvConfig.EnableStrikeSelected Then
                                        level = ConfigFilter.Normal
                                    Else
                                        level = ConfigFilter.Advanced
                                    End If
                                ' Same pivot rules as in VolatilitySkewConfig, repeated because
                                ' the match is by declaring type.
                                Case "PivotCash"
                                    If moProfileConfigEx.SkewConfig.EnablePivotPoint AndAlso moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Normal
                                    Else
                                        level = ConfigFilter.Advanced
                                    End If
                                Case "EnablePivotPoint"
                                    If moProfile.Config.KnotCreateMethod = KnotCreateMethodType.Force12 Then
                                        level = ConfigFilter.Normal
                                    Else
                                        level = ConfigFilter.Advanced
                                    End If
                                Case "ShowElectronicVols", "ShowSettleVols"
                                    level = ConfigFilter.Normal
                                ' Chart display options need at least one knot; with none they
                                ' keep the Advanced default.
                                Case "ShowBase", "ShowTheoPoints", "ShowOriginalTheoSkew", "ShowVolHistogram", "VolHistogramType", "ShowStandardDeviation", "StandardDeviationTimeType", "StandardDeviationRate", "StandardDeviationIterations", "EnableVolChartAutoSizeVolRange", "EnableVolChartAutoSizeStrikeRange"
                                    If moProfile.Config.Knots.Count > 0 Then
                                        level = ConfigFilter.Normal
                                    End If
                                ' Manual volatility range fields appear only when auto-sizing is
                                ' off. For example, with 5 knots and
                                ' EnableVolChartAutoSizeVolRange True they stay Advanced.
                                Case "VolChartMin", "VolChartMax", "VolChartMaxMinSpinIncr"
                                    If moProfile.Config.Knots.Count > 0 AndAlso moProfileConfigEx.AdvConfig.EnableVolChartAutoSizeVolRange = False Then
                                        level = ConfigFilter.Normal
                                    End If
                                ' Same rule for the strike range, keyed on
                                ' EnableVolChartAutoSizeStrikeRange.
                                Case "StrikeRangeLowStrikeCash", "StrikeRangeHighStrikeCash"
                                    If moProfile.Config.Knots.Count > 0 AndAlso moProfileConfigEx.AdvConfig.EnableVolChartAutoSizeStrikeRange = False Then
                                        level = ConfigFilter.Normal
                                    End If
                            End Select
                        End If
                End Select

                ' A read-only series only downgrades Normal to Disabled; Advanced and
                ' already-Disabled levels pass through unchanged.
                If IsSeriesReadOnly(moProfile.Series) AndAlso level = ConfigFilter.Normal Then
                    level = ConfigFilter.Disabled
                End If
            End If
        Catch ex As Exception
            ' Any exception is logged and the level held at the moment of the throw is returned,
            ' usually the Advanced default.
            TraceException(TraceLevel.Error, ex, "", "")
        End Try

        Return level

    End Function

#Region "BUTTONS"

    ''' <summary>
    ''' Each button property only stores and returns its backing ButtonValue; the attribute supplies
    ''' the label, HTML help and the Fits group. Its Normal, Disabled or Advanced state comes from
    ''' the name cases in RightConfigMemberFilter.
    ''' </summary>
    <PropertyConfig("Refresh Market Data", "<h4>REFRESH MARKET DATA</h4><hr><p>Update to the latest snapshot of live market data in model management.</p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property RefreshMarketDataButton As ButtonValue
        Get
            Return moRefreshMarketDataButton
        End Get
        Set(ByVal value As ButtonValue)
            moRefreshMarketDataButton = value
        End Set
    End Property

    <PropertyConfig("Shift All - ATM", "<h4>ADJUST ALL EXPIRATIONS AT THE MONEY (ATM) VOLATILITY</h4><hr><p>Adjust every expiration's skew 'at the money' volatility to the current LIVE market's 'at the money' implied volatility. This maintains the skews shape, but shifts all volatilities up/down.</p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property ShiftAllATMButton As ButtonValue
        Get
            Return moShiftAllATMButton
        End Get
        Set(ByVal value As ButtonValue)
            moShiftAllATMButton = value
        End Set
    End Property

    <PropertyConfig("Fit All - Live", "<h4>FIT ALL EXPIRATIONS TO LIVE IMPLIED VOLATILITY</h4><hr><p>Override every expiration's skew with a new skew derived from the current LIVE market implied volaility. The parameters for each month's skew are set in the lower left hand area of the model management window, under the volatility tab.</p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property FitAllElectronicButton As ButtonValue
        Get
            Return moFitAllElectronicButton
        End Get
        Set(ByVal value As ButtonValue)
            moFitAllElectronicButton = value
        End Set
    End Property

    <PropertyConfig("Fit All - Settles", "<h4>FIT ALL EXPIRATIONS TO SETTLEMENT IMPLIED VOLATILITY</h4><hr><p>Override every expiration's skew with a new skew derived from SETTLEMENT implied volaility. The parameters for each month's skew are set in the lower left hand area of the model management window, under the volatility tab.</p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property FitAllSettlementButton As ButtonValue
        Get
            Return moFitAllSettlementButton
        End Get
        Set(ByVal value As ButtonValue)
            moFitAllSettlementButton = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the buttons, this reads and writes the current profile's config directly, so a change
    ''' applies to moProfile at once and throws when no profile is loaded.
    ''' </summary>
    <PropertyConfig("Fit All - Exclude", "<h4>FIT ALL - Exclude</h4><hr><p> Exclude THIS expiration when applying a fit to ALL expirations. When this is checked, this expiration's skew will not update if a FIT ALL button is clicked.</p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property FitAllExclude As Boolean
        Get
            Return moProfile.Config.FitAllExclude
        End Get
        Set
            moProfile.Config.FitAllExclude = Value
        End Set
    End Property

    <PropertyConfig("Shift ATM", "<h4>SHIFT ATM</h4><hr><p>Adjust this expiration's skew 'at the money' volatility to the current LIVE market 'at the money' implied volatility. This maintains the skews shape, but shifts all volatilities up/down.</p><p><b>For this expiration only.</b></p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property ShiftATMButton As ButtonValue
        Get
            Return moShiftATMButton
        End Get
        Set(ByVal value As ButtonValue)
            moShiftATMButton = value
        End Set
    End Property

    <PropertyConfig("Fit Live", "<h4>FIT LIVE</h4><hr><p>Override this expiration's skew with a new skew derived from the current LIVE market implied volaility. The parameters for this expiration's skew is set in the lower left hand area of the model management window, under the volatility tab.</p><p><b>For this expiration only.</b></p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property FitElectronicButton As ButtonValue
        Get
            Return moFitElectronicButton
        End Get
        Set(ByVal value As ButtonValue)
            moFitElectronicButton = value
        End Set
    End Property

    <PropertyConfig("Fit Settles", "<h4>FIT SETTLES</h4><hr><p>Override this expiration's skew with a new skew derived from SETTLEMENT implied volaility. The parameters this expiration's skew is set in the lower left hand area of the model management window, under the volatility tab.</p><p><b>For this expiration only.</b></p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property FitSettlementButton As ButtonValue
        Get
            Return moFitSettlementButton
        End Get
        Set(ByVal value As ButtonValue)
            moFitSettlementButton = value
        End Set
    End Property

    <PropertyConfig("Adapt To Live Vols", "<h4>ADAPT TO LIVE IMPLIED VOLATILITY</h4><hr><p>Adapt your skew's 'control points' to the current LIVE market implied volatility. It will maintain the user's configured strikes/standard deviations, and just update the volatility at each of those points.</p><p><b>For this expiration only.</b></p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property AdaptElectronicButton As ButtonValue
        Get
            Return moAdaptElectronicButton
        End Get
        Set(ByVal value As ButtonValue)
            moAdaptElectronicButton = value
        End Set
    End Property

    <PropertyConfig("Adapt To Settle Vols", "<h4>ADAPT TO SETTLEMENT IMPLIED VOLATILITY</h4><hr><p>Adapt your skew's 'control points' to the SETTLEMENT implied volatility. It will maintain the user's configured strikes/standard deviations, and just update the volatility at each of those points.</p><p><b>For this expiration only.</b></p>", Restorable:=False, CustomGroup:="Fits")>
    Public Property AdaptSettlementButton As ButtonValue
        Get
            Return moAdaptsettlementButton
        End Get
        Set(ByVal value As ButtonValue)
            moAdaptsettlementButton = value
        End Set
    End Property

#End Region

#Region "SERIES"

    ''' <summary>
    ''' The getter returns the current profile's series. The setter switches to a profile of the
    ''' chosen series, using the CustomEditor named SelectSeries.
    ''' </summary>
    <PropertyConfig("Select", "<h4>SELECT A SERIES</h4><hr><p>Select a volatility series by choosing the series from the drow-down list.</p><h5><u>Comments:</u></h5><p>A volatility series is a set of instructions on how to calculate volatility for each month of a particular contract.  A series is then assigned to a window or component that uses volatility to calculate theoreticals.</p><p>Rename a series by typing the new name in the name property.</p><p>Changes to model configurations are only applied when Ok or Apply is clicked.</p>", Restorable:=False, CustomEditor:="SelectSeries")>
    Public Property SelectSeries As ModelSeriesBase
        Get
            Return moProfile.Series
        End Get
        Set(ByVal value As ModelSeriesBase)
            ' A Nothing selection is ignored and the current profile is kept.
            If value IsNot Nothing Then
                Dim profilexp As Integer? = Nothing

                ' Carries the current expiry across so the same month opens in the newly chosen
                ' series.
                If moProfile IsNot Nothing AndAlso moProfile.IsEmpty = False Then
                    profilexp = moProfile.ExpiryDate
                End If

                ' When no usable profile is loaded, falls back to the contract's first expiry. If
                ' the contract has none, profilexp stays Nothing and SetProfile leaves the state
                ' as it is.
                If profilexp Is Nothing Then
                    Dim lfirstexpiry As ContractExpiry = Nothing

                    If value.Contract.Expiries.TryGetFirstExpiry(lfirstexpiry) Then
                        profilexp = lfirstexpiry.ExpiryDate
                    End If
                End If

                SetProfile(value, profilexp)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Resolves an expiry to a profile within the series. When the series has no profile for that
    ''' expiry, nothing changes.
    ''' </summary>
    Private Sub SetProfile(series As ModelSeriesBase, profileexpiry As Integer?)
        Try
            If series IsNot Nothing AndAlso profileexpiry IsNot Nothing Then
                Dim lprofile As VolatilityProfileBase = Nothing

                If series.TryGetProfile(profileexpiry.Value, lprofile) Then
                    SetProfile(lprofile)
                End If
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Central switch of the form's active profile; every cached field the filter and display read
    ''' is refreshed here.
    ''' </summary>
    Private Sub SetProfile(profile As VolatilityProfileBase)
        Try
            ' Reference comparison: selecting the already-active profile skips the unsubscribe,
            ' rebuild and refresh entirely.
            If profile IsNot Nothing AndAlso moProfile IsNot profile Then
                ' Looks up the contract's registered series with the same ID to compare instances.
                Dim lseries As ModelSeriesBase = moContract.SeriesList(profile.Series.SeriesID)

                ' Rejects a non-empty profile whose series is the very instance held in the
                ' contract's list, so only copies or empty defaults are edited. The throw is
                ' caught below, leaving moProfile unchanged.
                If lseries Is profile.Series AndAlso lseries.IsEmpty = False Then
                    Throw New Exception("frmModelBuilder::SetProfile Error: The builder can only handle series copies and defaults.")
                End If

                Dim lseriessubscribed As Boolean = False

                ' The skew subscription moves only when the series changes; switching expiries
                ' within one series keeps it. With no previous profile, no subscription is started
                ' here.
                If moProfile IsNot Nothing AndAlso moProfile.Series IsNot profile.Series Then
                    lseriessubscribed = True
                    ' The handler is detached from the old contract before unsubscribing, so its
                    ' skew events no longer reach this form.
                    RemoveHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf Contract_ContractSkewSubscriptionNeeded
                    moProfile.Series.Contract.UnsubscribeSkew()
                End If

                ' Assigned before resubscribing so the handler and SubscribeSkew act on the new
                ' series' contract.
                moProfile = profile

                If lseriessubscribed Then
                    AddHandler moProfile.Series.Contract.ContractSkewSubscriptionNeeded, AddressOf Contract_ContractSkewSubscriptionNeeded
                    moProfile.Series.Contract.SubscribeSkew()
                End If

                ' Reset to Nothing on failure so a market from the previous profile is not kept.
                ' The CruxPrice and FuturesPrice rules depend on this being Nothing when
                ' unavailable.
                If moProfile.TryGetUnderlyingMarket(moUnderlyingMarket) = False Then
                    moUnderlyingMarket = Nothing
                End If

                ' Profile config extension read by the filter's pivot and strike rules; Nothing
                ' here makes those rules throw and fall back to their default.
                If moProfile.Config.TryGetConfigEx(moProfileConfigEx) = False Then
                    moProfileConfigEx = Nothing
                End If

                ' Series-level config extension, reset the same way so no stale value survives a
                ' switch.
                If moProfile.Series.Config.TryGetConfigEx(moSeriesConfigEx) = False Then
                    moSeriesConfigEx = Nothing
                End If

                ' Tabs are rebuilt for the new profile's expiry before the display refresh, so the
                ' refresh sees the new tab strip.
                BuildTabStrip(moProfile.ExpiryDate)

                DisplayRefresh()
            End If
        Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

#End Region

#End Region

End Class

End Namespace
