' Builds a grid report of fills, one row per trade, showing the trade price, a theoretical price
' and a theoretical P&L. OnGetRowData picks an inventory filter from the analyzer config, joins
' each trade to its market, underlying market and account, and builds a ReportRow for each match.
' The ReportRow constructor computes the theo directly from futures cash for futures, or through
' the volatility profile's model for options. TryAddRowData flattens each row into an object array
' whose slot positions match the column numbers set in OnInitGrid, with the ReportRow itself at
' slot 0, which hit tests and row styling read back.
Option Explicit On
Option Infer Off
Option Strict On

Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Portfolio.Config
Imports DALLEDEX.T4Screen2.Settings

Namespace Portfolio.Reports.TradeReport

#Region "ReportRow"

   ''' <summary>
   ''' Holds one fill and its display strings; the public fields feed the grid row array and hit
   ''' tests, while the private fields keep the inputs ToString needs for the Detail column.
   ''' </summary>
   Friend Class ReportRow

      ''' <summary>
      ''' Nullable so an unavailable futures cash or theo stays Nothing; ToString then prints 0 for
      ''' mdblAFC through GetValueOrDefault.
      ''' </summary>
      Private mdblAFC As Double? = Nothing
      Private mdblTimeInYears As Double? = Nothing
      Private mdblTradeCash As Double? = Nothing
      Private mdblTheoCash As Double? = Nothing

      Private moAccount As AccountInfo
      Private moFill As TradeInfo
      Private moMarket As MarketInfo
      Private moUndMarket As UndMarketInfo
      Private moSupported As RecordSupported

      Public UpdateID As String
      Public GroupID As String
      Public SortValue As DateTime
      Public FillID As String
      Public AccountNumber As String
      Public ExchangeID As String
      Public ContractID As String
      Public ExchangeDescription As String
      Public ContractDescription As String
      Public MarketDescription As String
      Public MarketID As String
      Public BuySell As BuySell
      Public Volume As Integer
      Public TradeDisplay As String
      Public TheoDisplay As String
      Public TheoPLDisplay As String
      Public TradeDay As DateTime
      Public TradeTime As DateTime
      Public CallPut As OptionsMath.CallPutType
      Public Expiry As Integer
      Public FutureOption As OptionsMath.FutureOptionType
      ''' <summary>
      ''' Filled only by TryGetAnalysisProfile on option markets, so it stays Nothing for futures
      ''' and for options without a profile.
      ''' </summary>
      Private moProfile As VolatilityProfileBase = Nothing

      Public Sub New(fill As TradeInfo,
                                       account As AccountInfo,
                                       market As MarketInfo,
                                       undmarket As UndMarketInfo,
                                       config As AnalyzerFormConfig)
         MyBase.New()
         ' Every step sits inside one Try, so an exception leaves later fields at their defaults
         ' while the row is still returned and shown; for example a failure in the option model
         ' leaves TheoDisplay and TheoPLDisplay as Nothing.
         Try
            'Populate members
            moSupported = RecordSupported.CreateRecordSupported(market)
            moAccount = account
            moFill = fill
            moMarket = market
            moUndMarket = undmarket
            UpdateID = fill.TradeID
            ' CStr of a Boolean gives "True" or "False", so the GroupID slot holds only two
            ' distinct values, separating supported from unsupported markets.
            GroupID = CStr(moSupported.IsNotSupported)
            ' Combines the trade time with the fill's sequence order; this is the value the SortID
            ' column sorts ascending on.
            SortValue = ReportBase.GetSequencedTradeTime(fill.TradeTime, fill.SequenceOrder)
            SortValue = SortValue

            FillID = fill.TradeID
            AccountNumber = account.AccountNumber
            ExchangeID = market.ExchangeID
            ContractID = market.ContractID
            ExchangeDescription = market.ExchangeDesription
            ContractDescription = market.ContractDescription
            MarketDescription = market.Description
            MarketID = market.MarketID
            BuySell = fill.BuySell
            Volume = fill.Volume
            'T4 OMNET-1793 to set trade date with trade day...
            TradeDay = fill.TradeDate
            TradeTime = fill.TradeTime
            'T4 OMNET-1793 end
            mdblTradeCash = moFill.TradeCash
            ' Cash is turned into a price with the market's ConvDef before formatting, so the text
            ' follows that market's price format.
            TradeDisplay = Price.ToDisplay(market.ConvDef, Price.FromCash(market.ConvDef, moFill.TradeCash))
            CallPut = market.CallPut
            Expiry = market.Expiry
            FutureOption = market.FutureOption
            ' Futures take the theo straight from the applied futures cash; options also need a
            ' volatility profile and a pricing model.
            If market.FutureOption = OptionsMath.FutureOptionType.Futures Then
               ' With no analyzer mode the at-the-money cash is used; otherwise the settle cash,
               ' preliminary when the mode is PrelimSettlement.
               mdblAFC = If(config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Undefined,
                  modOptions.GetAtTheMoneyCash(undmarket.uMarketID),
                  SlideResults.GetSettleCash(undmarket.uMarketID, config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement))
               If mdblAFC.HasValue Then
                  mdblTheoCash = mdblAFC
                  ' Rounded to the global theo precision setting, whereas TradeDisplay uses the
                  ' unrounded ToDisplay.
                  TheoDisplay = Price.ToDisplayRounded(market.ConvDef, Price.FromCash(market.ConvDef, CDec(mdblTheoCash.GetValueOrDefault)),
                                                       SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
               End If
            Else
               ' Without a profile the option gets no theo: mdblTheoCash and TheoDisplay stay
               ' Nothing.
               If ReportBase.TryGetAnalysisProfile(market.Market, config, moProfile) Then
                  mdblAFC = If(config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.Undefined,
                     modOptions.GetAtTheMoneyCash(undmarket.uMarketID),
                     SlideResults.GetSettleCash(undmarket.uMarketID, config.AnalyzerMode = AnalyzerFormConfig.AnalyzerModeType.PrelimSettlement))
                  ' A missing futures cash or an empty underlying also skips the model, with the
                  ' same outcome.
                  If mdblAFC.HasValue AndAlso Not undmarket.IsEmpty Then
                     ' Volatility is read off the profile at this strike and the applied futures
                     ' cash, then adjusted for any what-if setting in config.
                     Dim dblIV As Double = ReportBase.GetVolAdjustedForWhatIf(moProfile.VolCalc.GetVolatility(moMarket.StrikeCash, mdblAFC), config)
                     Dim dblTIY As Double? = ReportBase.GetMarketTIY(market.Market, config, moProfile.Series.Config.DTECalcType)
                     ' The model's Value output takes call/put, futures cash, strike, volatility
                     ' and time in years; the last argument is the underlying's minimum price
                     ' increment expressed in cash.
                     mdblTheoCash =
                        moProfile.Series.Model.GetValue(OptionsMath.Util.ModelOutputType.Value, market.CallPut,
                                mdblAFC, market.StrikeCash,
                                dblIV, dblTIY, Price.ToCash(undmarket.uConvDef, undmarket.uConvDef.MinPriceIncrement))
                     TheoDisplay = Price.ToDisplayRounded(market.ConvDef, Price.FromCash(market.ConvDef, CDec(mdblTheoCash.GetValueOrDefault)),
                                                          SharedSettingsHost.Instance.OptionsGlobalSettings.PrecisionTheo)
                  End If
               End If
            End If
            ' Runs for every row, including those without a theo, where mdblTheoCash is passed as
            ' Nothing.
            TheoPLDisplay = ReportBase.GetTheoPLDisplay(mdblTheoCash, moFill.TradeCash, Volume, BuySell, moMarket.CurrencyRate)
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      ''' <summary>
      ''' Builds the text for the Detail column; if formatting throws, the empty string is returned.
      ''' </summary>
      Public Overrides Function ToString() As String
         Dim str As String = ""
         Try
            ' For option rows this reads moProfile.Series. A row built without a profile shows
            ' N/A for the series.
            If moMarket.FutureOption = OptionsMath.FutureOptionType.Options Then
               ' AppliedFuturesDisplay is always the literal N/A, and a missing mdblAFC prints as
               ' 0 rather than blank.
               str = String.Format("TradeCash:{0}  Volume:{1}  AppliedFuturesCash:{2}" +
                              "  AppliedFuturesDisplay:{3}  TheoCash:{4}" +
                              "  TheoDisplay:{5}  TheoPLDisplay:{6}" +
                              "  Series:{7}" +
                              "  ExpiryDate:{8}  Market:{9}" +
                              "  UndMarket:{10}  ConvDef:{11}  UndConvDef:{12}" +
                              "  CurrencyRate:{13}" +
                              "  FillID:{14}",
                              mdblTradeCash, Volume, mdblAFC.GetValueOrDefault, "N/A",
                              mdblTheoCash, TheoDisplay, TheoPLDisplay,
                              If(moProfile Is Nothing, "N/A", moProfile.Series.Config.Name),
                              GetExpiryDateDisplay(moMarket.Expiry), moMarket.Description,
                              moUndMarket.uDescription, moMarket.ConvDef, moUndMarket.uConvDef,
                              moMarket.CurrencyRate, FillID)
            Else
               ' Futures rows leave out the series and underlying fields, so the placeholders stop
               ' at 11.
               str = String.Format("TradeCash:{0}  Volume:{1}  AppliedFuturesCash:{2}" +
                              "  AppliedFuturesDisplay:{3}  TheoCash:{4}" +
                              "  TheoDisplay:{5}  TheoPLDisplay:{6}" +
                              "  ExpiryDate:{7}  Market:{8}" +
                              "  ConvDef:{9}" +
                              "  CurrencyRate:{10}" +
                              "  FillID:{11}",
                              mdblTradeCash, Volume, mdblAFC.GetValueOrDefault, "N/A",
                              mdblTheoCash, TheoDisplay, TheoPLDisplay,
                              GetExpiryDateDisplay(moMarket.Expiry), moMarket.Description,
                              moMarket.ConvDef, moMarket.CurrencyRate,
                              FillID)
            End If
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return str
      End Function
   End Class

#End Region

#Region "Class"

   ''' <summary>
   ''' Supplies the columns, rows, hit-test values and row colours that the ReportBase grid asks for
   ''' through its overrides.
   ''' </summary>
   Friend Class TradeReport
      Inherits ReportBase


      ''' <summary>
      ''' Slot in each row array that holds the ReportRow object itself; OnGridCustomRowStyle reads
      ''' the same slot with a literal 0.
      ''' </summary>
      Private Const cReportRow As Integer = 0


      Sub New()
         MyBase.New()
      End Sub

      ''' <summary>
      ''' Appends one 16-slot array per row: the ReportRow at 0, then values at 1 to 15 matching the
      ''' column numbers in OnInitGrid. Returns False and adds nothing if building the array throws.
      ''' </summary>
      Private Function TryAddRowData(reportrow As ReportRow,
                                     includedetail As Boolean,
                                     ByRef rowdatalist As List(Of Object())) As Boolean
         Dim bOk As Boolean = False
         Try
            With reportrow
               ' The last slot feeds the Detail column and gets the full ToString text only when
               ' includedetail is set.
               rowdatalist.Add(New Object() {reportrow, .UpdateID, .GroupID,
                                             .SortValue, .TradeTime, .AccountNumber,
                                             .ExchangeDescription, .ContractDescription, .MarketDescription, .BuySell,
                                             .Volume, .TradeDisplay, .TheoDisplay, .TheoPLDisplay, .TradeDay,
                                             If(includedetail, .ToString(), "")})
            End With
            bOk = True
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return bOk
      End Function

      Public Overrides Sub OnInitGrid()
         Dim colcollection As New List(Of GridColumn)
         ' Each column's third argument is the slot it reads in the arrays from TryAddRowData;
         ' UpdateID, GroupID and SortID are given zero width.
         colcollection.Add(New GridColumn("UpdateID", "UpdateID", 1, FormatType.Text, "", False, 0))
         'T4 OMNET-1573
         Dim groupid As GridColumn
         groupid = New GridColumn("GroupID", "GroupID", 2, FormatType.Text, " ", False, 0)
         colcollection.Add(groupid)
         'T4 OMNET-1573
         'T4 Omnet-638 Sort values setting
         Dim coSortID As GridColumn
         coSortID = New GridColumn("SortID", "SortID", 3, FormatType.Text, " ", False, 0)
         colcollection.Add(coSortID)
         'T4 Omnet-638 end
         colcollection.Add(New GridColumn("Date", ResourceManager.GetResourceString(Me.GetType(), "Date"), 4, FormatType.DateTime, "{0:dd MMM yyyy}", True, 80))
         colcollection.Add(New GridColumn("Time", ResourceManager.GetResourceString(Me.GetType(), "Time"), 4, FormatType.DateTime, "{0:h:mm:ss.fff tt}", True, 100))
         colcollection.Add(New GridColumn("AccountNumber", ResourceManager.GetResourceString(Me.GetType(), "Account"), 5, FormatType.Text, "", True, 80))
         colcollection.Add(New GridColumn("Exchange", ResourceManager.GetResourceString(Me.GetType(), "Exchange"), 6, FormatType.Text, "", False, 120))
         colcollection.Add(New GridColumn("Contract", ResourceManager.GetResourceString(Me.GetType(), "Contract"), 7, FormatType.Text, "", False, 120))
         colcollection.Add(New GridColumn("Market", ResourceManager.GetResourceString(Me.GetType(), "Market"), 8, FormatType.Text, "", True, 180))
         colcollection.Add(New GridColumn("BuySell", ResourceManager.GetResourceString(Me.GetType(), "Buy/Sell"), 9, FormatType.Text, "", True, 50))
         colcollection.Add(New GridColumn("Volume", ResourceManager.GetResourceString(Me.GetType(), "Volume"), 10, FormatType.Text, "", True, 50))
         colcollection.Add(New GridColumn("TradeDisplay", ResourceManager.GetResourceString(Me.GetType(), "Trade Price"), 11, FormatType.Text, "", True, 75))
         colcollection.Add(New GridColumn("TheoDisplay", ResourceManager.GetResourceString(Me.GetType(), "Theoretical"), 12, FormatType.Text, "", True, 75))
         'T4Omn-1741
         Dim colPLDisp As GridColumn
         colPLDisp = New GridColumn("PLDisplay", ResourceManager.GetResourceString(Me.GetType(), "P&L"), 13, FormatType.Text, "{0:$#,###,###,##0.00}", True, 65)
         colPLDisp.Style.TextAlignment = T4Grid.TextAlignment.BottomCenter
         colcollection.Add(colPLDisp)

         'T4Omn-1739
         colcollection.Add(New GridColumn("Trade Day", ResourceManager.GetResourceString(Me.GetType(), "Trade Date"), 14, FormatType.DateTime, "{0:dd MMM yyyy}", True, 80))
         Dim col As GridColumn
         ' Detail reads slot 15 and gets a width and max width of 3000 so the long ToString text
         ' fits on one line, on a yellow background.
         col = New GridColumn("Detail", ResourceManager.GetResourceString(Me.GetType(), "Detail"), 15, FormatType.Text, "", True, 3000)
         colcollection.Add(col)
         col.MaxWidth = 3000
         col.Style.BackColor = System.Drawing.Color.Yellow

         Grid.AddColumns(colcollection.ToArray)
         Grid.GroupMode = GroupMode.SingleColumn
         ' Sorting ascending on SortID orders fills by their sequenced trade time.
         Grid.SortColumn(coSortID, SortDirection.Ascending, True) 'T4 Omnet-638
         ' Find looks rows up by slot 1, the UpdateID, which holds the fill's trade ID.
         Grid.SetFindDataIndex(1)
      End Sub

      Public Overrides Sub OnGetRowData(ByRef reportrowdata As List(Of Object()),
                                        ByRef reportrowdataex As IEnumerable(Of ExclusionRow))
         Try
            Dim perftimer As New DALLEDEX.PerformanceTimer(True)
            Dim details As New List(Of String)

            If Grid IsNot Nothing AndAlso Not IsDisposed Then
               Dim bOk As Boolean = True
               Dim invtype As InventoryType = Nothing

               ' Settlement mode always uses TradeEntered inventory whatever TradeDataType says;
               ' other modes map TradeDataType, with Undefined meaning every inventory.
               Select Case Config.AnalyzerMode
                  Case AnalyzerFormConfig.AnalyzerModeType.Settlement
                     invtype = InventoryType.TradeEntered
                  Case Else
                     If Config.TradeDataType = AnalyzerFormConfig.TypeOfTradeData.CurrentTradeDate Then
                        invtype = InventoryType.CurrentTradeDate
                     ElseIf Config.TradeDataType = AnalyzerFormConfig.TypeOfTradeData.PreviousTradeDate Then
                        invtype = InventoryType.PreviousTradeDate
                     ElseIf Config.TradeDataType = AnalyzerFormConfig.TypeOfTradeData.Undefined Then
                        invtype = InventoryType.All
                     End If

               End Select

               ' If no case matched, invtype keeps its default and no rows are produced on this
               ' pass.
               If invtype <> Nothing Then
                  ' The query is deferred, so the ReportRow constructors and their theo
                  ' calculations run inside the For Each below, and the A timing covers only
                  ' building the query. Being inner joins, they drop any trade whose market,
                  ' underlying or account is not found.
                  Dim rowdata As IEnumerable(Of ReportRow) = (From f In D.Trades
                                 Join m In D.Markets On f.MarketID Equals m.MarketID
                                 Join u In D.UndMarkets On m.UndMarketID Equals u.uMarketID
                                 Join a In D.Accounts On f.AccountID Equals a.AccountID
                                 Where invtype = InventoryType.All OrElse f.Inventory = invtype
                                 Select New ReportRow(f, a, m, u, Config))
                  details.Add(String.Format("A: {0:#,###,##0.0}ms", perftimer.StopMilliseconds))

                  Dim row As ReportRow = Nothing
                  For Each row In rowdata
                     With row
                        ' bOk is still True here, so every row gets its Detail text.
                        TryAddRowData(row, bOk, reportrowdata)
                     End With
                  Next
                  details.Add(String.Format("B: {0:#,###,##0.0}ms", perftimer.StopMilliseconds))
               End If
            End If

            ' Timing is logged in tiers: over 1000 ms as error, over 100 ms as warning, over 10 ms
            ' under the T4Screen category, and not at all at 10 ms or less; for example 250 ms
            ' logs a warning.
            Dim dblMS As Decimal = perftimer.StopMilliseconds
            If dblMS > 1000 Then
               Trace.WriteLine(String.Format("TradeReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", dblMS, String.Join(", ", details), D.Stats), TraceLevel.Error.ToString)
            ElseIf dblMS > 100 Then
               Trace.WriteLine(String.Format("TradeReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", dblMS, String.Join(", ", details), D.Stats), TraceLevel.Warning.ToString)
            ElseIf dblMS > 10 Then
               Trace.WriteLine(String.Format("TradeReport::OnGetRowData duration: {0:#,###,##0.0}ms, Details: {1}, Stats: {2}", dblMS, String.Join(", ", details), D.Stats), "T4Screen")
            End If
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

      Public Overrides Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
         ' Always True, since ReportRow needs the underlying market's cash and conversion to
         ' compute its theo.
         required = True
      End Sub

      ''' <summary>
      ''' Answers named lookups from a row's ReportRow; value is changed only when True is returned.
      ''' </summary>
      Public Overrides Function TryGetHitTestValue(Of T)(row As GridRow,
                                                         col As GridColumn,
                                                         name As String,
                                                         ByRef value As T) As Boolean
         Dim bOK As Boolean = False
         Try
            If row IsNot Nothing Then
               Dim rowdata As ReportRow = TryCast(row.RowData(cReportRow), ReportRow)
               If rowdata IsNot Nothing Then
                  Dim oV As Object = value

                  ' The branch is picked by the runtime type of value, so for strings the caller
                  ' must pass a non-Nothing starting value: TypeOf Nothing Is String is False and
                  ' no name would match.
                  Select Case True
                     Case TypeOf value Is String
                        Select Case name
                           Case "FillID"
                              oV = rowdata.FillID
                              bOK = True
                           Case "ExchangeID_ContractWindow"
                              oV = rowdata.ExchangeID
                              bOK = True
                           Case "ContractID_ContractWindow"
                              oV = rowdata.ContractID
                              bOK = True
                           Case "MarketID_ContractWindow"
                              oV = rowdata.MarketID
                              bOK = True
                           Case "MarketDescription_ContractWindow"
                              oV = rowdata.MarketDescription
                              bOK = True
                           Case "ExchangeID_ModelBuilder", "ExchangeID_Solver"
                              ' Comparing CallPut with Nothing checks it against the enum's zero
                              ' value, so these names answer only for rows with a non-zero
                              ' CallPut.
                              If rowdata.CallPut <> Nothing Then
                                 oV = rowdata.ExchangeID
                                 bOK = True
                              End If
                           Case "ContractID_ModelBuilder", "ContractID_Solver"
                              If rowdata.CallPut <> Nothing Then
                                 oV = rowdata.ContractID
                                 bOK = True
                              End If
                           Case "MarketID_ModelBuilder", "MarketID_Solver"
                              If rowdata.CallPut <> Nothing Then
                                 oV = rowdata.MarketID
                                 bOK = True
                              End If
                        End Select
                     Case TypeOf value Is Integer
                        Select Case name
                           Case "Expiry_ModelBuilder"
                              ' Expiry is handed to the model builder only for option markets.
                              If rowdata.FutureOption = OptionsMath.FutureOptionType.Options Then
                                 oV = rowdata.Expiry
                                 bOK = True
                              End If
                        End Select
                  End Select

                  If bOK Then
                     ' oV holds a String or a boxed Integer matching the branch taken for T, so
                     ' the conversion back to T lines up.
                     value = CType(oV, T)
                  End If
               End If
            End If
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
         Return bOK
      End Function

      Public Overrides Sub OnGridCustomRowStyle(sender As Object, e As DALLEDEX.T4Grid.CustomRowStyleEventArgs)
         Try
            ' Buys and sells take the theme's order font colours; any other BuySell value keeps
            ' the default style.
            Dim rowdata As ReportRow = TryCast(e.Row.RowData(0), ReportRow)
            If rowdata IsNot Nothing Then
               If rowdata.BuySell = BuySell.Buy Then
                  e.Style.ForeColor = Theme.Instance.Styles.BuyOrderDisplay.FontColor
               ElseIf rowdata.BuySell = BuySell.Sell Then
                  e.Style.ForeColor = Theme.Instance.Styles.SellOrderDisplay.FontColor
               End If
            End If
         Catch ex As Exception
            TraceException(TraceLevel.Error, ex, "", "")
         End Try
      End Sub

   End Class

#End Region

End Namespace
