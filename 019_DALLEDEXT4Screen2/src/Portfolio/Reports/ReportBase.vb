Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Screen2.Portfolio.Config

Namespace Portfolio.Reports

    ''' <summary>
    ''' Base of the analyzer reports. Init binds a report to the report grid and the exclusions grid;
    ''' Run loads the positions (ReportData), lets the report lay out its columns (OnInitGrid) and
    ''' build its rows (OnGetRowData), then fills both grids. The grid events are routed to the
    ''' OnGrid* overridables until Dispose.
    ''' </summary>
    Friend MustInherit Class ReportBase
        Implements IDisposable

        ''' <summary>Which side of the PE shock matrix volatility a label or value is for.</summary>
        Public Enum VolShockUpDown
            VolUp = 0
            VolDown = 1
        End Enum

        ''' <summary>
        ''' Where the PE shock impact settings come from, numbered as AnalyzerFormConfig.ShockImpactType:
        ''' the account's risk settings (UnderlyingAccountant) or each underlying's own (UnderlyingBucket).
        ''' </summary>
        Public Enum PositionEquityShockImpactOverrideType
            UnderlyingAccountant = 0
            UnderlyingBucket = 1
        End Enum

        Private moGrid As T4Grid.T4Grid
        Private moGridExclusions As T4Grid.T4Grid
        Private moConfig As AnalyzerFormConfig
        Private moAccount As Account
        Private moData As ReportData = ReportData.Empty
        Private mblnLiveUpdates As Boolean
        Private mblnIsDisposed As Boolean

        Protected Sub New()
        End Sub

#Region " Properties "
        Protected ReadOnly Property Grid As T4Grid.T4Grid
            Get
                Return moGrid
            End Get
        End Property

        Protected ReadOnly Property GridExclusions As T4Grid.T4Grid
            Get
                Return moGridExclusions
            End Get
        End Property

        Public ReadOnly Property Config As AnalyzerFormConfig
            Get
                Return moConfig
            End Get
        End Property

        ''' <summary>The account analysed; Nothing for reports over every account.</summary>
        Public ReadOnly Property Account As Account
            Get
                Return moAccount
            End Get
        End Property

        ''' <summary>The positions, markets, underlyings, accounts and trades of the last Run.</summary>
        Protected ReadOnly Property D As ReportData
            Get
                Return moData
            End Get
        End Property

        Public ReadOnly Property LiveUpdates As Boolean
            Get
                Return mblnLiveUpdates
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mblnIsDisposed
            End Get
        End Property

        ''' <summary>True when the report shows one account (the one in the account combo).</summary>
        Public Overridable ReadOnly Property AccountSpecific As Boolean
            Get
                Return True
            End Get
        End Property
#End Region

