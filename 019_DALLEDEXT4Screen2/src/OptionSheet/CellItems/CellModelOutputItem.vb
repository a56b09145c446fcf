' Shows one model-derived figure for a single strike group in an option-sheet grid cell. The
' figure can be a theoretical price, a Greek, a straddle, a settlement-based theo or vol,
' OEV/OEG/OET, slope premium or a strike-distance measure. A constructor picks the display kind
' and Init validates and stores the dynamic data handler, strike group, side and config, then
' computes the first style. After Start subscribes to the handler's Tick, each changed (or forced)
' tick runs Update, which recomputes text and style and raises OnUpdated when either differs. The
' grid reads the cached text through OnCustomizeDisplayText, and Stop or Dispose detach from Tick.
Option Explicit On

Imports DALLEDEX.OptionsMath
Imports DALLEDEX.OptionsMath.Util
Imports DALLEDEX.T4Grid
Imports DALLEDEX.APIPlus

Namespace OptionSheet.CellItems

    Friend Class CellModelOutputItem
        Inherits SheetCellItem
        Implements IDisposable

#Region " Private Members "
        ''' <summary>
        ''' Selects which family of figure the cell shows; when it is ModelOutput, menModelOutput
        ''' picks the specific price or Greek, otherwise menModelOutput is ignored by both the text
        ''' and style logic.
        ''' </summary>
        Private menDisplay As OptionSheetCellItemDisplayType = OptionSheetCellItemDisplayType.Undefined
        ''' <summary>
        ''' Only consulted when menDisplay is ModelOutput; cells built with the display-type
        ''' constructor leave it Undefined.
        ''' </summary>
        Private menModelOutput As ModelOutputType = ModelOutputType.Undefined
        Private msTag As String
        ''' <summary>
        ''' Supplies the strike cash used in every model and volatility call, the call and put
        ''' markets used for price conversion, and the expiry date whose month drives per-month
        ''' colouring.
        ''' </summary>
        Private moStrikeGroup As ContractExpiryStrike
        ''' <summary>
        ''' Market of the cell's fixed side, resolved once in Init; it stays Nothing when the side
        ''' is None, and price conversions then fall back to the side chosen from the strike's
        ''' position against the at-the-money level.
        ''' </summary>
        Private moStrikeMarket As APIPlus.Market
        ''' <summary>
        ''' Shared source for at-the-money cash and strike, the pricing profile (volatility
        ''' calculator, model, series config) and the Tick event that drives every refresh.
        ''' </summary>
        Private moDynamicDataHandler As DynamicDataHandler
        ''' <summary>
        ''' Fixed call/put side of the cell; None means the cell is not tied to either side and
        ''' side-dependent outputs use the side derived from the strike each time.
        ''' </summary>
        Private menCallPut As CallPutType = CallPutType.Undefined
        Private moConfig As Config.SheetConfig
        ''' <summary>
        ''' Once set, ticks are ignored, the grid is given empty text and the month-style builders
        ''' return a blank Style.
        ''' </summary>
        Private mbIsDisposed As Boolean = False
        ''' <summary>
        ''' Last text produced by UpdateDisplayText; new text is compared against it to decide
        ''' whether the cell changed, and because it starts empty a first result that is also empty
        ''' raises no update.
        ''' </summary>
        Private mstrDisplayText As String = ""
        Private mblnAtTheMoney As Boolean = False   'PTS 1230.
        ''' <summary>
        ''' Set by Init and Start so the next tick recomputes even when the event reports no change;
        ''' cleared before the recomputation so only one forced pass happens.
        ''' </summary>
        Private mblnForceUpdate As Boolean
        ''' <summary>
        ''' When True, theoretical price, vega and theta are shown as raw cash grouped in thousands
        ''' instead of being converted into a market price display.
        ''' </summary>
        Private mblnDisplayInCash As Boolean = False
        Private moContract As APIPlus.Contract
#End Region ' Private Members

#Region " Public Properties "
        ''' <summary>
        ''' Side fixed at construction; None for cells that are not bound to calls or puts.
        ''' </summary>
        Public ReadOnly Property CallPut() As CallPutType
            Get
                Return menCallPut
            End Get
        End Property

        ''' <summary>
        ''' May be Nothing when CallPut is None, since Init only resolves a market for a real side.
        ''' </summary>
        Public ReadOnly Property StrikeMarket() As APIPlus.Market
            Get
                Return moStrikeMarket
            End Get
        End Property

        Public ReadOnly Property StrikeGroup() As ContractExpiryStrike
            Get
                Return moStrikeGroup
            End Get
        End Property

        Public Property Tag As String
            Get
                Return msTag
            End Get
            Set(value As String)
                msTag = value
            End Set
        End Property

        ''' <summary>
        ''' Display family chosen at construction; constant for the life of the cell.
        ''' </summary>
        Public ReadOnly Property Display() As OptionSheetCellItemDisplayType
            Get
                Return menDisplay
            End Get
        End Property

        ''' <summary>
        ''' Undefined for cells created through the display-type constructor.
        ''' </summary>
        Public ReadOnly Property ModelDisplay() As ModelOutputType
            Get
                Return menModelOutput
            End Get
        End Property

#End Region ' Public Properties

