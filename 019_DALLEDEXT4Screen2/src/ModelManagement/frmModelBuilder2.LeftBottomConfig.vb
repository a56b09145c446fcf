' Decides, for each property of the profile configuration sections shown in the bottom-left grid,
' whether it is hidden, read-only or editable. Every property starts as Hidden and is raised to
' Default or ReadOnly only when its section's prerequisites hold, so General settings appear in
' stages as earlier ones are filled: reference cash, then float rate, then knot create method,
' then interpolation method. The decisions read the shared form fields moProfile and
' moProfileConfigEx, which must reflect the current profile before the grid asks for filters.
' After the per-section choice, IsSeriesReadOnly turns any editable result into ReadOnly when the
' user may not edit the profile's series. The filterreason argument is not consulted.
Imports System.Reflection
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.OptionSheet.Config

Namespace ModelManagement

    Partial Friend Class frmModelBuilder2
        Inherits frmCore

#Region "Variables"
#End Region

        ' Helper method to help keep the main ConfigFilter consise and readable.
        Private Function LeftBottomConfigMemberFilter(memberinfo As MemberInfo, filterreason As FilterReason) As ConfigFilter
            ' Members that are not properties, such as fields and methods, get Nothing, which
            ' leaves the grid to its own handling of them.
            LeftBottomConfigMemberFilter = Nothing

            Try

                If memberinfo.MemberType = MemberTypes.Property Then

                    ' Hidden is the starting value, and the branches below only ever raise it. Any
                    ' property name a section does not list stays hidden, except in
                    ' ProfileFuturesConfig, whose Case Else opens every other property.
                    LeftBottomConfigMemberFilter = ConfigFilter.Hidden

                    ' DeclaringType is the class that declares the property. A property declared
                    ' on a base class reports the base type, matches none of these cases, and
                    ' stays hidden.
                    Select Case memberinfo.DeclaringType

                        Case GetType(ProfileGeneralConfig)

                            ' The General section needs only a non-empty profile, while every
                            ' other section below also needs moProfile.IsConfigured.
                            If moProfile IsNot Nothing AndAlso Not moProfile.IsEmpty Then

                                Select Case memberinfo.Name

                                    Case "ReferenceCash"

                                        ' Under GioByUnderlyingMonth the reference cash is shown
                                        ' but locked. Any other knot create method leaves it
                                        ' editable.
                                        If moProfile.Config.KnotCreateMethod = KnotCreateMethodType.GioByUnderlyingMonth Then

                                            LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly

                                        Else

                                            LeftBottomConfigMemberFilter = ConfigFilter.Default

                                        End If

                                    Case "ViewOnly"

                                        LeftBottomConfigMemberFilter = ConfigFilter.Default

                                    Case "FloatRate"

                                        ' FloatRate stays hidden until a ReferenceCash has been
                                        ' chosen, which is the first step of the staged reveal.
                                        If moProfile.Config.ReferenceCash IsNot Nothing Then

                                            LeftBottomConfigMemberFilter = ConfigFilter.Default

                                        End If

                                    Case "DisableReferenceCashUpdate"

                                        ' This setting uses the same locking rule as
                                        ' ReferenceCash, but only once a ReferenceCash exists.
                                        If moProfile.Config.ReferenceCash IsNot Nothing Then

                                            If moProfile.Config.KnotCreateMethod = KnotCreateMethodType.GioByUnderlyingMonth Then

                                                LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly

                                            Else

                                                LeftBottomConfigMemberFilter = ConfigFilter.Default

                                            End If

                                        End If

                                    Case "KnotCreateMethod"

                                        ' The knot create method needs both ReferenceCash and
                                        ' FloatRate set.
                                        If moProfile.Config.ReferenceCash IsNot Nothing AndAlso moProfile.Config.FloatRate IsNot Nothing Then

                                            LeftBottomConfigMemberFilter = ConfigFilter.Default

                                        End If


                                    Case "KnotInterpolationMethod"

                                        ' The interpolation method additionally needs a knot
                                        ' create method other than None.
                                        If moProfile.Config.ReferenceCash IsNot Nothing AndAlso moProfile.Config.FloatRate IsNot Nothing AndAlso moProfile.Config.KnotCreateMethod <> KnotCreateMethodType.None Then

                                            LeftBottomConfigMemberFilter = ConfigFilter.Default

                                        End If

                                    Case "MaxCurves"

                                        If moProfile.Config.ReferenceCash IsNot Nothing AndAlso moProfile.Config.FloatRate IsNot Nothing AndAlso moProfile.Config.KnotCreateMethod <> KnotCreateMethodType.None Then
                                            ' MaxCurves needs the same prerequisites as the
                                            ' interpolation method and is then shown only for
                                            ' OvernightCurveUserBase. That value is read from
                                            ' moProfileConfigEx.General, not from
                                            ' moProfile.Config.
                                            If moProfileConfigEx.General.KnotInterpolationMethod = KnotInterpolationMethodType.OvernightCurveUserBase Then
                                                LeftBottomConfigMemberFilter = ConfigFilter.Default
                                            End If
                                        End If

                                    Case "KnotsEditor", "VolatilityIncrement", "FitMinOptionInPrice",
                                            "MaxVolatilityUserDefined", "MinVolatilityUserDefined", "MaxMinChangeWithVolChange"
                                        ' Hide Volatility bounding  if Cash, FloatRate, KnotCreateMethod Interpoliation method is not set
                                        If moProfile.Config.ReferenceCash IsNot Nothing AndAlso moProfile.Config.FloatRate IsNot Nothing AndAlso moProfile.Config.KnotCreateMethod <> KnotCreateMethodType.None Then
                                            ' The volatility and knot-editing group is the last
                                            ' stage and needs all four earlier General settings to
                                            ' be set.
                                            If moProfile.Config.KnotInterpolationMethod <> KnotInterpolationMethodType.None Then
                                                LeftBottomConfigMemberFilter = ConfigFilter.Default
                                            End If
                                        End If
                                End Select

                            End If

                        Case GetType(ProfileFuturesConfig)

                            ' Futures, advanced, heat map and click trading properties all stay
                            ' hidden until the profile is configured.
                            If moProfile IsNot Nothing AndAlso Not moProfile.IsEmpty AndAlso moProfile.IsConfigured Then

                                Select Case memberinfo.Name

                                    Case "ProfileStaticFuturesPricePromptLevels"

                                        ' The prompt levels are always visible here, but editable
                                        ' only while their enabled flag is on.
                                        If (moProfileConfigEx.FuturesConfig.ProfileStaticFuturesPricePromptLevelsEnabled = False) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly
                                        Else
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    ' Every other futures property is editable once the profile is
                                    ' configured.
                                    Case Else

                                        LeftBottomConfigMemberFilter = ConfigFilter.Default

                                End Select

                            End If

                        Case GetType(ProfileAdvancedConfig)

                            If moProfile IsNot Nothing AndAlso Not moProfile.IsEmpty AndAlso moProfile.IsConfigured Then

                                Select Case memberinfo.Name

                                    Case "ShowElectronicVols", "ShowSettleVols"

                                        ' These are set to Hidden explicitly, so they stay hidden
                                        ' even though the rest of the section is shown.
                                        LeftBottomConfigMemberFilter = ConfigFilter.Hidden

                                    Case "AllowManualDTE", "CenterOffset", "SkewRiskUpside", "SkewRiskDownside"

                                        LeftBottomConfigMemberFilter = ConfigFilter.Default

                                    Case "ManualDTE"

                                        ' ManualDTE is always shown, but it can be edited only
                                        ' when AllowManualDTE is on.
                                        If Not moProfileConfigEx.AdvConfig.AllowManualDTE Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly
                                        Else
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                End Select

                            End If

                        Case GetType(ProfileHeatMapConfig)

                            If moProfile IsNot Nothing AndAlso Not moProfile.IsEmpty AndAlso moProfile.IsConfigured Then

                                Select Case memberinfo.Name

                                    Case "HeatMapEdgeMethod",
                                        "AllowEdgeRange"
                                        ' The edge method and the range switch are always shown,
                                        ' and they decide which level fields appear below.
                                        ' Starting levels need both a matching method and
                                        ' AllowEdgeRange, while ending levels need only the
                                        ' matching method. For example, with Ticks and
                                        ' AllowEdgeRange False only HeatMapEdgeTicksEndingLevel
                                        ' shows; with True, HeatMapEdgeTicksStartingLevel shows as
                                        ' well.
                                        LeftBottomConfigMemberFilter = ConfigFilter.Default

                                    Case "HeatMapEdgeVolStartingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.Volatility) AndAlso (moProfileConfigEx.HeatMapConfig.AllowEdgeRange = True) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeVolEndingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.Volatility) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeBidVolStartingLevel",
                                        "HeatMapEdgeOfferVolStartingLevel"
                                        ' The BySide methods swap the single level for separate
                                        ' bid and offer levels, and the same AllowEdgeRange rule
                                        ' applies to the starting levels.
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.VolatilityBySide) AndAlso (moProfileConfigEx.HeatMapConfig.AllowEdgeRange = True) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeBidVolEndingLevel",
                                        "HeatMapEdgeOfferVolEndingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.VolatilityBySide) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeTicksStartingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.Ticks) AndAlso (moProfileConfigEx.HeatMapConfig.AllowEdgeRange = True) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeTicksEndingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.Ticks) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeBidTicksStartingLevel",
                                        "HeatMapEdgeOfferTicksStartingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.TicksBySide) AndAlso (moProfileConfigEx.HeatMapConfig.AllowEdgeRange = True) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                    Case "HeatMapEdgeBidTicksEndingLevel",
                                        "HeatMapEdgeOfferTicksEndingLevel"
                                        If (moProfileConfigEx.HeatMapConfig.HeatMapEdgeMethod = HeatMapEdgeMethodType.TicksBySide) Then
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                End Select

                            End If

                        Case GetType(ProfileClickTradingConfig)

                            If moProfile IsNot Nothing AndAlso Not moProfile.IsEmpty AndAlso moProfile.IsConfigured Then

                                Select Case memberinfo.Name

                                    Case "ViewOnly"

                                        ' ViewOnly is always shown, and turning it on hides the
                                        ' quantity and prompt-level settings below.
                                        LeftBottomConfigMemberFilter = ConfigFilter.Default

                                    Case "ProfileOptionQuantity", "ProfileFutureQuantity"

                                        If Not moProfileConfigEx.ClickTradingConfig.ViewOnly Then

                                            ' When not view-only, quantities are visible but
                                            ' locked until ClickTradingQuantitiesEnabled is on.
                                            If Not moProfileConfigEx.ClickTradingConfig.ClickTradingQuantitiesEnabled Then
                                                LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly
                                            Else
                                                LeftBottomConfigMemberFilter = ConfigFilter.Default
                                            End If

                                        End If

                                    Case "ProfileOptionPricePromptLevels", "ProfileFuturePricePromptLevels"

                                        If Not moProfileConfigEx.ClickTradingConfig.ViewOnly Then

                                            ' The profile's own price prompt levels are editable
                                            ' only when UseProfilePricePromptLevels is set, and
                                            ' read-only otherwise.
                                            If moProfileConfigEx.ClickTradingConfig.UseProfilePricePromptLevels Then
                                                LeftBottomConfigMemberFilter = ConfigFilter.Default
                                            Else
                                                LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly
                                            End If

                                        End If

                                    Case "ClickTradingQuantitiesEnabled", "UseProfilePricePromptLevels"

                                        If Not moProfileConfigEx.ClickTradingConfig.ViewOnly Then
                                            ' The two switches that unlock the fields above are
                                            ' themselves hidden in view-only mode.
                                            LeftBottomConfigMemberFilter = ConfigFilter.Default
                                        End If

                                End Select

                            End If

                    End Select

                    'Final check to see if we have a read only firm
                    If IsSeriesReadOnly(moProfile.Series) Then

                        ' Only editable results are downgraded, so a Hidden property stays hidden
                        ' for a read-only series rather than being shown as locked.
                        If LeftBottomConfigMemberFilter = ConfigFilter.Default Then
                            LeftBottomConfigMemberFilter = ConfigFilter.ReadOnly
                        End If

                    End If

                End If

            Catch ex As Exception

                ' On any exception the result is whatever was assigned before the failure, usually
                ' Hidden once the property check has run.
                TraceException(TraceLevel.Error, ex, "", "")

            End Try

        End Function

        ''' <summary>
        ''' Returns True when the current user lacks edit rights to the series or the series has a
        ''' linked parent. It returns False for a Nothing series and after an exception, so either
        ''' case leaves the caller's filter editable.
        ''' </summary>
        Private Function IsSeriesReadOnly(modelSeries As ModelSeriesBase) As Boolean
            Try
                If modelSeries IsNot Nothing Then
                    'check if we have the rights
                    Dim bHasRights As Boolean = False
                    ' Rights need a non-empty series owned by the same firm as the master user.
                    ' Any other firm leaves bHasRights False.
                    If modelSeries.IsEmpty = False AndAlso modelSeries.Firm.Equals(GlobalCore.Host.UserData.MasterUser.Firm) Then

                        'check for CBS rights
                        If modelSeries.Storage = MarketDataStorageType.Cbs AndAlso modelSeries.Firm.Equals(GlobalCore.Host.UserData.MasterUser.Firm) Then
                            ' Series stored as Cbs further need the ANTSEditor role. Series with
                            ' any other storage type need only the firm match.
                            If GlobalCore.Host.UserData.InRoleANTSEditor Then
                                bHasRights = True
                            End If
                        Else
                            bHasRights = True
                        End If
                    End If
                    ' A linked series is read-only even for a user with full rights. For example,
                    ' a same-firm, non-Cbs series with a LinkedParent returns True.
                    If bHasRights = False OrElse modelSeries.LinkedParent IsNot Nothing Then
                        Return True
                    End If
                End If
            Catch ex As Exception
                ' The exception is traced and execution falls through to the False return below.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try

            Return False
        End Function


    End Class

End Namespace
