' Decides how a configuration view presents each member it asks about: shown and editable,
' read-only, or disabled. The decision rests on the series in the loaded profile. An empty series
' exposes only the restore, remove and purge actions, and an automatic series exposes only the
' slide-interval, weighting and PE-shock settings. For any other series, members are judged by the
' type that declares them. The slide and shock setters are enabled only when the profile's series
' is the very same object as moAnalyzeSeries, and a read-only series turns displayed entries into
' read-only ones.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports DALLEDEX.APIPlus
Imports DALLEDEX.APIPlus.Option
Imports T4.Globalization
Imports T4.Grid
Imports T4.Activity.AutomationClient
Imports DALLEDEX.T4Grid.Configuration
Imports T4.Grid.Controls
Imports T4.Controls
Imports T4.OptionSheet.Config
Imports DALLEDEX.OptionsMath.Models

Namespace ModelManagement
    Partial Friend Class frmModelBuilder2
        Inherits frmCore
        Implements IConfigurable



        ''' <summary>
        ''' Members are matched by simple name, because NameOf yields only the final identifier. A
        ''' property from another class with the same name as a listed one gets the same treatment.
        ''' The returned value is whatever was last assigned to the function name, including when an
        ''' exception is caught.
        ''' </summary>
        Private Function LeftTopConfigMemberFilter(ByVal memberinfo As MemberInfo, ByVal filterreason As FilterReason) As ConfigFilter
            Try
                ' Anything that is not a property, such as a method, field or event, falls through
                ' with Display and is never disabled here.
                LeftTopConfigMemberFilter = ConfigFilter.Display

                If memberinfo.MemberType = MemberTypes.Property Then
                    ' For properties the starting point is Disable, so only the cases below can
                    ' switch a property on. With no profile loaded, every property stays disabled.
                    LeftTopConfigMemberFilter = ConfigFilter.Disable

                    If moProfile IsNot Nothing Then

                        ' The three series states are checked in order: empty, then automatic,
                        ' then all remaining series. Only the last branch consults the declaring
                        ' type.
                        If moProfile.Series.IsEmpty Then

                            Select Case memberinfo.Name
                                Case NameOf(RestoreSeries), NameOf(RemoveSeries), NameOf(PurgeSeries)
                                    LeftTopConfigMemberFilter = ConfigFilter.Display
                            End Select

                        ElseIf moProfile.Series.IsAuto Then
                            ' In the automatic case no declaring type is checked, so a property
                            ' with any of these names is shown. All other properties, including
                            ' every SeriesConfig and ModelBase property, stay disabled.
                            Select Case memberinfo.Name
                                Case NameOf(SlideIntervalType), NameOf(SlideInterval), NameOf(SlideIntervalDollars), NameOf(SlideIntervalPercentage), NameOf(DeltaWeighting), NameOf(VegaWeighting), NameOf(PEShockMatrixVolatility), NameOf(PEShockMatrixVolatilityIsPercentage), NameOf(PEShockImpactUnderlyingChangePercentage), NameOf(PEShockImpactVolatility), NameOf(PEShockImpactVolatilityIsPercentage)
                                    LeftTopConfigMemberFilter = ConfigFilter.Display
                            End Select

                        Else
                            ' Case GetType compares against the exact declaring type. A property
                            ' declared on a class derived from ModelBase or SeriesConfig matches
                            ' none of these cases and stays disabled.
                            Select Case memberinfo.DeclaringType
                                Case GetType(frmModelBuilder2)
                                    Select Case memberinfo.Name

                                        ' Switching series is turned off once a non-empty,
                                        ' non-automatic series is loaded.
                                        Case NameOf(SelectSeries)
                                            LeftTopConfigMemberFilter = ConfigFilter.Disable

                                        Case NameOf(SeriesName), NameOf(RemoveSeriesLink)
                                            LeftTopConfigMemberFilter = ConfigFilter.Display

                                            If IsSeriesReadOnly(moProfile.Series) = True Then
                                                ' The guard only downgrades Display to ReadOnly, so
                                                ' an entry that is already disabled is never raised
                                                ' to read-only.
                                                If LeftTopConfigMemberFilter = ConfigFilter.Display Then LeftTopConfigMemberFilter = ConfigFilter.ReadOnly
                                            End If

                                        Case NameOf(AddSeriesLink)
                                            LeftTopConfigMemberFilter = ConfigFilter.Display

                                            ' This scans every series of every contract on every
                                            ' exchange in the host's market data, with no early
                                            ' exit. One match is enough to leave the link action
                                            ' read-only.
                                            For Each exchange As Exchange In modMain.GlobalCore.Host.MarketData.Exchanges
                                                For Each contract As Contract In exchange.Contracts
                                                    For Each series As ModelSeriesBase In contract.SeriesList
                                                        ' For example, if some series elsewhere lists the
                                                        ' current series as its LinkedParent, then SeriesIDs
                                                        ' match and adding another link is shown but locked.
                                                        If series.LinkedParent IsNot Nothing AndAlso series.LinkedParent.SeriesID.Equals(moProfile.Series.SeriesID) Then
                                                            LeftTopConfigMemberFilter = ConfigFilter.ReadOnly
                                                        End If
                                                    Next
                                                Next
                                            Next

                                        Case NameOf(CopySeries)
                                            ' Copying is offered only while at least one working
                                            ' copy is held. An empty collection disables the
                                            ' action.
                                            If moWorkingSeriesCopies.Count > 0 Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else

                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If

                                        Case NameOf(DeltaWeighting), NameOf(VegaWeighting)
                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If

                                        Case NameOf(TradeSeries), NameOf(Analyze)
                                            LeftTopConfigMemberFilter = ConfigFilter.Display


                                        Case NameOf(PEShockMatrixVolatility), NameOf(PEShockMatrixVolatilityIsPercentage), NameOf(PEShockImpactUnderlyingChangePercentage), NameOf(PEShockImpactVolatility), NameOf(PEShockImpactVolatilityIsPercentage)


                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If

                                        ' These fit, adapt, refresh and ATM-shift buttons are
                                        ' always disabled for a loaded, non-automatic series.
                                        Case NameOf(FitSettlementButton), NameOf(FitElectronicButton), NameOf(AdaptSettlementButton), NameOf(AdaptElectronicButton), NameOf(RefreshMarketDataButton), NameOf(FitAllElectronicButton), NameOf(FitAllSettlementButton), NameOf(FitAllExclude), NameOf(ShiftAllATMButton), NameOf(ShiftATMButton)
                                            LeftTopConfigMemberFilter = ConfigFilter.Disable

                                        Case NameOf(SlideIntervalType)
                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If

                                        Case NameOf(SlideInterval)
                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries AndAlso moNewUnderlyingUserData.SlideIntervalType = SlideIntervalType.Number Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If

                                        Case NameOf(SlideIntervalPercentage)
                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries AndAlso moNewUnderlyingUserData.SlideIntervalType = SlideIntervalType.Percentage Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If
                                        Case NameOf(SlideIntervalDollars)
                                            'disable slide move setters if current series is not Analyze Series
                                            If moProfile.Series Is moAnalyzeSeries AndAlso moNewUnderlyingUserData.SlideIntervalType = SlideIntervalType.Dollars Then
                                                LeftTopConfigMemberFilter = ConfigFilter.Display
                                            Else
                                                LeftTopConfigMemberFilter = ConfigFilter.Disable
                                            End If


                                        ' Any other property declared on the form itself is shown,
                                        ' so new form properties appear unless a case above is
                                        ' added for them.
                                        Case Else
                                            LeftTopConfigMemberFilter = ConfigFilter.Display
                                    End Select


                                Case GetType(OptionSheet.Config.SeriesConfig)
                                    ' Members of SeriesConfig that are not listed below keep the
                                    ' Disable default set earlier.
                                    If Not moProfile.Series.IsEmpty Then
                                        Select Case memberinfo.Name
                                            Case NameOf(OptionSheet.Config.SeriesConfig.ModelType), NameOf(ATMPriceMethod), NameOf(OptionSheet.Config.SeriesConfig.AdjustDTE), NameOf(OptionSheet.Config.SeriesConfig.ExpiryDateType), NameOf(OptionSheet.Config.SeriesConfig.DTECalcType), NameOf(OptionSheet.Config.SeriesConfig.DTERateType), NameOf(OptionSheet.Config.SeriesConfig.RiskFreeRate), NameOf(OptionSheet.Config.SeriesConfig.RiskFreeRateType), NameOf(OptionSheet.Config.SeriesConfig.CostOfCarry), NameOf(OptionSheet.Config.SeriesConfig.CostOfCarryType), NameOf(OptionSheet.Config.SeriesConfig.HedgeType)
                                                LeftTopConfigMemberFilter = ConfigFilter.Display

                                            ' The iterative delta run option appears only when the
                                            ' series hedges by plain Delta. Under any other
                                            ' HedgeType it stays disabled.
                                            Case NameOf(OptionSheet.Config.SeriesConfig.IterativeDeltaRun)
                                                If moProfile.Series.Config.HedgeType = HedgeDeltaType.Delta Then
                                                    LeftTopConfigMemberFilter = ConfigFilter.Display
                                                End If

                                            Case NameOf(OptionSheet.Config.SeriesConfig.AtMoneyPrice)
                                                'for SV use AM price (grid in livepricehub used to set price input
                                                LeftTopConfigMemberFilter = ConfigFilter.ReadOnly

                                            Case NameOf(OptionSheet.Config.SeriesConfig.BasisCash)
                                                ' BasisCash is shown only for the
                                                ' JumpDiffusionBinomial model. For every other model
                                                ' type it stays disabled.
                                                If moProfile.Series.Config.ModelType = OptionsMath.ModelType.JumpDiffusionBinomial Then
                                                    LeftTopConfigMemberFilter = ConfigFilter.Display
                                                End If


                                        End Select

                                        ' This runs after the name checks, so a read-only series
                                        ' turns every displayed SeriesConfig entry into a
                                        ' read-only one. Disabled entries stay disabled.
                                        If IsSeriesReadOnly(moProfile.Series) = True Then
                                            If LeftTopConfigMemberFilter = ConfigFilter.Display Then LeftTopConfigMemberFilter = ConfigFilter.ReadOnly
                                        End If
                                    End If

                                Case GetType(ModelBase)
                                    ' Every property declared directly on ModelBase is shown, and
                                    ' it becomes read-only when the series is read-only.
                                    LeftTopConfigMemberFilter = ConfigFilter.Display
                                    If IsSeriesReadOnly(moProfile.Series) Then
                                        LeftTopConfigMemberFilter = ConfigFilter.ReadOnly
                                    End If

                            End Select
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The error is only traced. The caller still gets the filter value reached before
                ' the failure, which at that point is Display or Disable.
                TraceException(TraceLevel.Error, ex, "", "")
            End Try


        End Function
    End Class

End Namespace