#Region " Constructors "
        ''' <summary>
        ''' Builds a cell for a model output: the display family is forced to ModelOutput and the
        ''' caller's output type selects price, delta, gamma, vega or theta.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As CallPutType, ByVal penModelDisplay As ModelOutputType, ByVal pbDisplayInCash As Boolean, ByVal poConfig As Config.SheetConfig, ByVal piRow As Integer, ByVal piCol As Integer)
            ' The base constructor runs first so the grid, row and column and the base Style exist
            ' before Init calls UpdateStyle.
            MyBase.New(grid, piRow, piCol)
            Init(poDynamicDataHandler, poStrikeGroup, penCallPut, poConfig, OptionSheetCellItemDisplayType.ModelOutput, penModelDisplay, pbDisplayInCash, False)
        End Sub

        ''' <summary>
        ''' Builds a cell for one of the non-model display families such as straddle, OEV or strike
        ''' distance; the model output is left Undefined.
        ''' </summary>
        Public Sub New(ByVal grid As T4Grid.T4Grid, ByVal poDynamicDataHandler As DynamicDataHandler, ByVal poStrikeGroup As ContractExpiryStrike, ByVal penCallPut As CallPutType, ByVal penDisplay As OptionSheetCellItemDisplayType, ByVal pbDisplayInCash As Boolean, ByVal poConfig As Config.SheetConfig, ByVal piRow As Integer, ByVal piCol As Integer)
            MyBase.New(grid, piRow, piCol)
            Init(poDynamicDataHandler, poStrikeGroup, penCallPut, poConfig, penDisplay, ModelOutputType.Undefined, pbDisplayInCash, False)
        End Sub
#End Region ' Constructors
#Region " IDisposable Members "
        ''' <summary>
        ''' Repeat calls are harmless because the flag is set on the first call; detaching from Tick
        ''' stops the handler from calling into this cell and from holding it through the event's
        ''' delegate list.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
                If moDynamicDataHandler IsNot Nothing Then RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
            End If
        End Sub
#End Region ' IDisposable Members

#Region "Private Methods Init "
        ''' <summary>
        ''' Validates the four required collaborators in order and throws a plain Exception on the
        ''' first missing one, so a half-initialised cell is never produced; then stores the
        ''' references and settings and prepares the first style.
        ''' </summary>
        Private Sub Init(ByVal poDynamicDataHandler As DynamicDataHandler,
                         ByVal poStrikeGroup As ContractExpiryStrike,
                         ByVal penCallPut As CallPutType,
                         ByVal poConfig As Config.SheetConfig,
                         ByVal penDisplay As OptionSheetCellItemDisplayType,
                         ByVal penModelDisplay As ModelOutputType,
                         ByVal pblnDisplayInCash As Boolean,
                         ByVal pblnDisplayAtTheMoneyOnly As Boolean)    'PTS 1230. pblnDisplayAtTheMoneyOnly
            If poDynamicDataHandler Is Nothing Then _
                Throw New Exception("CellAtTheMoneyStrikeItemBase::Init poDynamicDataHandler cannot be nothing")
            ' The handler's contract expiry must already be set, not just the handler itself, or
            ' construction fails here.
            If poDynamicDataHandler.ContractExpiry Is Nothing Then _
                Throw New Exception("CellVolatilityItem::Init ContractExpiry cannot be nothing")
            If poStrikeGroup Is Nothing Then _
               Throw New Exception("CellAtTheMoneyStrikeItemBase::Init poStrikeGroup cannot be nothing")
            If poConfig Is Nothing Then
                Throw New Exception("CellAtTheMoneyModelItemBase::Init poConfig cannot be nothing")
            End If

            moDynamicDataHandler = poDynamicDataHandler

            moStrikeGroup = poStrikeGroup
            menCallPut = penCallPut
            moConfig = poConfig
            mblnDisplayInCash = pblnDisplayInCash
            ' Only a real side resolves a fixed market; with None the field stays Nothing and
            ' later conversions fall back to the call or put market chosen from the strike's
            ' position.
            If penCallPut <> CallPutType.None Then moStrikeMarket = poStrikeGroup.GetMarket(penCallPut)

            menDisplay = penDisplay

            menModelOutput = penModelDisplay

            ' Gives the cell its formatting immediately, before any tick has produced text, so an
            ' empty cell already shows the right colours.
            UpdateStyle()
            ' Ensures the first tick after Start fills the text even if that tick reports no data
            ' change.
            mblnForceUpdate = True
        End Sub