#Region " Init, Run, Dispose "
        Public Sub Init(ByVal grid As T4Grid.T4Grid, ByVal gridexclusions As T4Grid.T4Grid, ByVal config As AnalyzerFormConfig, ByVal account As Account, ByVal liveupdates As Boolean)
            moGrid = grid
            moGridExclusions = gridexclusions
            moConfig = config
            moAccount = account
            mblnLiveUpdates = liveupdates
            If moGrid IsNot Nothing Then
                AddHandler moGrid.CustomFormatCellDisplayText, AddressOf Grid_CustomFormatCellDisplayText
                AddHandler moGrid.CustomCellStyle, AddressOf Grid_CustomCellStyle
                AddHandler moGrid.CustomRowStyle, AddressOf Grid_CustomRowStyle
                AddHandler moGrid.CustomDrawGroupRow, AddressOf Grid_CustomDrawGroupRow
            End If
        End Sub

        ''' <summary>
        ''' Builds the report afresh: both grids are cleared, the data reloaded and the rows added.
        ''' </summary>
        Public Sub Run()
            If mblnIsDisposed OrElse moGrid Is Nothing OrElse moConfig Is Nothing Then Return
            Try
                moData = ReportData.Load(If(AccountSpecific, moAccount, Nothing), moConfig)

                moGrid.BeginUpdate()
                Try
                    moGrid.ClearRows()
                    moGrid.ClearColumns()
                Finally
                    moGrid.EndUpdate()
                End Try
                OnInitGrid()

                Dim rows As New List(Of Object())
                Dim rowsex As IEnumerable(Of ExclusionRow) = Enumerable.Empty(Of ExclusionRow)()
                OnGetRowData(rows, rowsex)

                moGrid.BeginUpdate()
                Try
                    For Each row As Object() In rows
                        moGrid.AddRow(row)
                    Next
                Finally
                    moGrid.EndUpdate()
                End Try

                LoadExclusions(rowsex)
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' One exclusions row per unsupported market or account, grouped by kind and by underlying:
        ''' 0 the ExclusionRow, 1 group header, 2 sub-group header, 3 detail, 4 sort value.
        ''' </summary>
        Private Sub LoadExclusions(ByVal rowsex As IEnumerable(Of ExclusionRow))
            If moGridExclusions Is Nothing Then Return
            moGridExclusions.BeginUpdate()
            Try
                moGridExclusions.ClearRows()
                If moGridExclusions.Columns.Count = 0 Then
                    Dim group1 As New GridColumn("Group", ResourceManager.GetResourceString(Me.GetType(), "Excluded"), 1, FormatType.Text, "", False, 80)
                    Dim group2 As New GridColumn("Group2", ResourceManager.GetResourceString(Me.GetType(), "Item"), 2, FormatType.Text, "", False, 80)
                    Dim sortid As New GridColumn("SortID", "SortID", 4, FormatType.Text, "", False, 0)
                    moGridExclusions.AddColumns(New GridColumn() {group1, group2,
                        New GridColumn("Details", ResourceManager.GetResourceString(Me.GetType(), "Details"), 3, FormatType.Text, "", True, 600), sortid})
                    group1.IsGrouped = True
                    group2.IsGrouped = True
                    moGridExclusions.GroupMode = GroupMode.OnTopBold
                    moGridExclusions.SortColumn(sortid, SortDirection.Ascending, False)
                End If
                If rowsex IsNot Nothing Then
                    For Each ex As ExclusionRow In rowsex
                        moGridExclusions.AddRow(New Object() {ex, ex.GroupHeader1, ex.GroupHeader2, ex.Supported.Detail, ex.SortValue})
                    Next
                End If
            Finally
                moGridExclusions.EndUpdate()
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If mblnIsDisposed Then Return
            mblnIsDisposed = True
            If moGrid IsNot Nothing Then
                RemoveHandler moGrid.CustomFormatCellDisplayText, AddressOf Grid_CustomFormatCellDisplayText
                RemoveHandler moGrid.CustomCellStyle, AddressOf Grid_CustomCellStyle
                RemoveHandler moGrid.CustomRowStyle, AddressOf Grid_CustomRowStyle
                RemoveHandler moGrid.CustomDrawGroupRow, AddressOf Grid_CustomDrawGroupRow
            End If
            moGrid = Nothing
            moGridExclusions = Nothing
        End Sub
#End Region

#Region " Overridables "
        Public MustOverride Sub OnInitGrid()

        Public MustOverride Sub OnGetRowData(ByRef reportrowdata As List(Of Object()), ByRef reportrowdataex As IEnumerable(Of ExclusionRow))

        Public Overridable Sub OnGridCustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs)
        End Sub

        Public Overridable Sub OnGridCustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs)
        End Sub

        Public Overridable Sub OnGridCustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs)
        End Sub

        Public Overridable Sub OnGridCustomDrawGroupRow(ByVal sender As Object, ByVal e As CustomDrawGroupRowEventArgs)
        End Sub

        ''' <summary>Set True when the report prices from underlying market data.</summary>
        Public Overridable Sub OnCheckUnderlyingSubscriptionsRequired(ByRef required As Boolean)
            required = False
        End Sub

        ''' <summary>A named value of the report row under the mouse; False when the report has none.</summary>
        Public Overridable Function TryGetHitTestValue(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' A named value of an exclusions-grid row: the excluded market's exchange, contract and
        ''' expiry, for the model builder and contract window menus.
        ''' </summary>
        Public Function TryGetHitTestValueEx(Of T)(ByVal row As GridRow, ByVal col As GridColumn, ByVal name As String, ByRef value As T) As Boolean
            Dim found As Boolean = False
            Try
                If row IsNot Nothing Then
                    Dim mex As MarketExclusionRow = TryCast(row.RowData(0), MarketExclusionRow)
                    If mex IsNot Nothing Then
                        Dim result As Object = Nothing
                        Select Case name
                            Case "ExchangeID_ModelBuilder", "ExchangeID_ContractWindow" : result = mex.ExchangeID
                            Case "ContractID_ModelBuilder", "ContractID_ContractWindow" : result = mex.ContractID
                            Case "MarketID_ModelBuilder", "MarketID_ContractWindow" : result = ""
                            Case "UndExchangeID_ContractWindow" : result = mex.UndExchangeID
                            Case "UndContractID_ContractWindow" : result = mex.UndContractID
                            Case "UndMarketID_ContractWindow" : result = ""
                            Case "Expiry_ModelBuilder" : result = mex.ExpiryDate
                        End Select
                        If result IsNot Nothing AndAlso TypeOf result Is T Then
                            value = DirectCast(result, T)
                            found = True
                        End If
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return found
        End Function
#End Region

#Region " Grid event routing "
        Private Sub Grid_CustomFormatCellDisplayText(ByVal sender As Object, ByVal e As CustomFormatTextEventArgs)
            If Not mblnIsDisposed Then OnGridCustomFormatCellDisplayText(sender, e)
        End Sub

        Private Sub Grid_CustomCellStyle(ByVal sender As Object, ByVal e As CustomCellStyleEventArgs)
            If Not mblnIsDisposed Then OnGridCustomCellStyle(sender, e)
        End Sub

        Private Sub Grid_CustomRowStyle(ByVal sender As Object, ByVal e As CustomRowStyleEventArgs)
            If Not mblnIsDisposed Then OnGridCustomRowStyle(sender, e)
        End Sub

        Private Sub Grid_CustomDrawGroupRow(ByVal sender As Object, ByVal e As CustomDrawGroupRowEventArgs)
            If Not mblnIsDisposed Then OnGridCustomDrawGroupRow(sender, e)
        End Sub
#End Region

#Region " Shared helpers "
        ''' <summary>
        ''' The market of a contract with this expiry (0: any), call/put side (All: any) and strike
        ''' display ("": any); the first match, or Nothing.
        ''' </summary>
        Public Shared Function GetMarket(ByVal exchangeid As String, ByVal contractid As String, ByVal expiry As Integer, ByVal callput As OptionsMath.CallPutType, ByVal strikedisplay As String) As Market
            Try
                Dim contract As Contract = GlobalCore.Host.MarketData.GetContract(exchangeid, contractid)
                If contract Is Nothing Then Return Nothing
                For Each m As Market In contract.Markets
                    If expiry <> 0 AndAlso m.ExpiryDate <> expiry Then Continue For
                    If callput <> OptionsMath.CallPutType.All AndAlso OptionsMath.Util.Modeling.GetCallPut(m.ContractType) <> callput Then Continue For
                    If Not String.IsNullOrEmpty(strikedisplay) AndAlso Price.ToStrikeDisplay(m.GetUnderlyingOrSelf(), m.StrikePrice) <> strikedisplay Then Continue For
                    Return m
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return Nothing
        End Function

        ''' <summary>Fills with the same time keep their sequence order: one tick per sequence number.</summary>
        Public Shared Function GetSequencedTradeTime(ByVal tradetime As DateTime, ByVal sequenceorder As Integer) As DateTime
            Return tradetime.AddTicks(sequenceorder)
        End Function

        ''' <summary>The analysis series profile of the market's expiry, when it has one that is not empty.</summary>
        Public Shared Function TryGetAnalysisProfile(ByVal market As Market, ByVal config As AnalyzerFormConfig, ByRef profile As VolatilityProfileBase) As Boolean
            Try
                If market Is Nothing OrElse market.Contract Is Nothing OrElse market.Contract.AnalyzerSeries Is Nothing Then Return False
                Dim p As VolatilityProfileBase = Nothing
                If market.Contract.AnalyzerSeries.TryGetProfile(market.ExpiryDate, p) AndAlso p IsNot Nothing AndAlso Not p.IsEmpty Then
                    profile = p
                    Return True
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return False
        End Function

        ''' <summary>
        ''' The volatility with the what-if adjustment when it applies: vol + adjustment, or
        ''' vol + vol * adjustment when the adjustment is a percentage. 0.20 with 0.05 gives 0.25 or 0.21.
        ''' </summary>
        Public Shared Function GetVolAdjustedForWhatIf(ByVal volatility As Double?, ByVal config As AnalyzerFormConfig) As Double
            Dim vol As Double = volatility.GetValueOrDefault()
            If config IsNot Nothing AndAlso config.ApplyWhatIf AndAlso config.WhatIfVolatility <> 0 Then
                If config.WhatIfVolatilityIsPercentage Then
                    vol += vol * config.WhatIfVolatility
                Else
                    vol += config.WhatIfVolatility
                End If
            End If
            Return Math.Max(vol, OptionsMath.Util.Modeling.VOLATILITYMIN)
        End Function

        ''' <summary>Days to expiry of the market, less the what-if DTE adjustment when it applies (not below 0).</summary>
        Public Shared Function GetMarketDTE(ByVal market As Market, ByVal config As AnalyzerFormConfig, Optional ByVal dtecalctype As DaysToExpiryCalculationType = DaysToExpiryCalculationType.Default) As Double
            Dim days As Double = 0
            Try
                If market IsNot Nothing Then
                    days = TIY.GetTimeInDays(market, ExpirationDateType.Overnight, 0, dtecalctype, False)
                    If config IsNot Nothing AndAlso config.ApplyWhatIf Then days -= config.WhatIfDTE
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return Math.Max(days, 0)
        End Function

        ''' <summary>Time to expiry in years for the models, after the what-if DTE adjustment.</summary>
        Public Shared Function GetMarketTIY(ByVal market As Market, ByVal config As AnalyzerFormConfig, ByVal dtecalctype As DaysToExpiryCalculationType) As Double
            Return TIY.GetTimeInYears(GetMarketDTE(market, config, dtecalctype), dtecalctype).GetValueOrDefault(OptionsMath.Util.Modeling.TIMEINYEARSMIN)
        End Function

        ''' <summary>
        ''' The fill's theoretical P&amp;L in the account currency: (theo - trade) * signed volume * rate,
        ''' "" without a theo. Buy 2 at 10 with theo 12 gives $4.00.
        ''' </summary>
        Public Shared Function GetTheoPLDisplay(ByVal theocash As Double?, ByVal tradecash As Double, ByVal volume As Integer, ByVal buysell As BuySell, ByVal currencyrate As Double) As String
            If Not theocash.HasValue Then Return ""
            Dim pl As Double = (theocash.Value - tradecash) * volume * CInt(buysell) * currencyrate
            Return String.Format("{0:$#,###,###,##0.00;-$#,###,###,##0.00}", pl)
        End Function

        ''' <summary>
        ''' The PE shock matrix volatility as a label: "Vol +20%" (percentage) or "Vol +0.2" (points),
        ''' "-" for the down side; from the config when manual, else "Und. Basis".
        ''' </summary>
        Public Shared Function GetShockMatrixVolatilityDescription(ByVal config As AnalyzerFormConfig, ByVal updown As VolShockUpDown) As String
            Dim sign As String = If(updown = VolShockUpDown.VolUp, "+", "-")
            If config IsNot Nothing AndAlso config.PEShockMatrixOverrideType = AnalyzerFormConfig.ShockMatrixType.Manual Then
                If config.PEShockMatrixVolatilityIsPercentage Then
                    Return String.Format("Vol {0}{1:0.##}%", sign, config.PEShockMatrixVolatility * 100)
                End If
                Return String.Format("Vol {0}{1:0.####}", sign, config.PEShockMatrixVolatility)
            End If
            Return String.Format("Vol {0} {1}", sign, ResourceManager.GetResourceString(GetType(ReportBase), "Und. Basis"))
        End Function

        ''' <summary>
        ''' The PE shock matrix volatility for a starting volatility: manual settings from the config,
        ''' otherwise the underlying contract's own (ContractUserData).
        ''' </summary>
        Public Shared Function GetShockMatrixVolatility(ByVal config As AnalyzerFormConfig, ByVal undcontract As Contract, ByVal volatility As Double, ByVal updown As VolShockUpDown) As Double
            Dim shock As Double = 0.2
            Dim ispercentage As Boolean = True
            If config IsNot Nothing AndAlso config.PEShockMatrixOverrideType = AnalyzerFormConfig.ShockMatrixType.Manual Then
                shock = config.PEShockMatrixVolatility
                ispercentage = config.PEShockMatrixVolatilityIsPercentage
            ElseIf undcontract IsNot Nothing AndAlso undcontract.UserData IsNot Nothing Then
                shock = undcontract.UserData.PEShockMatrixVolatility
                ispercentage = undcontract.UserData.PEShockMatrixVolatilityIsPercentage
            End If
            Dim change As Double = If(ispercentage, volatility * shock, shock)
            Return Math.Max(If(updown = VolShockUpDown.VolUp, volatility + change, volatility - change), OptionsMath.Util.Modeling.VOLATILITYMIN)
        End Function

        ''' <summary>
        ''' The analysis series of a contract month for headers: "Series (name)" with the applied
        ''' futures text, or "No analysis series".
        ''' </summary>
        Public Shared Function GetAnalyzerSeriesProfileInfo(ByVal contract As Contract, ByVal expiry As Integer, ByVal appliedfuturesdisplay As String) As String
            Try
                Dim profile As VolatilityProfileBase = Nothing
                If contract IsNot Nothing AndAlso contract.AnalyzerSeries IsNot Nothing AndAlso contract.AnalyzerSeries.TryGetProfile(expiry, profile) AndAlso profile IsNot Nothing Then
                    Dim text As String = String.Format("{0} {1}", ResourceManager.GetResourceString(GetType(ReportBase), "Series"), profile.Series.Config.Name)
                    If Not String.IsNullOrEmpty(appliedfuturesdisplay) Then text = String.Format("{0} @ {1}", text, appliedfuturesdisplay)
                    Return text
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex, "", "")
            End Try
            Return ResourceManager.GetResourceString(GetType(ReportBase), "No analysis series")
        End Function
#End Region

    End Class

End Namespace