#End Region ' Private Methods Init
#Region "Private Methods "
        ''' <summary>
        ''' Looks up the volatility for this strike at the current at-the-money cash level, then
        ''' asks the model for the requested output at that volatility; the result is Nothing when
        ''' the model cannot produce a value, and callers treat that as empty text.
        ''' </summary>
        Private Function GetModelResultCash(ByVal penModelDisplay As ModelOutputType, ByVal penCallPut As CallPutType) As Nullable(Of Double)
            Dim mdblModelResult As Nullable(Of Double)
            mdblModelResult = Nothing

            ' The volatility lookup is keyed on the strike's cash value and the handler's
            ' at-the-money cash, so it moves with the underlying on every tick.
            Dim mdblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)

            mdblModelResult = moDynamicDataHandler.Profile.Model.GetValue(penModelDisplay, penCallPut, moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, mdblVolatility, False)

            Return mdblModelResult
        End Function

        ''' <summary>
        ''' Tick handler attached by Start; it recomputes only when the event reports changed data
        ''' or a forced refresh is pending, so unchanged ticks cost nothing.
        ''' </summary>
        Private Sub moDynamicDataHandler_Tick(ByVal sender As Object, ByVal e As EventArgs.DynamicDataChangedEventArgs)
            If Not mbIsDisposed Then
                Try
                    If e.Changed OrElse mblnForceUpdate Then
                        ' Cleared before Update so a forced refresh happens once, even if Update
                        ' produces no visible change.
                        mblnForceUpdate = False
                        Update()
                    End If
                Catch ex As Exception
                    ' Exceptions are traced and swallowed so one failing cell does not stop the
                    ' Tick event from reaching the other subscribers.
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Recomputes text and style and raises OnUpdated once if either changed.
        ''' </summary>
        Private Sub Update()
            Try
                'if the display text or style has changed then fire the 'updated' event
                If UpdateDisplayText() Or UpdateStyle() Then OnUpdated()

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the cell text from the current market state and returns True only when it
        ''' differs from the cached text. Text starts empty and every path that cannot compute a
        ''' value leaves it empty, so missing data blanks the cell rather than leaving a stale
        ''' figure. Nothing is computed unless the profile exists and yields an underlying market.
        ''' An exception skips the comparison, so the previous text stays and False is returned.
        ''' </summary>
        Private Function UpdateDisplayText() As Boolean
            Dim lblnUpdated As Boolean = False

            Try
                Dim lstrText As String = ""

                Dim lmktUnderlying As Market = Nothing
                If moDynamicDataHandler.Profile IsNot Nothing AndAlso moDynamicDataHandler.Profile.TryGetUnderlyingMarket(lmktUnderlying) Then
                    ' Decides from the strike's position against at-the-money cash which side is
                    ' the active one for this strike; that side then picks the market used for
                    ' conversions when the cell has no fixed side.
                    Dim lenStrikeCP As CallPutType = OptionsMath.Util.Modeling.GetCallPutFromATMStrike(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash)
                    Dim lmktStrikeActiveCP As Market = Nothing
                    ' Any result other than Call, including Put or an undefined value, selects the
                    ' put market.
                    If lenStrikeCP = CallPutType.Call Then
                        lmktStrikeActiveCP = moStrikeGroup.CallMarket
                    Else
                        lmktStrikeActiveCP = moStrikeGroup.PutMarket
                    End If

                    If menDisplay = OptionSheetCellItemDisplayType.ModelOutput Then
                        ' Price-like outputs are converted into a market's price display; every
                        ' other model output goes to the ratio branch below and is shown with a
                        ' numeric format string.
                        If menModelOutput = ModelOutputType.TheoreticalPrice OrElse menModelOutput = ModelOutputType.Vega OrElse menModelOutput = ModelOutputType.Theta Then
                            Dim ldblModelOutput As Nullable(Of Double) = Nothing
                            ' The theoretical price uses the cell's own side, while vega and theta
                            ' use the strike-derived side, so those two still work when the cell's
                            ' side is None.
                            If menModelOutput = ModelOutputType.TheoreticalPrice Then
                                ldblModelOutput = GetModelResultCash(menModelOutput, menCallPut)
                            Else
                                ldblModelOutput = GetModelResultCash(menModelOutput, lenStrikeCP)
                            End If
                            If ldblModelOutput IsNot Nothing Then
                                If mblnDisplayInCash Then
                                    ' Cash mode uses a grouping format with only optional digits,
                                    ' so 1234567.4 shows as "1,234,567" and -1500 as "-1,500"; a
                                    ' value that rounds to 0 shows as an empty string.
                                    lstrText = String.Format("{0:###,###,###}", (ldblModelOutput.GetValueOrDefault()))
                                Else
                                    ' Prefers the fixed-side market and falls back to the
                                    ' active-side market; if both are Nothing no text is produced.
                                    Dim lmktConversion As Market = moStrikeMarket
                                    If lmktConversion Is Nothing Then lmktConversion = lmktStrikeActiveCP
                                    If lmktConversion IsNot Nothing Then
                                        ' Turns the model's cash value into a price in the
                                        ' conversion market's units before formatting.
                                        Dim lprice As Price = Price.FromCash(lmktConversion, ldblModelOutput.Value)
                                        Select Case menModelOutput
                                            Case ModelOutputType.TheoreticalPrice
                                                ' With force-to-tick set, the value is shown in the
                                                ' market's tick-based display; otherwise it is
                                                ' rounded with a precision argument.
                                                If Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ForceToTickTheoPrice Then
                                                    lstrText = Price.ToDisplay(lmktConversion, lprice)
                                                Else
                                                    ' When theo precision is disabled the rounding call
                                                    ' receives 0 instead of the configured theo
                                                    ' precision.
                                                    If Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DisableTheoPrecision Then 'Disabled Theo Precision
                                                        lstrText = Price.ToDisplayRounded(lmktConversion, lprice, 0)
                                                    Else
                                                        lstrText = Price.ToDisplayRounded(lmktConversion, lprice, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                                                    End If
                                                End If
                                            ' Vega follows the same pattern as the price but uses
                                            ' its own force-to-tick switch and precision setting.
                                            Case ModelOutputType.Vega
                                                If Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ForceToTickVega Then
                                                    lstrText = Price.ToDisplay(lmktConversion, lprice)
                                                Else
                                                    lstrText = Price.ToDisplayRounded(lmktConversion, lprice, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionVega)
                                                End If
                                            ' Theta likewise has its own force-to-tick switch and
                                            ' precision setting.
                                            Case ModelOutputType.Theta
                                                If Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ForceToTickTheta Then
                                                    lstrText = Price.ToDisplay(lmktConversion, lprice)
                                                Else
                                                    lstrText = Price.ToDisplayRounded(lmktConversion, lprice, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheta)
                                                End If

                                        End Select

                                    End If
                                End If
                            End If


                        Else

                            ' Ratio branch for delta, gamma and any other model output. A value is
                            ' only computed when the handler has an at-the-money strike; otherwise
                            ' the text stays empty.
                            Dim ldblModelOutput As Nullable(Of Double) = Nothing
                            If moDynamicDataHandler.AtTheMoneyStrikeCash IsNot Nothing Then
                                ' Centre volatility at this strike for the current at-the-money
                                ' cash; used by the direct model calls and as the middle point for
                                ' iterative gamma.
                                Dim ldblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                ' The series hedge type chooses between a direct model evaluation
                                ' and a finite-difference one around the at-the-money price; any
                                ' other hedge type leaves the output Nothing and the text empty.
                                Select Case moDynamicDataHandler.Profile.Series.Config.HedgeType
                                    Case HedgeDeltaType.Hedge_Delta
                                        ' Delta is taken for the cell's own side; the other
                                        ' outputs use the side derived from the strike.
                                        If menModelOutput = ModelOutputType.Delta Then
                                            ldblModelOutput = moDynamicDataHandler.Profile.Model.GetValue(menModelOutput, menCallPut, moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, ldblVolatility, False)
                                        Else
                                            ldblModelOutput = moDynamicDataHandler.Profile.Model.GetValue(menModelOutput, lenStrikeCP, moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, ldblVolatility, False)
                                        End If

                                    Case HedgeDeltaType.Iterative_Delta
                                        ' Number of price increments of the underlying market by
                                        ' which the at-the-money price is shifted down and up. For
                                        ' example, with a run of 2 and an at-the-money price P,
                                        ' the lower point is P minus 2 increments and the upper
                                        ' point is P plus 2 increments, each converted to cash.
                                        Dim delta As Integer = moDynamicDataHandler.Profile.Series.Config.IterativeDeltaRun
                                        Dim pTheoATMCash As Nullable(Of Price) = Nothing
                                        ' Without an at-the-money price the output stays Nothing
                                        ' and the cell shows empty text.
                                        If moDynamicDataHandler.TryGetATMPrice(pTheoATMCash) Then
                                            Select Case menModelOutput

                                                Case ModelOutputType.Delta

                                                    ' TryGetATMPrice has returned True, so the nullable
                                                    ' holds a value; the shifted price is converted back
                                                    ' to cash through the underlying market.
                                                    Dim delta1 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, -delta)))
                                                    Dim delta2 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, delta)))
                                                    ' The volatility is looked up again at each shifted
                                                    ' underlying level, so the finite difference
                                                    ' reflects both the price move and the resulting
                                                    ' change in volatility at this strike.
                                                    Dim volat1 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, delta1)
                                                    Dim volat2 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, delta2)
                                                    ' Iterative delta is computed for the cell's own
                                                    ' side from the two shifted points and their
                                                    ' volatilities.
                                                    ldblModelOutput = moDynamicDataHandler.Profile.Model.GetIterativeDelta(menCallPut, moStrikeGroup.StrikeCash, volat1, volat2, delta1, delta2, False)

                                                ' Gamma uses the same shifted points as delta but
                                                ' also passes the centre level and centre
                                                ' volatility, and uses the strike-derived side.
                                                Case ModelOutputType.Gamma

                                                    Dim gamma1 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, -(delta))))
                                                    Dim gamma2 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, (delta))))
                                                    Dim volat1 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, gamma1)
                                                    Dim volat2 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, gamma2)
                                                    ldblModelOutput = moDynamicDataHandler.Profile.Model.GetIterativeGamma(lenStrikeCP, moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, ldblVolatility, volat1, volat2, gamma1, gamma2, False)

                                                ' Any other output in iterative mode falls back to
                                                ' the direct model value for the strike-derived
                                                ' side.
                                                Case Else

                                                    ldblModelOutput = moDynamicDataHandler.Profile.Model.GetValue(menModelOutput, lenStrikeCP, moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, ldblVolatility, False)

                                            End Select
                                        End If

                                End Select
                            End If

                            ' Delta and gamma each have their own full format string from the
                            ' global settings; any other output is formatted with the delta
                            ' format.
                            If ldblModelOutput IsNot Nothing Then
                                Select Case menModelOutput
                                    Case ModelOutputType.Delta
                                        lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, ldblModelOutput.Value)
                                    Case ModelOutputType.Gamma
                                        lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.GammaPrecisionFullFormat, ldblModelOutput.Value)
                                    Case Else
                                        lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.DeltaPrecisionFullFormat, ldblModelOutput.Value)
                                End Select
                            End If
                        End If
                    Else
                        'cases for output type other than "model"
                        Select Case menDisplay
                            ' Straddle value from the model at this strike's volatility, converted
                            ' through the active-side market (not the fixed one) and formatted
                            ' with the same force-to-tick and theo precision rules as the
                            ' theoretical price.
                            Case OptionSheetCellItemDisplayType.Straddle
                                Dim mdblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                Dim ldblTheo As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetStraddleCash(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, mdblVolatility, False)
                                If ldblTheo IsNot Nothing Then
                                    Dim pTheo As Price = Price.FromCash(lmktStrikeActiveCP, ldblTheo.Value)
                                    If Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.ForceToTickTheoPrice Then
                                        lstrText = Price.ToDisplay(lmktStrikeActiveCP, pTheo)
                                    Else
                                        If Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DisableTheoPrecision Then
                                            lstrText = Price.ToDisplayRounded(lmktStrikeActiveCP, pTheo, 0)
                                        Else
                                            lstrText = Price.ToDisplayRounded(lmktStrikeActiveCP, pTheo, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                                        End If
                                    End If
                                End If
                            ' Theoretical price re-evaluated with the underlying at its settlement
                            ' price instead of the live at-the-money level. It needs both a
                            ' settlement and a fixed-side market, so a cell with side None shows
                            ' nothing. It is always rounded with the theo precision, with no
                            ' force-to-tick option.
                            Case OptionSheetCellItemDisplayType.TheoAtSettle
                                Dim lsettUnderlying As MarketSettlement = lmktUnderlying.Reference.GetSettlement()
                                If lsettUnderlying IsNot Nothing AndAlso moStrikeMarket IsNot Nothing Then
                                    ' The settlement display price is converted to cash through
                                    ' the settlement's own market, and the volatility is looked up
                                    ' at that level.
                                    Dim mdblVolAtSettle As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, CDbl(Price.ToCash(lsettUnderlying.Market, lsettUnderlying.DisplaySettlement)))
                                    Dim mdblModelResult As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetValue(ModelOutputType.TheoreticalPrice, menCallPut, CDbl(Price.ToCash(lsettUnderlying.Market, lsettUnderlying.DisplaySettlement)), moStrikeGroup.StrikeCash, mdblVolAtSettle, False)
                                    If mdblModelResult IsNot Nothing Then
                                        Dim pTheoATSettle As Price = Price.FromCash(moStrikeMarket, mdblModelResult.Value)
                                        lstrText = Price.ToDisplayRounded(moStrikeMarket, pTheoATSettle, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                                    End If
                                End If

                            ' Volatility at this strike with the underlying at its settlement
                            ' price, formatted with the volatility format; no call/put side or
                            ' option market is needed.
                            Case OptionSheetCellItemDisplayType.VolAtSettle
                                Dim lsettVolUnderlying As MarketSettlement = lmktUnderlying.Reference.GetSettlement()
                                If lsettVolUnderlying IsNot Nothing Then
                                    Dim mdblSettleCashValue As Nullable(Of Double) = CDbl(Price.ToCash(lsettVolUnderlying.Market, lsettVolUnderlying.DisplaySettlement))
                                    If mdblSettleCashValue IsNot Nothing Then
                                        Dim mdblVolAtSettle As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, mdblSettleCashValue.Value)
                                        ' If the volatility lookup returns Nothing, reading .Value
                                        ' throws; the outer Catch traces it and the previously
                                        ' cached text remains.
                                        lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat, mdblVolAtSettle.Value)
                                    End If
                                End If

                            ' Needs both the at-the-money strike and cash. Volatilities are looked
                            ' up for the at-the-money strike and for this strike, each against
                            ' current at-the-money cash, and the model combines them with both
                            ' strikes.
                            Case OptionSheetCellItemDisplayType.OEV
                                Dim ATMVolatility As Nullable(Of Double) = Nothing
                                Dim StrikeVolatility As Nullable(Of Double) = Nothing
                                If moDynamicDataHandler.AtTheMoneyStrikeCash IsNot Nothing AndAlso moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    ATMVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    StrikeVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    Dim mdblOEV As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetOEV(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, StrikeVolatility, moDynamicDataHandler.AtTheMoneyStrikeCash, ATMVolatility, False)
                                    If mdblOEV IsNot Nothing Then lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, mdblOEV.Value)
                                End If

                            ' Same inputs as OEV, plus an underlying market for the iterative
                            ' variant. Hedge_Delta uses the basic model call; Iterative_Delta adds
                            ' volatilities at the shifted underlying levels for both this strike
                            ' and the at-the-money strike.
                            Case OptionSheetCellItemDisplayType.OEG
                                Dim ATMVolatility As Nullable(Of Double) = Nothing
                                Dim StrikeVolatility As Nullable(Of Double) = Nothing
                                If moDynamicDataHandler.AtTheMoneyStrikeCash IsNot Nothing AndAlso moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    If lmktUnderlying IsNot Nothing Then
                                        ATMVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                        StrikeVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                        Dim mdblOEG As Nullable(Of Double) = Nothing
                                        Select Case moDynamicDataHandler.Profile.Series.Config.HedgeType
                                            Case HedgeDeltaType.Hedge_Delta
                                                mdblOEG = moDynamicDataHandler.Profile.Model.GetOEG(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, StrikeVolatility, moDynamicDataHandler.AtTheMoneyStrikeCash, ATMVolatility, False)
                                            Case HedgeDeltaType.Iterative_Delta
                                                Dim delta As Integer = moDynamicDataHandler.Profile.Series.Config.IterativeDeltaRun
                                                Dim pTheoATMCash As Nullable(Of Price) = Nothing
                                                If moDynamicDataHandler.TryGetATMPrice(pTheoATMCash) Then
                                                    ' Shifted cash levels are built exactly as in the
                                                    ' iterative delta branch: the at-the-money price
                                                    ' moved down and up by the configured number of
                                                    ' increments.
                                                    Dim delta1 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, -delta)))
                                                    Dim delta2 As Nullable(Of Double) = CDbl(Price.ToCash(lmktUnderlying, pTheoATMCash.GetValueOrDefault().AddIncrements(lmktUnderlying, delta)))
                                                    Dim volat1 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, delta1)
                                                    Dim volat2 As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, delta2)
                                                    ' The at-the-money strike's volatility at each
                                                    ' shifted level lets the model account for the
                                                    ' at-the-money leg moving as well as this strike's
                                                    ' leg.
                                                    Dim volat1ATM As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, delta1)
                                                    Dim volat2ATM As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, delta2)
                                                    mdblOEG = moDynamicDataHandler.Profile.Model.GetOEG(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, StrikeVolatility, moDynamicDataHandler.AtTheMoneyStrikeCash, ATMVolatility,
                                                                                                        volat1, volat2, delta1, delta2, volat1ATM, volat2ATM, False) 'Updated OEG formula
                                                End If
                                        End Select
                                        If mdblOEG IsNot Nothing Then lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, mdblOEG.Value)
                                    End If
                                End If

                            ' Uses the same at-the-money and strike volatilities as OEV; unlike
                            ' OEG there is no iterative variant, so the hedge type is not
                            ' consulted.
                            Case OptionSheetCellItemDisplayType.OET
                                Dim ATMVolatility As Nullable(Of Double) = Nothing
                                Dim StrikeVolatility As Nullable(Of Double) = Nothing
                                If moDynamicDataHandler.AtTheMoneyStrikeCash IsNot Nothing AndAlso moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    If lmktUnderlying IsNot Nothing Then
                                        ATMVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                        StrikeVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                        Dim mdblOET As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetOET(moDynamicDataHandler.AtTheMoneyCash, moStrikeGroup.StrikeCash, StrikeVolatility, moDynamicDataHandler.AtTheMoneyStrikeCash, ATMVolatility, False)
                                        If mdblOET IsNot Nothing Then lstrText = String.Format(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.OEPrecisionFullFormat, mdblOET.Value)
                                    End If
                                End If
                            Case OptionSheetCellItemDisplayType.SlopePremium
                                ' PTS1245 - Slope premium for all strikes should be percentage to the ATM strike premium - display theo price, not vol difference
                                Dim ATMVolatility As Nullable(Of Double) = Nothing
                                Dim StrikeVolatility As Nullable(Of Double) = Nothing
                                ' Requires an at-the-money strike and an active-side market,
                                ' because the model's cash result is converted into that market's
                                ' price and rounded with the theo precision.
                                If moDynamicDataHandler.AtTheMoneyStrikeCash IsNot Nothing AndAlso lmktStrikeActiveCP IsNot Nothing Then
                                    ATMVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moDynamicDataHandler.AtTheMoneyStrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    StrikeVolatility = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    Dim mdblSlopePremium As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetSlopePremium(moStrikeGroup.StrikeCash, StrikeVolatility, moDynamicDataHandler.AtTheMoneyCash, ATMVolatility, False)
                                    If mdblSlopePremium IsNot Nothing Then
                                        Dim pSlopePremium As Price = Price.FromCash(lmktStrikeActiveCP, mdblSlopePremium.Value)
                                        lstrText = Price.ToDisplayRounded(lmktStrikeActiveCP, pSlopePremium, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                                    End If
                                End If

                            ' Plain distance of the strike from at-the-money cash as computed by
                            ' the model, shown with four decimals and no leading zero, so 0.0525
                            ' shows as ".0525" and 1.5 as "1.5000".
                            Case OptionSheetCellItemDisplayType.StrikeDistancePercentage
                                If moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    Dim ldblModelOutput As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetStrikeDistancePercentage(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    If ldblModelOutput IsNot Nothing Then lstrText = String.Format("{0:.0000}", ldblModelOutput)
                                End If

                            ' Uses the volatility calculator's single crux volatility, which takes
                            ' no strike, so every strike gets the same volatility input; shown
                            ' with three decimals and no leading zero.
                            Case OptionSheetCellItemDisplayType.StrikeStDevDTE
                                If moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    Dim ldblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetCruxVolatility()
                                    If ldblVolatility IsNot Nothing Then
                                        Dim ldblModelOutput As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetStrikeStandardDeviationDTE(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash, ldblVolatility, False)
                                        If ldblModelOutput IsNot Nothing Then lstrText = String.Format("{0:.000}", ldblModelOutput)
                                    End If
                                End If

                            ' Same as the variant above but through the model call that takes no
                            ' trailing flag; also three decimals.
                            Case OptionSheetCellItemDisplayType.StrikeStDev
                                If moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    Dim ldblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetCruxVolatility()
                                    If ldblVolatility IsNot Nothing Then
                                        Dim ldblModelOutput As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetStrikeStandardDeviation(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash, ldblVolatility)
                                        If ldblModelOutput IsNot Nothing Then lstrText = String.Format("{0:.000}", ldblModelOutput)
                                    End If
                                End If

                            ' Rent is derived from this strike's volatility alone. For the
                            ' DerivaPriceModel type it is shown as a bare number with two
                            ' decimals, so 0.5 shows as ".50". Otherwise it is scaled by
                            ' at-the-money cash, so a rent of 0.02 at 4000 gives 80 in cash, which
                            ' is then shown as an underlying price with theo precision.
                            Case OptionSheetCellItemDisplayType.StrikeRent
                                If moDynamicDataHandler.AtTheMoneyCash IsNot Nothing Then
                                    Dim ldblVolatility As Nullable(Of Double) = moDynamicDataHandler.Profile.VolCalc.GetVolatility(moStrikeGroup.StrikeCash, moDynamicDataHandler.AtTheMoneyCash)
                                    If ldblVolatility IsNot Nothing Then
                                        Dim ldblModelOutput As Nullable(Of Double) = moDynamicDataHandler.Profile.Model.GetStrikeRent(ldblVolatility.Value)
                                        If ldblModelOutput IsNot Nothing Then
                                            If moDynamicDataHandler.Profile.Series.Config.ModelType = ModelType.DerivaPriceModel Then
                                                lstrText = String.Format("{0:#.00}", ldblModelOutput)
                                            Else
                                                Dim prent As Price = Price.FromCash(lmktUnderlying, ldblModelOutput.Value * moDynamicDataHandler.AtTheMoneyCash.Value)
                                                lstrText = Price.ToDisplayRounded(lmktUnderlying, prent, Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                                            End If
                                        End If
                                    End If
                                End If

                        End Select

                    End If
                End If

                ' Ordinal string comparison against the cached text; only a real change updates
                ' the cache and reports True, so unchanged ticks raise no event.
                If Not mstrDisplayText.Equals(lstrText) Then
                    mstrDisplayText = lstrText
                    lblnUpdated = True
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lblnUpdated
        End Function

        ''' <summary>
        ''' Builds the style the cell should have now and merges it into the base Style when it
        ''' differs, returning True so Update raises OnUpdated. Merging changes the existing base
        ''' style object rather than replacing it.
        ''' </summary>
        Private Function UpdateStyle() As Boolean
            Dim lblnUpdated As Boolean = False
            Try
                Dim formatStyle As Style = GetStyle()

                ' Equality is decided by the Style type's own Equals; when it reports a match
                ' nothing is merged.
                If Style Is Nothing OrElse Not Style.Equals(formatStyle) Then
                    Style.Merge(formatStyle)
                    lblnUpdated = True
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lblnUpdated
        End Function

        ''' <summary>
        ''' Called by the grid when it paints the cell. It does no computation: it hands over the
        ''' text cached by the last tick, or empty text once the cell has been disposed.
        ''' </summary>
        Public Overrides Sub OnCustomizeDisplayText(ByVal grid As T4Grid.T4Grid, ByVal e As CustomFormatTextEventArgs)
            ' The base handler runs first so this cell's text replaces whatever it set.
            MyBase.OnCustomizeDisplayText(grid, e)
            If Not mbIsDisposed Then
                e.FormattedValue = mstrDisplayText
            Else
                e.FormattedValue = ""
            End If
        End Sub

        ''' <summary>
        ''' Style for theoretical-price cells. When per-month formatting is off, all colours and
        ''' font come from one shared theo format. When it is on, the font comes from the per-month
        ''' theo format and the colours from the expiry month's entry. Font size is scaled by the
        ''' sheet zoom, so size 9 at zoom 1.25 gives 11.25. A disposed cell gets an empty Style.
        ''' </summary>
        Private Function GetPriceMonthStyle() As Style
            Dim lstyle As New Style
            If Not mbIsDisposed Then
                Try
                    Dim ldblConfigZoom As Double = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                    If Not Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllowFormatIndividualMonths Then
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormat.FontStyle
                    Else
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormatIndividualMonths.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoPriceFormatIndividualMonths.FontStyle

                        ' The expiry month, 1 to 12, picks the month's price colours; a failure
                        ' while reading the expiry is traced and the partly filled style is
                        ' returned.
                        Select Case moStrikeGroup.GetExpiryDate().Month
                            Case 1
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.FontColorPrice
                            Case 2
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.FontColorPrice
                            Case 3
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.FontColorPrice
                            Case 4
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.FontColorPrice
                            Case 5
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.FontColorPrice
                            Case 6
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.FontColorPrice
                            Case 7
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.FontColorPrice
                            Case 8
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.FontColorPrice
                            Case 9
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.FontColorPrice
                            Case 10
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.FontColorPrice
                            Case 11
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.FontColorPrice
                            Case 12
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.FontColorPrice
                        End Select
                    End If
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
            Return lstyle
        End Function

        ''' <summary>
        ''' Style for delta cells, built like the price style but with delta colours and the text
        ''' alignment from the delta format in both modes.
        ''' </summary>
        Private Function GetDeltaMonthStyle() As Style
            Dim lstyle As New Style
            If Not mbIsDisposed Then
                Try

                    Dim ldblConfigZoom As Double = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                    If Not Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllowFormatIndividualMonths Then
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormat.FontStyle
                        lstyle.TextAlignment = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormat.AlignmentStyle
                    Else
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormatIndividualMonths.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormatIndividualMonths.FontStyle
                        lstyle.TextAlignment = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.DeltaFormatIndividualMonths.AlignmentStyle

                        Select Case moStrikeGroup.GetExpiryDate().Month
                            Case 1
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.FontColorDelta
                            Case 2
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.FontColorDelta
                            Case 3
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.FontColorDelta
                            Case 4
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.FontColorDelta
                            Case 5
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.FontColorDelta
                            Case 6
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.FontColorDelta
                            Case 7
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.FontColorDelta
                            Case 8
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.FontColorDelta
                            Case 9
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.FontColorDelta
                            Case 10
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.FontColorDelta
                            Case 11
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.FontColorDelta
                            Case 12
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.BackColorDelta
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.FontColorDelta
                        End Select
                    End If
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
            Return lstyle
        End Function

        ''' <summary>
        ''' Style for straddle cells: font settings come from the straddle formats, but in per-month
        ''' mode the colours reuse each month's price colours rather than a straddle-specific set.
        ''' </summary>
        Private Function GetStraddleMonthStyle() As Style
            Dim lstyle As New Style
            If Not mbIsDisposed Then
                Try
                    Dim ldblConfigZoom As Double = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                    If Not Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.AllowFormatIndividualMonths Then
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormat.FontStyle
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormat.FontColor
                    Else
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormatIndividualMonths.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoStraddlePriceFormatIndividualMonths.FontStyle

                        Select Case moStrikeGroup.GetExpiryDate().Month
                            Case 1
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJan.FontColorPrice
                            Case 2
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatFeb.FontColorPrice
                            Case 3
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMar.FontColorPrice
                            Case 4
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatApr.FontColorPrice
                            Case 5
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatMay.FontColorPrice
                            Case 6
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJun.FontColorPrice
                            Case 7
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatJul.FontColorPrice
                            Case 8
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatAug.FontColorPrice
                            Case 9
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatSep.FontColorPrice
                            Case 10
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatOct.FontColorPrice
                            Case 11
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatNov.FontColorPrice
                            Case 12
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.BackColorPrice
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.FormatDec.FontColorPrice
                        End Select
                    End If
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex, "", "")
                End Try
            End If
            Return lstyle
        End Function

        ''' <summary>
        ''' Picks the base style for the display family and, for at-the-money strikes, overrides
        ''' only the back and fore colours. Greek-like fields take the Greek at-the-money colours;
        ''' theo, delta, straddle and settle cells take the plain at-the-money colours. Any display
        ''' or output not listed gets an empty Style, apart from that override.
        ''' </summary>
        Private Function GetStyle() As Style
            Dim lstyle As New Style
            Try
                ' Marks fields that use the Greek at-the-money colours; delta, price, straddle and
                ' settle cells leave it False.
                Dim lblnGreekField As Boolean = False
                Dim ldblConfigZoom As Double = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OptionSheetZoom
                Select Case menDisplay
                    Case OptionSheetCellItemDisplayType.ModelOutput
                        Select Case menModelOutput
                            Case ModelOutputType.TheoreticalPrice
                                lstyle = GetPriceMonthStyle()

                            Case ModelOutputType.Delta
                                lstyle = GetDeltaMonthStyle()

                            'Add format for Vega background color
                            Case ModelOutputType.Vega
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VegaFormat.BackColor
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VegaFormat.FontColor
                                lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VegaFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                                lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.VegaFormat.FontStyle
                                lblnGreekField = True

                            Case ModelOutputType.Gamma
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GammaFormat.BackColor
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GammaFormat.FontColor
                                lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GammaFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                                lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GammaFormat.FontStyle
                                lblnGreekField = True

                            Case ModelOutputType.Theta
                                lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ThetaFormat.BackColor
                                lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ThetaFormat.FontColor
                                lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ThetaFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                                lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ThetaFormat.FontStyle
                                lblnGreekField = True
                        End Select

                        'the rest of the cases are for output types other than "model"
                    Case OptionSheetCellItemDisplayType.SlopePremium
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontStyle
                        lblnGreekField = True

                    Case OptionSheetCellItemDisplayType.OEV
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEVFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEVFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEVFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEVFormat.FontStyle
                        lblnGreekField = True

                    Case OptionSheetCellItemDisplayType.OEG
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEGFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEGFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEGFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OEGFormat.FontStyle
                        lblnGreekField = True

                    Case OptionSheetCellItemDisplayType.OET
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OETFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OETFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OETFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.OETFormat.FontStyle
                        lblnGreekField = True

                    Case OptionSheetCellItemDisplayType.Straddle
                        lstyle = GetStraddleMonthStyle()

                    Case OptionSheetCellItemDisplayType.TheoAtSettle
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoAtSettleFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoAtSettleFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoAtSettleFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoAtSettleFormat.FontStyle

                    Case OptionSheetCellItemDisplayType.VolAtSettle
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoVolAtSettleFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoVolAtSettleFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoVolAtSettleFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.TheoVolAtSettleFormat.FontStyle

                    ' The four strike-distance displays share the slope premium format and count
                    ' as Greek-like for the at-the-money colours.
                    Case OptionSheetCellItemDisplayType.StrikeDistancePercentage,
                    OptionSheetCellItemDisplayType.StrikeStDevDTE,
                    OptionSheetCellItemDisplayType.StrikeStDev,
                    OptionSheetCellItemDisplayType.StrikeRent
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontColor
                        lstyle.FontSize = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontSize * ldblConfigZoom 'fontsize ' PTS 1013 "GUI Sheet - Configuration Menu - Change to add "Text Size" to standard menu selections
                        lstyle.FontStyle = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.SlopePremiumFormat.FontStyle
                        lblnGreekField = True

                End Select

                ' The at-the-money test is asked of the handler on each style build, so the
                ' highlight moves with the market; only colours change and font size and style are
                ' kept.
                If moDynamicDataHandler.IsStrikeAtTheMoney(moStrikeGroup.StrikeCash) Then
                    If lblnGreekField = True Then
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GreekATMFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.GreekATMFormat.FontColor
                    Else
                        lstyle.BackColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ATMFormat.BackColor
                        lstyle.ForeColor = Settings.SharedSettingsHost.Instance.DisplaySettings.SheetFormats.ATMFormat.FontColor
                    End If
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return lstyle
        End Function

        ''' <summary>
        ''' Linear colour blend between two colours by elapsed time. Before the fade start the
        ''' position is 0 and the start colour is returned; a fade start at or beyond the total is
        ''' reset to 0. Example: black to white, total 10, start 2, current 6 gives
        ''' (6-2)/(10-2)=0.5, each channel 127.5, which CInt rounds to 128. Alpha is not carried;
        ''' the result is opaque.
        ''' </summary>
        Private Function ColorFader(ByVal startcolor As System.Drawing.Color, ByVal endcolor As System.Drawing.Color, ByVal currentduration As Double, ByVal totalduration As Double, Optional ByVal durationtostartfade As Double = 0.0) As System.Drawing.Color
            Dim FadeInPos As Double = 0
            If durationtostartfade >= totalduration Then durationtostartfade = 0.0
            ' Callers keep currentduration within totalduration; beyond it the position exceeds 1
            ' and a channel can leave 0 to 255, which Color.FromArgb rejects with an exception.
            If currentduration >= durationtostartfade Then FadeInPos = (currentduration - durationtostartfade) / (totalduration - durationtostartfade)
            Dim R = (CDbl(endcolor.R) - CDbl(startcolor.R)) * FadeInPos
            Dim G = (CDbl(endcolor.G) - CDbl(startcolor.G)) * FadeInPos
            Dim B = (CDbl(endcolor.B) - CDbl(startcolor.B)) * FadeInPos
            Return System.Drawing.Color.FromArgb(CInt(startcolor.R + R), CInt(startcolor.G + G), CInt(startcolor.B + B))
        End Function

        ''' <summary>
        ''' Same per-channel blend as ColorFader but with the position passed in directly; for
        ''' example, a red channel going from 0 to 200 at progress 0.25 gives 50.
        ''' </summary>
        Private Function ColorTransparency(ByVal startcolor As System.Drawing.Color, ByVal endcolor As System.Drawing.Color, ByVal ProgressLevel As Double) As System.Drawing.Color 'ProgressLevel 0 - 1
            Dim R = (CDbl(endcolor.R) - CDbl(startcolor.R)) * ProgressLevel
            Dim G = (CDbl(endcolor.G) - CDbl(startcolor.G)) * ProgressLevel
            Dim B = (CDbl(endcolor.B) - CDbl(startcolor.B)) * ProgressLevel
            Return System.Drawing.Color.FromArgb(CInt(startcolor.R + R), CInt(startcolor.G + G), CInt(startcolor.B + B))
        End Function
#End Region ' Private Methods

#Region " ISheetCellItem Members "

        ''' <summary>
        ''' Removing before adding keeps a single subscription even if Start is called repeatedly,
        ''' since removing an absent handler does nothing. The force flag makes the next tick fill
        ''' the cell regardless of its changed flag.
        ''' </summary>
        Public Overrides Sub Start()
            RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
            AddHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick

            mblnForceUpdate = True

        End Sub

        ''' <summary>
        ''' Detaches from Tick; the cached text stays and is still shown by the grid until the cell
        ''' is started again or disposed.
        ''' </summary>
        Public Overrides Sub [Stop]()
            RemoveHandler moDynamicDataHandler.Tick, AddressOf moDynamicDataHandler_Tick
        End Sub

#End Region ' ISheetCellItem Members

    End Class

End Namespace
