' Models one trading strategy made of option and future legs, and turns the legs' per-leg results
' into strategy-level theo, greeks and description text. Callers fill it with AddLegs and then
' call Init with a calculation timer. Each leg then raises Loaded and CalculationComplete. Once
' every leg has loaded, Leg_Loaded builds the descriptions, chooses the primary and secondary
' templates, finds a matching listed strategy market and subscribes to its depth. After that, each
' leg calculation triggers CalculateStrategyBasedOnBuySell, which raises CalculationUpdate.
' CreateRFQUDS submits either a UDS or an RFQ for the legs, and Dispose detaches every handler the
' item attached to markets, contracts and legs.
Imports System.Collections.Immutable
Imports T4.Api
Imports System.Threading
Imports DALLEDEX.T4Screen2.OptionSheet
Imports System.Linq
Imports DALLEDEX.T4Screen2.OptionStrategies.Templates.MPKU

Namespace OptionStrategies
    ''' <summary>
    ''' Dispose must be called when the item is dropped. Contracts, markets and legs hold delegates
    ''' to this item's handlers, so they keep it reachable and keep calling it until Dispose removes
    ''' those handlers through Clear.
    ''' </summary>
    Friend Class StrategyItem
        Implements IDisposable

#Region "Class"
        ''' <summary>
        ''' Pairs a market with its formatted price so the underlying-price text can be ordered by
        ''' that market's expiry date before the entries are joined.
        ''' </summary>
        Private Class MarketPriceDisplay
            Public Market As DALLEDEX.APIPlus.Market
            Public Display As String

            Public Sub New(ByVal market As DALLEDEX.APIPlus.Market, ByVal display As String)
                Me.Market = market
                Me.Display = display
            End Sub
        End Class

#End Region

        '''<summary>
        '''   Disqualifying Reason.
        '''</summary>
        Private menDisqualifyingReason As modOptions.DisqualifyingReason = modOptions.DisqualifyingReason.None

        '''<summary>
        '''   Strategy Theo
        '''</summary>
        Private mpriceTheo? As Price

        '''<summary>
        '''   Strategy Delta
        '''</summary>
        Private mdblDelta?, mdblWeightedDelta? As Double

        ''' <summary>
        ''' Strategy Vega
        ''' </summary>
        Private mpriceVega?, mpriceWeightedVega? As Price

        '''<summary>
        ''' Strategy Vega$
        '''</summary>
        Private mdblVegaDollars? As Double

        '''<summary>
        ''' OEV
        '''</summary>
        Private mdblOEV? As Double

        '''<summary>
        ''' Strategy Gamma
        '''</summary>
        Private mdblGamma?, mdblWeightedGamma? As Double

        '''<summary>
        ''' OEG
        '''</summary>
        Private mdblOEG? As Double

        '''<summary>
        ''' Strategy Theta
        '''</summary>
        Private mpriceTheta? As Price

        '''<summary>
        ''' OET
        '''</summary>
        Private mdblOET? As Double

        '''<summary>
        '''   Strategy Description Full
        '''</summary>
        Private mstrDescriptionFull As String

        '''<summary>
        '''   Strategy Description Exchange
        '''</summary>
        Private mstrDescriptionExchange As String

        '''<summary>
        '''   Strategy Description Contract
        '''</summary>
        Private mstrDescriptionContract As String

        '''<summary>
        '''   Strategy Description Month
        '''</summary>
        Private mstrDescriptionMonth As String

        '''<summary>
        '''   Strategy Description Ratio
        '''</summary>
        Private mstrDescriptionRatio As String

        '''<summary>
        '''   Strategy Description Strike
        '''</summary>
        Private mstrDescriptionStrike As String

        '''<summary>
        '''   Strategy Date Time Created - Display
        '''</summary>
        Private mstrDateTimeCreatedDisplay As String

        '''<summary>
        '''   Strategy Date Time Created
        '''</summary>
        Private mdtDateTimeCreated As DateTime

        '''<summary>
        '''   Strategy Time Created
        '''</summary>
        Private mstrTimeCreated As String

        '''<summary>
        '''   Strategy DR / CR
        '''</summary>
        Private mstrDrCr As String

        '''<summary>
        '''   Strategy Buy Sell Bias
        '''</summary>
        Private mstrBuySellBias As String

        '''<summary>
        '''   Underlying Prices Display
        '''</summary>
        Private mstrUnderlyingPricesDisplay As String

        '''<summary>
        '''   Description Crux Vol
        '''</summary>
        Private mstrDescriptionCruxVol As String

        '''<summary>
        '''   Strategy ID
        '''</summary>
        Private mstrStrategyID As String

        '''<summary>
        '''   Legs
        '''</summary>
        Private moLegs As New List(Of StrategyLegBase)
        ''' <summary>
        ''' Holds the same leg objects as moLegs, typed as IStrategyLeg, for the template calls.
        ''' AddLegs rebuilds it from moLegs and Clear empties it, so the two lists stay in step.
        ''' </summary>
        Private moILegs As New List(Of IStrategyLeg)

        '''<summary>
        '''   Is Disposed
        '''</summary>
        Private mbIsDisposed As Boolean = False

        '''<summary>
        '''   CME Template
        '''</summary>
        '''<remarks>
        '''   This template here is basically set here. 
        '''   Only a couple of strategies will have individual templates
        '''</remarks>
        Private moPrimaryTemplate As Templates.StrategyTemplateBase

        '''<summary>
        '''   Template
        '''</summary>
        Private moSecondaryTemplate As Templates.StrategyTemplateBase

#Region "VSpread"

        ''' <summary>
        ''' Is Loaded
        ''' </summary>
        ''' <remarks></remarks>
        Private mbIsLoaded As Boolean = False


#End Region

        '''<summary>
        '''   List of Unique Options Contracts
        '''</summary>
        Private moUniqueOptionsContracts As New Dictionary(Of String, DALLEDEX.APIPlus.Contract)

        '''<summary>
        '''   Calculation Timer
        '''</summary>
        Private moCalculationTimer As CalculationTimer

        '''<summary>
        '''   StrategyMarket
        '''</summary>
        Private moStrategyMarket As DALLEDEX.APIPlus.Market

        '''<summary>
        ''' Option Only Strategy Item
        ''' </summary>
        ''' <remarks></remarks>
        Private moOptionOnlyStrategyItem As StrategyItem

        ''' <summary>
        ''' Prevent Initial Strategy Market Subscription
        ''' </summary>
        ''' <remarks></remarks>
        Private mbPreventInitialStrategyMarketSubscription As Boolean

        ''' <summary>
        ''' Is Buy Side biased
        ''' </summary>
        ''' <remarks></remarks>
        Private mbIsBuySideBias As Boolean?

#Region "Properities and Events"

        ''' <summary>
        ''' Raised at the end of every CalculateStrategyBasedOnBuySell run that does not throw, even
        ''' when some legs have no results yet. The event args carry the disqualifying reason, and
        ''' listeners should read the values only when that reason is None.
        ''' </summary>
        Public Event CalculationUpdate(sender As Object, e As OptionStrategies.StrategyCalculationEventArgs)

        ''' <summary>
        ''' Loaded Event
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Public Shadows Event Loaded(ByVal sender As Object, ByVal e As System.EventArgs)

        ''' <summary>
        ''' New Market Details Handler
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Public Event NewMarketDetails(ByVal sender As Object, ByVal e As System.EventArgs)

        '''<summary>
        ''' Market Depth Update of the strategy
        '''</summary>
        Public Event StrategyMarketDepthUpdate(ByVal sender As Object, ByVal poDepth As APIPlus.MarketDepth)

        ''' <summary>
        '''   Strategy Name
        ''' </summary>
        Public ReadOnly Property FullName As String
            Get
                ' Builds "generic (custom)". The generic part is the CME template's display name
                ' unless that template is missing or custom, in which case the "Generic" resource
                ' text is kept. The custom part always ends up as Name, because the "Custom"
                ' lookup is overwritten.
                Dim strValue As String = ""
                Try
                    Dim strCustom As String = ResourceManager.GetResourceString(Me.GetType, "Custom")
                    Dim strGeneric As String = ResourceManager.GetResourceString(Me.GetType, "Generic")
                    If Not Me.CMETemplate Is Nothing AndAlso Not (TypeOf Me.CMETemplate Is DALLEDEX.T4Screen2.OptionStrategies.Templates.CustomTemplate) Then
                        strGeneric = Me.CMETemplate.GetDisplayName(moILegs)
                    End If
                    strCustom = Me.Name
                    ' A single-leg strategy shows Name in both places. For one leg whose Name is
                    ' "X", the result is "X (X)".
                    strGeneric = If(moLegs.Count = 1, strCustom, strGeneric)

                    strValue = String.Format("{0} ({1})", strGeneric, strCustom)
                Catch ex As Exception
                    ' strValue is assigned only after both parts are built, so any failure returns
                    ' an empty string.
                    ModTrace.TraceException(TraceLevel.Error, ex)
                End Try
                Return strValue
            End Get
        End Property

        ''' <summary>
        '''   Strategy Name
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                ' Uses the secondary template's display name as a resource key. The result is
                ' empty when no template is set.
                Dim strName As String = ""
                If Not Template Is Nothing Then
                    strName = ResourceManager.GetResourceString(Me.GetType, moSecondaryTemplate.GetDisplayName(moILegs))
                End If
                Return strName
            End Get
        End Property

        '''<summary>
        '''   Disqualifying Reason
        '''</summary>
        Public ReadOnly Property DisqualifyingReason As modOptions.DisqualifyingReason
            Get
                Return menDisqualifyingReason
            End Get
        End Property

        '''<summary>
        '''   Strategy Theo
        '''</summary>
        Public ReadOnly Property Theo As Price?
            Get
                Return mpriceTheo
            End Get
        End Property

        ''' <summary>
        '''   Strategy Is Loaded
        ''' </summary>
        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return mbIsLoaded
            End Get
        End Property

        '''<summary>
        '''   Strategy Delta
        '''</summary>
        Public ReadOnly Property Delta As Double?
            Get
                Return mdblDelta
            End Get
        End Property

        ''' <summary>
        ''' Weighted Delta
        ''' </summary>
        Public ReadOnly Property WeightedDelta As Double?
            Get
                Return mdblWeightedDelta
            End Get
        End Property

        '''<summary>
        '''   Strategy Vega
        '''</summary>
        Public ReadOnly Property Vega As Price?
            Get
                Return mpriceVega
            End Get
        End Property

        '''<summary>
        '''   Strategy Vega$
        '''</summary>
        Public ReadOnly Property VegaDollars As Double?
            Get
                Return mdblVegaDollars
            End Get
        End Property

        '''<summary>
        ''' OEV
        '''</summary>
        Public ReadOnly Property OEV As Double?
            Get
                Return mdblOEV
            End Get
        End Property

        '''<summary>
        '''   Strategy Gamma
        '''</summary>
        Public ReadOnly Property Gamma As Double?
            Get
                Return mdblGamma
            End Get
        End Property

        '''<summary>
        ''' OEG
        '''</summary>
        Public ReadOnly Property OEG As Double?
            Get
                Return mdblOEG
            End Get
        End Property

        '''<summary>
        '''   Strategy Theta
        '''</summary>
        Public ReadOnly Property Theta As Price?
            Get
                Return mpriceTheta
            End Get
        End Property

        '''<summary>
        ''' OET
        '''</summary>
        Public ReadOnly Property OET As Double?
            Get
                Return mdblOET
            End Get
        End Property

        ''' <summary>
        '''   Strategy Description Full
        ''' </summary>
        Public ReadOnly Property DescriptionFull As String
            Get
                Return mstrDescriptionFull
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Exchange
        '''</summary>
        Public ReadOnly Property DescriptionExchange As String
            Get
                Return mstrDescriptionExchange
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Contract
        '''</summary>
        Public ReadOnly Property DescriptionContract As String
            Get
                Return mstrDescriptionContract
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Month
        '''</summary>
        Public ReadOnly Property DescriptionMonth As String
            Get
                Return mstrDescriptionMonth
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Ratio
        '''</summary>
        Public ReadOnly Property DescriptionRatio As String
            Get
                Return mstrDescriptionRatio
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Strike
        '''</summary>
        Public ReadOnly Property DescriptionStrike As String
            Get
                Return mstrDescriptionStrike
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Underlying Prices
        '''</summary>
        Public ReadOnly Property DescriptionUnderlyingPrice As String
            Get
                Return mstrUnderlyingPricesDisplay
            End Get
        End Property

        '''<summary>
        '''   Strategy Description Crux Vol
        '''</summary>
        Public ReadOnly Property DescriptionCruxVol As String
            Get
                Return mstrDescriptionCruxVol
            End Get
        End Property

        '''<summary>
        '''   Strategy Date Time Created
        '''</summary>
        Public Property DateTimeCreatedDisplay As String
            Get
                Return mstrDateTimeCreatedDisplay
            End Get
            Set(value As String)
                mstrDateTimeCreatedDisplay = value
            End Set
        End Property

        '''<summary>
        '''   Strategy Date Time Created
        '''</summary>
        Public Property DateTimeCreated As DateTime
            Get
                Return mdtDateTimeCreated
            End Get
            Set(value As DateTime)
                mdtDateTimeCreated = value
            End Set
        End Property

        '''<summary>
        '''   Strategy DR / CR
        '''</summary>
        Public ReadOnly Property DebitCredit As String
            Get
                Return mstrDrCr
            End Get
        End Property

        '''<summary>
        '''   Strategy Buy Sell Bias
        '''</summary>
        Public ReadOnly Property BuySellBias As String
            Get
                Return mstrBuySellBias
            End Get
        End Property

        '''<summary>
        '''   Strategy ID
        '''</summary>
        Public ReadOnly Property StrategyID As String
            Get
                Return mstrStrategyID
            End Get
        End Property

        '''<summary>
        '''   Legs
        '''</summary>
        Public ReadOnly Property Legs As List(Of StrategyLegBase)
            Get
                Return moLegs
            End Get
        End Property

        '''<summary>
        '''   Is Disposed
        '''</summary>
        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mbIsDisposed
            End Get
        End Property

        '''<summary>
        '''   Template
        '''</summary>
        Public ReadOnly Property Template As DALLEDEX.T4Screen2.OptionStrategies.Templates.StrategyTemplateBase
            Get
                Return moSecondaryTemplate
            End Get
        End Property

        '''<summary>
        '''   CME Template
        ''' </summary>
        '''<remarks>
        '''   This template here is basically set here. 
        '''   Only a couple of strategies will have individual templates
        '''</remarks>
        Public ReadOnly Property CMETemplate As DALLEDEX.T4Screen2.OptionStrategies.Templates.StrategyTemplateBase
            Get
                Return moPrimaryTemplate
            End Get
        End Property

        '''<summary>
        ''' Market Representation
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property Market As APIPlus.Market
            Get
                Return moStrategyMarket
            End Get
        End Property

        ''' <summary>
        ''' Market Get IMarketConversion
        ''' </summary>
        ''' <returns></returns>
        Public ReadOnly Property IMarketConversion As Price.IMarketConversion
            Get
                ' Price conversions need a market. This prefers the listed strategy market, falls
                ' back to the first leg's market, and returns Nothing only when there is neither a
                ' strategy market nor any leg.
                If Me.moStrategyMarket IsNot Nothing Then Return Me.moStrategyMarket
                If moLegs.Count > 0 Then Return Me.moLegs(0).Market
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Market CME Name
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CMEName As String
            Get
                ' Three cases apply. A non-custom CME template gives its localized display name. A
                ' custom template with exactly one leg gives "Outright". Anything else, including
                ' a missing template or a custom template with several legs, gives "Generic". A
                ' failure returns an empty string.
                Dim strCMEName As String = ""

                Try
                    If Not Me.CMETemplate Is Nothing AndAlso Not (TypeOf Me.CMETemplate Is DALLEDEX.T4Screen2.OptionStrategies.Templates.CustomTemplate) Then
                        strCMEName = ResourceManager.GetResourceString(Me.GetType(), CMETemplate.GetDisplayName(moILegs))
                    ElseIf Me.CMETemplate IsNot Nothing AndAlso TypeOf Me.CMETemplate Is DALLEDEX.T4Screen2.OptionStrategies.Templates.CustomTemplate AndAlso moLegs.Count = 1 Then
                        strCMEName = ResourceManager.GetResourceString(Me.GetType(), "Outright")
                    Else
                        strCMEName = ResourceManager.GetResourceString(Me.GetType(), "Generic")
                    End If
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try

                Return strCMEName
            End Get
        End Property

        ''' <summary>
        ''' Is Custom Strategy
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsCustomStrategy As Boolean
            Get
                ' True only when the primary template exists and is a CustomTemplate. The
                ' secondary template plays no part in this test.
                Return (Me.moPrimaryTemplate IsNot Nothing) AndAlso (TypeOf Me.moPrimaryTemplate Is DALLEDEX.T4Screen2.OptionStrategies.Templates.CustomTemplate)
            End Get
        End Property

        ''' <summary>
        ''' Is Tradeable
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsTradeable As Boolean
            Get
                ' Requires a strategy market whose current depth mode is neither Closed nor None.
                ' Every other mode counts as tradeable.
                Return (moStrategyMarket IsNot Nothing) AndAlso (moStrategyMarket.GetDepth().Mode <> MarketMode.Closed) AndAlso (moStrategyMarket.GetDepth().Mode <> MarketMode.None)
            End Get
        End Property

        ''' <summary>
        ''' DTE
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property DTE As Double?
            Get
                ' Enumerable.Min with a nullable selector skips legs whose DTE is Nothing. It
                ' returns Nothing when there are no legs or no leg has a DTE, so the result is the
                ' nearest expiry among the legs that have one.
                Return Legs.Min(Function(leg) leg.DTE)
            End Get
        End Property

        ''' <summary>
        '''   Constructor
        ''' </summary>
        Public Sub New()
            ' Stamps the creation time, formats it for display, issues a fresh GUID as the
            ' strategy ID, and starts both templates at the default template.
            Try
                mdtDateTimeCreated = HighResolutionDateTime.Now
                mstrDateTimeCreatedDisplay = String.Format("{0:MM/dd/yy HH:mm:ss}", mdtDateTimeCreated)
                mstrStrategyID = System.Guid.NewGuid.ToString()
                moPrimaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.DefaultTemplate
                moSecondaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.DefaultTemplate
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        '''<summary>
        '''   Constructor with parameters
        '''</summary>
        Public Sub New(ByVal strategyid As String, ByVal DateTime As String)
            Try
                ' On success TryParse writes the parsed value straight into mdtDateTimeCreated.
                ' The display keeps the text that was passed in, because a date format has no
                ' effect on a string argument. CopyTo relies on this to keep the source's display
                ' text.
                If (System.DateTime.TryParse(DateTime, mdtDateTimeCreated) = True) Then
                    mstrDateTimeCreatedDisplay = String.Format("{0:MM/dd/yy HH:mm:ss}", DateTime)
                Else
                    ' When the text cannot be parsed, the current time is used, just as in the
                    ' parameterless constructor.
                    mdtDateTimeCreated = HighResolutionDateTime.Now
                    mstrDateTimeCreatedDisplay = String.Format("{0:MM/dd/yy HH:mm:ss}", mdtDateTimeCreated)
                End If

                ' The caller supplies the ID, so a copy can share the ID of its source.
                mstrStrategyID = strategyid
                moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
                moSecondaryTemplate = StrategyTemplates.Instance.DefaultTemplate
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Check and Validate Legs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsValid() As Boolean
            ' Valid means there is at least one leg and at least one leg whose side is not
            ' Undefined. An empty strategy is invalid.
            Dim blnIsValid As Boolean = False

            Try
                If Me.moLegs.Count <> 0 Then
                    For Each leg As StrategyLegBase In Me.moLegs
                        If leg.BuySell <> BuySell.Undefined Then
                            blnIsValid = True
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

            Return blnIsValid
        End Function

        '''<summary>
        '''   Copy To
        '''</summary>
        Public Sub CopyTo(ByRef strategyitem As StrategyItem)
            ' Builds a new item with the same ID and display timestamp. AddLegs then rebuilds
            ' fresh leg objects from this item's legs, so the two items share no leg instances.
            ' The copy is not initialised, so the caller must call Init on it. If this throws, the
            ' ByRef target keeps its previous value.
            Try
                Dim strategyItemCopy As New StrategyItem(StrategyID, DateTimeCreatedDisplay)
                strategyItemCopy.AddLegs(Legs)
                strategyitem = strategyItemCopy
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        '''<summary>
        '''   Clear
        '''</summary>
        Private Sub Clear()
            Try
                ' This does nothing after disposal. Depth is unsubscribed, the contracts' handlers
                ' come off and their list is emptied, legs are disposed, both leg lists are emptied,
                ' and the bias cache is reset because it depends on the legs.
                If Not Me.mbIsDisposed Then
                    ' Depth is unsubscribed first, while moStrategyMarket still points at the
                    ' market that the handlers were added to.
                    Unsubscribe()
                    If Me.moUniqueOptionsContracts IsNot Nothing Then
                        For Each objContract As DALLEDEX.APIPlus.Contract In Me.moUniqueOptionsContracts.Values
                            RemoveHandler objContract.Markets.NewMarketDetails, AddressOf LegContractMarketList_NewMarketDetails
                        Next
                        Me.moUniqueOptionsContracts.Clear()
                    End If

                    If Me.moLegs IsNot Nothing Then
                        For Each leg As StrategyLegBase In moLegs
                            RemoveHandler leg.CalculationComplete, AddressOf Leg_CalculationComplete
                            RemoveHandler leg.Loaded, AddressOf Leg_Loaded
                            leg.Dispose()
                        Next
                        moLegs.Clear()
                        moILegs.Clear()
                        'clear the cache
                        Me.mbIsBuySideBias = Nothing
                    End If

                    ' The templates were chosen for the old legs, so they go back to the default
                    ' until Leg_Loaded picks new ones.
                    ClearTemplates()
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Clear Templates
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub ClearTemplates()
            ' After disposal the templates are left as they are, which keeps Dispose from touching
            ' shared template state a second time.
            If Not Me.mbIsDisposed Then
                Try
                    moPrimaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.DefaultTemplate
                    moSecondaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.DefaultTemplate
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Add Legs
        ''' </summary>
        ''' <param name="legs"></param>
        Public Sub AddLegs(ByVal legs As List(Of StrategyLegBase))
            ' Replaces every existing leg. Clear disposes the current legs and empties moLegs
            ' first, so passing this item's own Legs list would leave it with no legs. The legs
            ' passed in are only read: new leg objects are built from them and owned here, and
            ' legs that are neither option nor future are dropped. A null or empty list leaves the
            ' item with no legs.
            Try
                'Dispose the Legs
                Clear()

                If legs IsNot Nothing AndAlso legs.Count > 0 Then
                    For Each leg As StrategyLegBase In legs
                        If leg.IsOption Then
                            With leg
                                ' An option leg copies market, side, ratio and futures price
                                ' scope. The handlers are attached before the leg is initialised,
                                ' so its first Loaded and CalculationComplete events reach this
                                ' item.
                                Dim objOptionLeg As New StrategyOptionLeg(.Market, .BuySell, .Ratio, .FuturesPriceScope)
                                AddHandler objOptionLeg.CalculationComplete, AddressOf Leg_CalculationComplete
                                AddHandler objOptionLeg.Loaded, AddressOf Leg_Loaded
                                moLegs.Add(objOptionLeg)
                            End With
                        ElseIf leg.IsFuture Then
                            With leg
                                ' A future leg also carries LegPrice and LegDelta.
                                ' GetStrategyMarket and MatchLegs compare these fields when they
                                ' look for a listed market.
                                Dim objFutureLeg As New StrategyFutureLeg(.Market, .BuySell, .Ratio, .FuturesPriceScope, .LegPrice, .LegDelta)
                                AddHandler objFutureLeg.CalculationComplete, AddressOf Leg_CalculationComplete
                                AddHandler objFutureLeg.Loaded, AddressOf Leg_Loaded
                                moLegs.Add(objFutureLeg)
                            End With
                        End If
                    Next
                End If

                ' Rebuilt as a new list over the same objects, so the template calls see exactly
                ' the legs that were just added.
                Me.moILegs = moLegs.ConvertAll(Of IStrategyLeg)(Function(leg As StrategyLegBase) As IStrategyLeg
                                                                    Return leg
                                                                End Function)

                'clear the cache
                Me.mbIsBuySideBias = Nothing
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        '''<summary>
        '''   Initialize with a Calculation Timer
        '''</summary>
        Public Sub Init(ByVal calculationtimer As CalculationTimer, Optional ByVal blnPreventIntialStrategyMarketSubscription As Boolean = False)
            ' Restarts the load cycle. The loaded flag is cleared so Leg_Loaded will run again,
            ' and the templates go back to default until the legs report. Each leg receives the
            ' timer and is expected to raise Loaded.
            Try
                mbIsLoaded = False
                mbPreventInitialStrategyMarketSubscription = blnPreventIntialStrategyMarketSubscription
                moCalculationTimer = calculationtimer

                'Set this to default always, since you are adding a new leg
                moPrimaryTemplate = StrategyTemplates.Instance.DefaultTemplate
                moSecondaryTemplate = StrategyTemplates.Instance.DefaultTemplate

                Dim lstIStrategyLegs As New List(Of IStrategyLeg)
                lstIStrategyLegs.AddRange(moLegs)

                If lstIStrategyLegs.Count > 0 Then
                    For Each leg As StrategyLegBase In lstIStrategyLegs
                        leg.Init(moCalculationTimer)
                    Next
                Else
                    'Raise Loaded to show up the strategy here
                    RaiseEvent Loaded(Me, System.EventArgs.Empty)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reset the strategy
        ''' </summary>
        ''' <remarks>
        ''' The strategy items are not removed. 
        ''' Instead the legs are set to a NONE position and number of lots are set to 0
        ''' </remarks>
        Public Sub Reset()
            Try
                For Each leg As StrategyLegBase In Me.moLegs
                    ' Keeps the legs but sets every side to None, then runs Init again with the
                    ' stored timer so the descriptions and templates are rebuilt when the legs
                    ' reload.
                    leg.BuySell = BuySell.None
                Next
                Init(Me.moCalculationTimer)
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns whether the market has any CME names, 
        ''' It could be exchange/ strategy/ spreadstraddle etc
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function IsCMENameApplicable() As Boolean
            ' True only when there are at least two legs and every leg's exchange equals the
            ' second leg's exchange. A single leg or no legs gives False.
            If Me.moLegs.Count > 1 Then
                For Each Leg As StrategyLegBase In Me.moLegs
                    If Not moLegs(1).Market.Exchange.Equals(Leg.Market.Exchange) Then
                        Return False
                    End If
                Next
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Is Buy Side Biased
        ''' If selling call spread, it will be sell side biased.
        ''' If selling put spread, it will be buy side biased.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function IsBuySideBias() As Boolean
            ' The bias is worked out lazily from the primary template and cached until the legs or
            ' the primary template change. If there is no template, or the call throws, the cache
            ' stays empty: the result defaults to True and the next call tries again.
            If Not Me.mbIsBuySideBias.HasValue Then
                Try
                    If Me.moPrimaryTemplate IsNot Nothing Then
                        Me.mbIsBuySideBias = Me.moPrimaryTemplate.IsBuySideBiased(Me.moILegs)
                    End If
                Catch ex As Exception
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try
            End If
            Return Me.mbIsBuySideBias.GetValueOrDefault(True)
        End Function

        '''<summary>
        '''   Calculate Strategy based on Buy and Sell flags
        '''</summary>
        Private Sub CalculateStrategyBasedOnBuySell()
            Try
                ' The reason is reset on every run, so a strategy that is now complete loses a
                ' reason it had earlier.
                menDisqualifyingReason = modOptions.DisqualifyingReason.None

                Dim blnAllLegsCalculated As Boolean = True

                ' Only a leg with a reason sets it, so a later qualified leg does not clear an
                ' earlier leg's reason; the last flagged leg visited decides it.
                For Each leg As StrategyLegBase In Me.moLegs
                    'We can be unloaded if the market doesnt have details or expiry
                    'so set a disqualifying reason here...
                    If leg.LegDisqualifyingReason <> modOptions.DisqualifyingReason.None Then menDisqualifyingReason = leg.LegDisqualifyingReason

                    ' A leg counts as ready when it has an at-the-money cash value or calculated
                    ' results. The first leg that is not ready stops the scan, so reasons on later
                    ' legs are not looked at in this run.
                    If Not leg.AtTheMoneyCash.HasValue AndAlso Not leg.HasCalculatedResults Then
                        blnAllLegsCalculated = False
                        Exit For
                    End If
                Next

                ' When any leg is not ready, none of the stored values change. Listeners still get
                ' CalculationUpdate, with the reason found so far.
                If blnAllLegsCalculated Then
                    Dim marketpricedisplays As New Dictionary(Of String, MarketPriceDisplay)
                    Dim crixvols As New Dictionary(Of String, Double?)

                    ' Assigning Nothing to a Double gives 0.0, so every total starts at zero.
                    Dim dblTotalTheoCash As Double = Nothing,
                        dblTotalPremiumCash As Double = Nothing,
                        dblTotalWeightedPremiumCash As Double = Nothing
                    Dim dblTotalDelta As Double = Nothing,
                        dblTotalWeightedDelta As Double = Nothing
                    Dim dblTotalVegaCash As Double = Nothing,
                        dblTotalWeightedVegaCash As Double = Nothing
                    Dim dblTotalVegaDollars As Double = Nothing
                    Dim dblTotalGamma As Double = Nothing,
                        dblTotalWeightedGamma As Double = Nothing
                    Dim dblTotalThetaCash As Double = Nothing
                    Dim dblTotalOEV As Double = Nothing
                    Dim dblTotalOEG As Double = Nothing
                    Dim dblTotalOET As Double = Nothing

                    'clear the strategy
                    mdblDelta = Nothing
                    mdblWeightedDelta = Nothing
                    mdblGamma = Nothing
                    mdblWeightedGamma = Nothing
                    mpriceVega = Nothing
                    mdblVegaDollars = Nothing
                    mpriceWeightedVega = Nothing
                    mpriceTheta = Nothing
                    mdblOEV = Nothing
                    mdblOEG = Nothing
                    mdblOET = Nothing

                    If moLegs.Count > 0 Then
                        For Each leg As StrategyLegBase In moLegs
                            ' The side's enum value is used as a signed multiplier. For a side
                            ' whose value is 1, with ratio 2 and theo cash 50, the leg adds 100 to
                            ' the theo total and subtracts 100 from the premium total.
                            Dim intBuySell As Integer = leg.BuySell
                            Dim intRatio As Integer = leg.Ratio
                            Dim typ As Type = leg.GetType
                            ' Comparing GetType with Is matches exact types only. A leg whose type
                            ' derives from either leg class falls through both branches and adds
                            ' nothing.
                            If typ Is GetType(StrategyOptionLeg) Then
                                ' Once a reason is set, whether by the leg scan or by an earlier
                                ' leg missing a greek, the loop stops. The remaining legs are not
                                ' summed, and the totals are not stored below.
                                If menDisqualifyingReason = modOptions.DisqualifyingReason.None Then
                                    Dim optleg As StrategyOptionLeg = TryCast(leg, StrategyOptionLeg)
                                    ' Premium is the negated signed theo sum, taken before the
                                    ' bias adjustment. Its sign alone decides Dr or Cr further
                                    ' down.
                                    dblTotalPremiumCash = dblTotalPremiumCash - (intBuySell * intRatio * Price.ToCash(leg.Market, optleg.TheoPrice))
                                    dblTotalTheoCash = dblTotalTheoCash + (intBuySell * intRatio * Price.ToCash(leg.Market, optleg.TheoPrice))
                                    dblTotalThetaCash = dblTotalThetaCash + (intBuySell * intRatio * Price.ToCash(leg.Market, optleg.ThetaPrice))
                                    dblTotalVegaCash = dblTotalVegaCash + (intBuySell * intRatio * Price.ToCash(leg.Market, optleg.VegaPrice))

                                    ' A missing greek marks the whole strategy ConfigureMonth. The
                                    ' rest of this leg is still summed, but the next leg exits the
                                    ' loop and nothing is stored.
                                    If optleg.Delta IsNot Nothing Then dblTotalDelta = dblTotalDelta + (intBuySell * intRatio * optleg.Delta) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth
                                    If optleg.Gamma IsNot Nothing Then dblTotalGamma = dblTotalGamma + (intBuySell * intRatio * optleg.Gamma) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth

                                    'Options Extrade
                                    If optleg.OEV IsNot Nothing Then dblTotalOEV = dblTotalOEV + (intBuySell * intRatio * optleg.OEV) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth
                                    If optleg.OEG IsNot Nothing Then dblTotalOEG = dblTotalOEG + (intBuySell * intRatio * optleg.OEG) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth
                                    If optleg.OET IsNot Nothing Then dblTotalOET = dblTotalOET + (intBuySell * intRatio * optleg.OET) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth

                                    dblTotalWeightedVegaCash = dblTotalWeightedVegaCash + (intBuySell * intRatio * Price.ToCash(leg.Market, optleg.WeightedVegaPrice))
                                    If optleg.WeightedDelta IsNot Nothing Then dblTotalWeightedDelta = dblTotalWeightedDelta + (intBuySell * intRatio * optleg.WeightedDelta) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth
                                    If optleg.WeightedGamma IsNot Nothing Then dblTotalWeightedGamma = dblTotalWeightedGamma + (intBuySell * intRatio * optleg.WeightedGamma) Else menDisqualifyingReason = modOptions.DisqualifyingReason.ConfigureMonth

                                    ' Keyed by underlying market ID, so legs on the same
                                    ' underlying produce a single entry, and the last such leg
                                    ' wins. The at-the-money cash is converted to the underlying's
                                    ' price and formatted; a missing value becomes 0.
                                    marketpricedisplays(optleg.Market.Underlying.MarketID) = New MarketPriceDisplay(optleg.Market.Underlying, Price.ToDisplay(optleg.Market.Underlying, Price.FromCash(optleg.Market.Underlying, optleg.AtTheMoneyCash.GetValueOrDefault)))
                                    ' Keyed by the leg's contract-month text, so there is one
                                    ' volatility entry per month, taken from the last option leg
                                    ' in that month.
                                    crixvols(optleg.DescriptionContractMonth) = optleg.CruxVol
                                Else
                                    Exit For
                                End If
                            ElseIf typ Is GetType(StrategyFutureLeg) Then
                                If menDisqualifyingReason = modOptions.DisqualifyingReason.None Then

                                    ' Debug.WriteLine is conditional on the DEBUG symbol, so this
                                    ' tracing disappears from release builds.
                                    Debug.WriteLine(String.Format("{0} {1}", leg.BuySell, leg.Market.SymbolDisplay))
                                    Dim futleg As StrategyFutureLeg = TryCast(leg, StrategyFutureLeg)
                                    ' A future leg uses its premium price for both the theo and
                                    ' the premium totals. It contributes no vega, theta or gamma.
                                    dblTotalPremiumCash = dblTotalPremiumCash - (intBuySell * intRatio * Price.ToCash(futleg.Market, futleg.PremiumPrice))
                                    dblTotalTheoCash = dblTotalTheoCash + (intBuySell * intRatio * Price.ToCash(futleg.Market, futleg.PremiumPrice))
                                    ' Unlike an option leg, a future with no delta adds 0 instead
                                    ' of disqualifying the strategy.
                                    dblTotalDelta = dblTotalDelta + (intBuySell * intRatio * futleg.Delta.GetValueOrDefault)
                                    dblTotalWeightedDelta = dblTotalWeightedDelta + (intBuySell * intRatio * futleg.WeightedDelta.GetValueOrDefault)
                                    ' The future's own market is keyed with its theo price. If it
                                    ' shares an ID with an option's underlying, whichever leg
                                    ' comes later in the list overwrites the entry.
                                    marketpricedisplays(futleg.Market.MarketID) = New MarketPriceDisplay(futleg.Market, Price.ToDisplay(futleg.Market, futleg.TheoPrice))
                                Else
                                    Exit For
                                End If
                            End If
                        Next

                        ' For a sell-biased strategy only theo is negated, so it reads positive
                        ' from the seller's side. Premium, delta and the other greeks keep their
                        ' signs.
                        dblTotalTheoCash = If(Me.IsBuySideBias(), dblTotalTheoCash, -1 * dblTotalTheoCash)

                        If menDisqualifyingReason = modOptions.DisqualifyingReason.None Then
                            Dim mkt As APIPlus.Market = moStrategyMarket
                            ' Cash totals become prices through the strategy market's conversion.
                            ' When no listed market was found, the first leg's market is used. A
                            ' qualified run reaches this point only with legs present, so
                            ' moLegs(0) exists.
                            If mkt Is Nothing Then mkt = Me.moLegs(0).Market

                            'Set the strategy values here
                            mpriceTheo = Price.FromCash(mkt, dblTotalTheoCash)
                            mpriceVega = Price.FromCash(mkt, dblTotalVegaCash)
                            mpriceWeightedVega = Price.FromCash(mkt, dblTotalWeightedVegaCash)
                            mpriceTheta = Price.FromCash(mkt, dblTotalThetaCash)
                            ' Vega dollars is the raw cash sum. The vega price above is the same
                            ' sum converted through mkt.
                            mdblVegaDollars = dblTotalVegaCash
                            mdblDelta = dblTotalDelta
                            mdblWeightedDelta = dblTotalWeightedDelta
                            mdblGamma = dblTotalGamma
                            mdblWeightedGamma = dblTotalWeightedGamma

                            'Optionsextrade
                            mdblOEV = dblTotalOEV
                            mdblOEG = dblTotalOEG
                            mdblOET = dblTotalOET

                            ' The sign of premium decides the label. Buying one leg at 50 cash and
                            ' selling another at 80 gives a theo sum of -30 and a premium of +30,
                            ' so the label is "Cr". An exact zero gives an empty label.
                            If dblTotalPremiumCash > 0.0 Then
                                mstrDrCr = ResourceManager.GetResourceString(Me.GetType, "Cr")
                            ElseIf dblTotalPremiumCash < 0.0 Then
                                mstrDrCr = ResourceManager.GetResourceString(Me.GetType, "Dr")
                            Else
                                mstrDrCr = ""
                            End If

                            If IsBuySideBias() Then
                                mstrBuySellBias = ResourceManager.GetResourceString(Me.GetType, "Buy Bias")
                            Else
                                mstrBuySellBias = ResourceManager.GetResourceString(Me.GetType, "Sell Bias")
                            End If

                            ' The underlying prices are ordered by market expiry, then each is
                            ' shown as its short description followed by its price, joined with "
                            ' / ".
                            Dim strUnderlyingPricesDisplay = From item In marketpricedisplays Order By item.Value.Market.ExpiryDate Select String.Format("{0} {1}", item.Value.Market.Display.ShortDescription(False), item.Value.Display)
                            mstrUnderlyingPricesDisplay = Join(strUnderlyingPricesDisplay.ToArray(), " / ")

                            ' Each month's volatility is formatted with the shared volatility
                            ' precision format, and a missing value prints as 0.
                            Dim strCruxVols = From item In crixvols Select String.Format("{0} {1}", item.Key, String.Format(DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.VolatilityPrecisionFullFormat, item.Value.GetValueOrDefault))
                            mstrDescriptionCruxVol = Join(strCruxVols.ToArray(), " / ")
                        End If
                    End If
                End If

                RaiseEvent CalculationUpdate(Me, New StrategyCalculationEventArgs(menDisqualifyingReason))
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        '''<summary>
        '''   Leg Calculation Complete
        ''' </summary>
        Private Sub Leg_CalculationComplete(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                ' Each leg's completion recomputes the whole strategy from every leg's current
                ' values.
                CalculateStrategyBasedOnBuySell()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' New Market Details
        ''' </summary>
        ''' <param name="poMarket"></param>
        Private Sub LegContractMarketList_NewMarketDetails(ByVal poMarket As APIPlus.Market)
            Try
                ' This runs only while no strategy market has been found, and only for markets
                ' whose leg count equals this strategy's leg count. It waits for a matching listed
                ' market to appear in one of the legs' contracts.
                If moStrategyMarket Is Nothing Then
                    If poMarket.Legs.Count = moLegs.Count Then
                        Dim lstOptionLegs As New List(Of IStrategyLeg)

                        ' The comparison runs against CME-sorted copies of the legs. If sorting
                        ' fails, the market is ignored.
                        If TryGetCMESortedLegs(lstOptionLegs) Then
                            Dim blnIsTheSameStrategy As Boolean = True

                            ' Legs are compared position by position, so the market's legs must be
                            ' in the CME-sorted order. MatchLegs, by contrast, searches for each
                            ' leg.
                            For intIndex As Integer = 0 To (poMarket.Legs.Count - 1)
                                Dim marketLeg As APIPlus.MarketLeg = Nothing

                                Dim blnIsTheSameExchange?,
                                    blnIsTheSameContract?,
                                    blnIsTheSameContractType?,
                                    blnIsTheSameDetail?,
                                    blnIsTheSameExpiryDate?,
                                    blnIsTheSamePrice?,
                                    blnIsTheSameDelta?,
                                    blnIsTheSameVolume? As Boolean

                                marketLeg = poMarket.Legs(intIndex)

                                'Check whether its the same strategy
                                blnIsTheSameExchange = (marketLeg.Market.Exchange.ExchangeID = lstOptionLegs.Item(intIndex).Market.Exchange.ExchangeID)
                                blnIsTheSameContract = (marketLeg.Market.Contract.ContractID = lstOptionLegs.Item(intIndex).Market.Contract.ContractID)
                                blnIsTheSameContractType = (marketLeg.Market.ContractType = lstOptionLegs.Item(intIndex).Market.ContractType)
                                blnIsTheSameDetail = (marketLeg.Market.Details = lstOptionLegs.Item(intIndex).Market.Details)
                                blnIsTheSameExpiryDate = (marketLeg.Market.ExpiryDate = lstOptionLegs.Item(intIndex).Market.ExpiryDate)
                                blnIsTheSamePrice = (marketLeg.Price = lstOptionLegs.Item(intIndex).LegPrice)
                                blnIsTheSameDelta = (marketLeg.Delta = lstOptionLegs.Item(intIndex).LegDelta)
                                ' The volume must equal the side's enum value times the ratio,
                                ' which means the same size and the same direction.
                                blnIsTheSameVolume = (marketLeg.Volume = (lstOptionLegs.Item(intIndex).BuySell * lstOptionLegs.Item(intIndex).Ratio))

                                ' All eight checks must hold for every leg. The first mismatch
                                ' rejects the market.
                                If Not (blnIsTheSameExchange AndAlso blnIsTheSameContract AndAlso blnIsTheSameContractType AndAlso blnIsTheSameDetail AndAlso blnIsTheSameExpiryDate AndAlso blnIsTheSameDelta AndAlso blnIsTheSamePrice AndAlso blnIsTheSameVolume) Then
                                    blnIsTheSameStrategy = False
                                    Exit For
                                End If
                            Next

                            If blnIsTheSameStrategy Then
                                ' The first matching market is adopted and subscribed here even
                                ' when Init was asked to prevent the initial subscription. Because
                                ' moStrategyMarket is now set, later notifications are ignored.
                                moStrategyMarket = poMarket

                                Subscribe()

                                RaiseEvent NewMarketDetails(Me, System.EventArgs.Empty)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#Region "VSPREAD"

        ''' <summary>
        ''' Leg Loaded
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Leg_Loaded(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                ' Every leg's Loaded calls this handler. The work runs only when every leg reports
                ' loaded, so the last leg to finish triggers it, and only once until Init clears
                ' the flag.
                If Not Me.mbIsLoaded Then
                    For Each leg As StrategyLegBase In Me.moLegs
                        If Not leg.IsLoaded Then
                            Exit Sub
                        End If
                    Next

                    Dim dictExchanges As New Dictionary(Of String, String)
                    Dim dictContracts As New Dictionary(Of String, String)
                    Dim dictContractMonths As New Dictionary(Of String, String)
                    Dim dictStrikes As New Dictionary(Of String, String)

                    ' The descriptions are cleared before rebuilding, so they stay Nothing when
                    ' there are no legs.
                    mstrDescriptionFull = Nothing
                    mstrDescriptionExchange = Nothing
                    mstrDescriptionContract = Nothing
                    mstrDescriptionMonth = Nothing
                    mstrDescriptionRatio = Nothing
                    mstrDescriptionStrike = Nothing
                    mstrDescriptionCruxVol = Nothing

                    ' Legs are ordered by strike, and a missing strike counts as 0, so futures
                    ' come first. OrderBy is stable, so legs with equal strikes keep their list
                    ' order. Each Count and index call re-runs the ordering.
                    Dim orderedLegs As IEnumerable(Of StrategyLegBase) = From leg As StrategyLegBase In moLegs Order By leg.Market.StrikePriceValue.GetValueOrDefault Select leg
                    If orderedLegs.Count > 0 Then
                        Dim arrFull(orderedLegs.Count - 1) As String
                        Dim arrRatio(orderedLegs.Count - 1) As String
                        For intIndex As Integer = 0 To (orderedLegs.Count - 1)
                            With orderedLegs(intIndex)
                                Dim intLeg As Integer = .BuySell * .Ratio
                                ' With multipliers 1 and -2, Full reads "1 x A/-2 x B" and Ratio
                                ' reads "1x-2".
                                arrFull(intIndex) = String.Format("{0} x {1}", intLeg, .DescriptionFull)
                                arrRatio(intIndex) = String.Format("{0}", intLeg)

                                ' The dictionaries are keyed by the text itself, so each distinct
                                ' exchange, contract and month appears once in its joined
                                ' description.
                                dictExchanges(.DescriptionExchange) = .DescriptionExchange
                                dictContracts(.DescriptionContract) = .DescriptionContract
                                dictContractMonths(.DescriptionContractMonth) = .DescriptionContractMonth

                                ' Only option legs contribute strikes.
                                If orderedLegs(intIndex).IsOption Then dictStrikes(.DescriptionStrike) = .DescriptionStrike
                            End With
                        Next

                        Dim strExchanges = From item In dictExchanges Select String.Format("{0}", item.Value)
                        Dim strContracts = From item In dictContracts Select String.Format("{0}", item.Value)
                        Dim strContractMonths = From item In dictContractMonths Select String.Format("{0}", item.Value)
                        Dim strStrikes = From item In dictStrikes Select String.Format("{0}", item.Value)

                        mstrDescriptionStrike = Join(strStrikes.ToArray(), " / ")
                        mstrDescriptionMonth = Join(strContractMonths.ToArray(), " / ")
                        mstrDescriptionContract = Join(strContracts.ToArray(), " / ")
                        mstrDescriptionExchange = Join(strExchanges.ToArray(), " / ")
                        mstrDescriptionFull = Join(arrFull, "/")
                        mstrDescriptionRatio = Join(arrRatio, "x")
                    End If

                    ' One NewMarketDetails handler is attached per distinct contract ID, so a
                    ' listed strategy market that appears later can still be matched. Clear
                    ' removes these handlers and empties the dictionary.
                    For Each leg As StrategyLegBase In moLegs
                        If leg.Market IsNot Nothing Then
                            If Not moUniqueOptionsContracts.ContainsKey(leg.Market.Contract.ContractID) Then
                                moUniqueOptionsContracts.Add(leg.Market.Contract.ContractID, leg.Market.Contract)
                                AddHandler leg.Market.Contract.Markets.NewMarketDetails, AddressOf LegContractMarketList_NewMarketDetails
                            End If
                        End If
                    Next

                    'apply CME strategy templates
                    moPrimaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.GetTemplate(moILegs, StrategyTemplates.TemplateType.CME)

                    'clear the cache
                    Me.mbIsBuySideBias = Nothing

                    moPrimaryTemplate.ApplyStrategy(moILegs)

                    'apply custom strategy template
                    moSecondaryTemplate = DALLEDEX.T4Screen2.OptionStrategies.StrategyTemplates.Instance.GetTemplate(moILegs, StrategyTemplates.TemplateType.T4)

                    ' The order of these steps matters. GetStrategyMarket sorts legs with the CME
                    ' template set above. The calculation converts prices with the market found
                    ' here and reads the bias from that template. Subscribe needs the market, and
                    ' a market subscribed before a reload is unsubscribed when another replaces it.
                    Dim objStrategyMarket As APIPlus.Market = Me.GetStrategyMarket()
                    If mbIsSubscribed AndAlso objStrategyMarket IsNot moStrategyMarket Then Unsubscribe()
                    moStrategyMarket = objStrategyMarket
                    CalculateStrategyBasedOnBuySell()

                    ' With prevention on, the market is found and stored but not subscribed here.
                    ' Callers can subscribe later through Subscribe.
                    If Not Me.mbPreventInitialStrategyMarketSubscription Then Subscribe()

                    ' When the strategy contains futures, a second item built only from the option
                    ' legs is initialised. This item's Loaded is raised when that second item
                    ' loads. TryGetCMESortedLegs uses the second item's market when preparing a
                    ' UDS.
                    If Not moPrimaryTemplate.AllOptionLegs(Me.moILegs) Then
                        'the user is creating a strategy that has futures
                        'we need to create a strategy with only the options to calculate the UDS on those alone
                        moOptionOnlyStrategyItem = New StrategyItem()
                        moOptionOnlyStrategyItem.AddLegs(Me.moLegs.FindAll(Function(a As StrategyLegBase) a.IsOption))
                        ' The handler is attached before Init, because an option-only item with no
                        ' legs raises Loaded from inside Init.
                        AddHandler moOptionOnlyStrategyItem.Loaded, AddressOf moOptionOnlyStrategyItem_Loaded
                        moOptionOnlyStrategyItem.Init(moCalculationTimer, mbPreventInitialStrategyMarketSubscription)
                    Else
                        'Set IsLoaded to true
                        mbIsLoaded = True
                        RaiseEvent Loaded(Me, System.EventArgs.Empty)
                    End If

                    'Set IsLoaded to true
                    mbIsLoaded = True
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Option Only Strategy Item Loaded
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        Private Sub moOptionOnlyStrategyItem_Loaded(sender As Object, e As System.EventArgs)
            ' The handler is removed after the first notification, so a later reload of the
            ' option-only item does not raise this item's Loaded again.
            RemoveHandler moOptionOnlyStrategyItem.Loaded, AddressOf moOptionOnlyStrategyItem_Loaded
            RaiseEvent Loaded(Me, System.EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Strategy Market Depth Update
        ''' </summary>
        ''' <param name="poMarket"></param>
        ''' <param name="poDepth"></param>
        ''' <remarks></remarks>
        Private Sub moStrategyMarket_MarketDepthUpdate(ByVal poMarket As APIPlus.Market, ByVal poDepth As APIPlus.MarketDepth)
            Try
                ' Depth from the strategy market is passed on to listeners, except after disposal.
                If Not Me.mbIsDisposed Then
                    RaiseEvent StrategyMarketDepthUpdate(Me, poDepth)
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' MarketCheckSubscription
        ''' </summary>
        ''' <param name="poMarket">Market</param>
        ''' <param name="penDepthBuffer">DepthBuffer</param>
        ''' <param name="penDepthLevels">DepthLevels</param>
        ''' <remarks></remarks>
        Private Sub moStrategyMarket_MarketCheckSubscription(ByVal poMarket As APIPlus.Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
            If Not Me.mbIsDisposed Then
                ' When the market checks its subscription, this item puts forward the global depth
                ' buffer and one depth level together with the current requests, and writes the
                ' results back through the ByRef arguments.
                penDepthBuffer = poMarket.DepthSubscribeAtLeast(modMain.GlobalCore.Settings.GlobalSettings.DepthBuffer, penDepthBuffer)
                penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.One, penDepthLevels)
            End If
        End Sub

        ''' <summary>
        ''' Get Strategy Market based on the Legs
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function GetStrategyMarket() As APIPlus.Market
            ' No legs gives Nothing, and one leg uses that leg's own market. With several legs, a
            ' market ID is generated from the CME-sorted legs and looked up. If that fails, every
            ' market of the first sorted leg's contract is tried with MatchLegs.
            If moLegs.Count < 1 Then
                Return Nothing
            ElseIf moLegs.Count = 1 Then
                Return moLegs(0).Market
            End If

            If moLegs.Count > 1 Then
                Dim lstOptionLegs As New List(Of IStrategyLeg)
                lstOptionLegs.AddRange(moLegs)

                If TryGetCMESortedLegs(lstOptionLegs) Then
                    Dim objMarketIDGenerator As New APIPlus.MarketIDGenerator(StrategyType.None, lstOptionLegs.Item(0).Market.Exchange.ExchangeID, lstOptionLegs.Item(0).Market.Contract.ContractID)

                    For Each leg As StrategyLegBase In lstOptionLegs
                        ' Each generator leg carries the leg's exchange, contract, expiry,
                        ' contract type and details, a volume of the side's value times the ratio,
                        ' and the leg delta and price.
                        objMarketIDGenerator.Legs.Add(New APIPlus.MarketIDGenerator.Leg(leg.Market.Exchange.ExchangeID, leg.Market.Contract.ContractID, leg.Market.ExpiryDate, leg.Market.ContractType, leg.Market.Details, leg.BuySell * leg.Ratio, leg.LegDelta, leg.LegPrice))
                    Next

                    Dim blnSucceeded As Boolean = objMarketIDGenerator.Generate
                    If blnSucceeded Then
                        ' The lookup can find nothing even when generation succeeds, for example
                        ' before the exchange has listed the strategy. In that case the contract
                        ' scan below runs.
                        Dim objMarket As APIPlus.Market = modMain.GlobalCore.Host.MarketData.Markets(objMarketIDGenerator.MarketID)

                        If objMarket IsNot Nothing Then
                            Return objMarket
                        End If
                    End If

                    ' The fallback needs the exchange and contract to be present in the host's
                    ' market data. Otherwise the result is Nothing.
                    Dim objExchange As APIPlus.Exchange = modMain.GlobalCore.Host.MarketData.Exchanges(lstOptionLegs.Item(0).Market.Exchange.ExchangeID)

                    If objExchange IsNot Nothing Then
                        Dim objContract As APIPlus.Contract = objExchange.Contracts(lstOptionLegs.Item(0).Market.Contract.ContractID)

                        If objContract IsNot Nothing Then
                            For Each objMarket As APIPlus.Market In objContract.Markets
                                If MatchLegs(lstOptionLegs, objMarket) Then
                                    Return objMarket
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Match Legs
        ''' </summary>
        ''' <param name="poLegs">IStrategyLeg List</param>
        ''' <param name="oMkt">APIPlus.Market</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function MatchLegs(ByVal poLegs As List(Of IStrategyLeg), ByVal oMkt As APIPlus.Market) As Boolean
            Try

                ' A difference in leg counts, or any exception, gives False.
                If oMkt.Legs.Count = poLegs.Count Then
                    Dim blnIsTheSameStrategy As Boolean = True
                    ' This is a sign multiplier applied to every expected volume. It starts at 1
                    ' and flips to -1 when the first market leg matches only with its volume
                    ' negated. For example, strategy legs with multipliers 1 and -1 against market
                    ' volumes -1 and 1: the first market leg flips the sign, and the second then
                    ' matches because -1 times -1 equals 1.
                    Dim intLegIndex As Integer = 1 'Sometimes the first leg is a combined leg (negative volume)

                    For intIndex As Integer = 0 To (oMkt.Legs.Count - 1)
                        Dim marketLeg As APIPlus.MarketLeg = oMkt.Legs(intIndex)

                        ' Each market leg is searched against every strategy leg, so leg order
                        ' does not matter here. The flag keeps the outcome of the last strategy
                        ' leg checked, and the search stops at the first match.
                        For Each leg As IStrategyLeg In poLegs
                            'Check whether its the same strategy
                            Dim blnIsTheSameExchange? = (marketLeg.Market.Exchange.ExchangeID = leg.Market.Exchange.ExchangeID)
                            Dim blnIsTheSameContract? = (marketLeg.Market.Contract.ContractID = leg.Market.Contract.ContractID)
                            Dim blnIsTheSameContractType? = (marketLeg.Market.ContractType = leg.Market.ContractType)
                            Dim blnIsTheSameDetail? = (marketLeg.Market.Details = leg.Market.Details)
                            Dim blnIsTheSameExpiryDate? = (marketLeg.Market.ExpiryDate = leg.Market.ExpiryDate)
                            Dim blnIsTheSamePrice As Boolean? = (marketLeg.Price = leg.LegPrice)
                            Dim blnIsTheSameDelta As Boolean? = (marketLeg.Delta = leg.LegDelta)

                            If Not (blnIsTheSameExchange AndAlso blnIsTheSameContract AndAlso blnIsTheSameContractType AndAlso _
                                blnIsTheSameDetail AndAlso blnIsTheSameExpiryDate AndAlso blnIsTheSameDelta AndAlso blnIsTheSamePrice) Then
                                blnIsTheSameStrategy = False
                            Else
                                'if marketLeg's volume times leg volume is true
                                'Then Same volume and same direction (ratio)
                                If marketLeg.Volume = (intLegIndex * leg.BuySell * leg.Ratio) Then
                                    blnIsTheSameStrategy = True
                                ElseIf intIndex = 0 Then
                                    'if marketLeg's volume times leg volume is false and this is the first index 
                                    'This is important because the first leg is a combined leg (negative volume)
                                    'so, the market could have leg 2 in its index1 and leg1 in index 2
                                    If marketLeg.Volume = (-1 * leg.BuySell * leg.Ratio) Then
                                        intLegIndex = -1
                                        blnIsTheSameStrategy = True
                                    Else
                                        blnIsTheSameStrategy = False
                                    End If
                                Else
                                    'if marketLeg's volume times leg volume is false
                                    'Then not the same direction (ratio)
                                    blnIsTheSameStrategy = False
                                End If
                            End If

                            If blnIsTheSameStrategy Then Exit For
                        Next

                        If Not blnIsTheSameStrategy Then
                            ' A market leg with no matching strategy leg rejects the whole market
                            ' at once.
                            Return False
                        End If
                    Next

                    If blnIsTheSameStrategy Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' Try Get CME Sorted Legs
        ''' </summary>
        ''' <param name="sortedlegs">IStrategyLeg List</param>
        ''' <param name="blnSortingForUDS">Sorting For UDS</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function TryGetCMESortedLegs(ByRef sortedlegs As List(Of IStrategyLeg), Optional ByVal blnSortingForUDS As Boolean = False) As Boolean
            ' Sorting runs on copies made by CopyForSortingToCMEStandards, so this item's own legs
            ' keep their order. sortedlegs is set only when True is returned, and it keeps its
            ' prior content on False. There is no CME template, or sorting fails, the result is
            ' False.
            TryGetCMESortedLegs = False

            Try
                If Me.CMETemplate IsNot Nothing Then
                    Dim lstIStrategyLegs As New List(Of IStrategyLeg)
                    For Each leg As StrategyLegBase In Me.moLegs
                        Dim newleg As StrategyLegBase = Nothing
                        leg.CopyForSortingToCMEStandards(newleg)
                        lstIStrategyLegs.Add(newleg)
                    Next

                    If Me.CMETemplate.SortToCMEStandards(lstIStrategyLegs) Then
                        If blnSortingForUDS Then
                            ' Only a UDS request for a covered template with an option-only item
                            ' gets this special handling. A covered template without that item
                            ' returns False. Every other template returns the sorted copies.
                            If TypeOf (Me.moPrimaryTemplate) Is Templates.CME.CoveredStrategyTemplate Then
                                If Me.moOptionOnlyStrategyItem IsNot Nothing Then
                                    ' Any depth mode other than Closed, including None, counts as
                                    ' open. The options are then sent as one buy leg of ratio 1 on
                                    ' the option-only item's market, followed by the future legs.
                                    If Me.moOptionOnlyStrategyItem.Market IsNot Nothing AndAlso Me.moOptionOnlyStrategyItem.Market.GetDepth.Mode <> MarketMode.Closed Then
                                        'There is a strategy market
                                        'Add the CoveredFuture if needed
                                        Dim futurelegs As List(Of IStrategyLeg) = lstIStrategyLegs.FindAll(Function(a As IStrategyLeg) a.IsFuture)
                                        lstIStrategyLegs.Clear()
                                        lstIStrategyLegs.Add(New StrategyOptionLeg(Me.moOptionOnlyStrategyItem.Market, BuySell.Buy, 1, APIPlus.FuturesPriceCalculationScopeType.ActualFutPrice))
                                        lstIStrategyLegs.AddRange(futurelegs)

                                        sortedlegs = lstIStrategyLegs
                                        Return True
                                    ElseIf Me.moOptionOnlyStrategyItem.Market IsNot Nothing AndAlso Me.moOptionOnlyStrategyItem.Market.GetDepth.Mode = MarketMode.Closed Then
                                        'if Strategy Market is None or Closed then 
                                        'Add StrategyMarketDepthUpdate event handler to market to submit UDS after market reopens
                                        AddHandler Me.moOptionOnlyStrategyItem.StrategyMarketDepthUpdate, AddressOf moOptionsOnlyStrategyItem_DepthUpdate

                                        'Send RFQ
                                        Me.moOptionOnlyStrategyItem.CreateRFQUDS()

                                        'No strategy market during suspension
                                        Return False
                                    Else
                                        'No strategy market - retrieve only option markets
                                        AddHandler Me.moOptionOnlyStrategyItem.NewMarketDetails, AddressOf moOptionOnlyStrategyItem_NewMarketDetails

                                        'Send RFQ
                                        Me.moOptionOnlyStrategyItem.CreateRFQUDS()

                                        'No strategy market as a custom strategy
                                        Return False
                                    End If
                                End If
                            Else
                                sortedlegs = lstIStrategyLegs
                                Return True
                            End If
                        Else
                            sortedlegs = lstIStrategyLegs
                            Return True
                        End If
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

            Return TryGetCMESortedLegs
        End Function

#Region "VSPREAD: UDS"

        ''' <summary>
        ''' Strategy Item RFQ/UDS
        ''' </summary>
        ''' <returns></returns>
        Public Function CreateRFQUDS(Optional ByVal forceuds As Boolean = False) As String
            ' Returns an empty string whether or not anything was sent, and an error message only
            ' when an exception is traced.
            Try
                Dim strUDSError As String = ""
                ' A strategy market whose exchange ID contains "ICE_" forces the UDS path.
                If Me.moStrategyMarket IsNot Nothing AndAlso Me.moStrategyMarket.Exchange.ExchangeID.Contains("ICE_") Then
                    forceuds = True
                    Tracing.InfoTrace("StrategyItem.CreateRFQUDS(), Forcing UDS for ICE strategy: {0}", Me)
                End If

                ' The UDS path runs when there is no strategy market at all. It also runs when the
                ' market is not Single, its exchange allows UDS, and it is forced, in mode None or
                ' Closed. Otherwise there is a market and the RFQ path runs: for example an open
                ' spread, or any Single market.
                If (Me.moStrategyMarket Is Nothing) OrElse _
                    (Me.moStrategyMarket IsNot Nothing AndAlso Me.moStrategyMarket.StrategyType <> StrategyType.Single AndAlso (forceuds OrElse Me.moStrategyMarket.GetDepth.Mode = MarketMode.None OrElse Me.moStrategyMarket.GetDepth.Mode = MarketMode.Closed) AndAlso Me.moStrategyMarket.Exchange.UDS) Then
                    'UDs are only to be sent if the strategy market is NONE
                    'or if the strategy market is CLOSED
                    'UDS should also be sent to ICE exchange.  UDS expected to be suppressed by ICE.
                    'Strategy Market could be none. 
                    'Creating UDS if CMEMode is sent.. otherwise nothing

                    'RFQUDS
                    Dim lstIStrategyLegs As New List(Of IStrategyLeg)
                    ' The legs are sorted in UDS mode, which may defer the request through the
                    ' option-only item and return False. In that case nothing is submitted now.
                    If TryGetCMESortedLegs(lstIStrategyLegs, True) Then
                        'Force UDS only if the market exist and strategy type is not Single
                        Dim strategyType As StrategyType = StrategyType.UDS
                        ' The UDS strategy type is parsed from the primary template's name.
                        [Enum].TryParse(Of StrategyType)(moPrimaryTemplate.name, strategyType)
                        modMain.GlobalCore.SubmitUDS(strategyType, lstIStrategyLegs)
                    End If
                Else
                    'RFQ
                    If Me.moStrategyMarket.IsOrderTypeSupported(APIPlus.OrderType.RFQ) Then
                        Dim orderSubmit As APIPlus.OrderSubmit = modMain.GlobalCore.Host.AccountData.OrderSubmit(OrderSource.Strategy)
                        orderSubmit.Add(modMain.GlobalCore.Account, Me.moStrategyMarket, BuySell.None, PriceType.RFQ, TimeType.Day, 0)
                        orderSubmit.Submit()
                    End If
                End If

                Return ""
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
                Return "Error submitting RFQ"
            End Try
        End Function


        ''' <summary>
        ''' New Market Details
        ''' </summary>
        ''' <param name="sender">Object</param>
        ''' <param name="e">System.EventArgs</param>
        Private Sub moOptionOnlyStrategyItem_NewMarketDetails(ByVal sender As Object, ByVal e As System.EventArgs)
            ' The handler is removed first, so this is a one-shot retry once the option-only item
            ' has found its market.
            RemoveHandler moOptionOnlyStrategyItem.NewMarketDetails, AddressOf moOptionOnlyStrategyItem_NewMarketDetails
            Try
                Me.CreateRFQUDS()
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#End Region

        Private Sub moOptionsOnlyStrategyItem_DepthUpdate(ByVal sender As Object, ByVal poDepth As APIPlus.MarketDepth)
            Try
                ' Closed depth updates are ignored. The first update in any other mode removes
                ' this handler and retries the request once.
                If (poDepth.Mode <> MarketMode.Closed) Then
                    'Remove the StrategyMarketDepthUpdate event handler once market mode isnt closed
                    'Then submit the UDS
                    RemoveHandler moOptionOnlyStrategyItem.StrategyMarketDepthUpdate, AddressOf moOptionsOnlyStrategyItem_DepthUpdate
                    'Send RFQ
                    Me.CreateRFQUDS()
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#End Region

        ''' <summary>
        ''' Subscribe Strategy highest bid and lowest offer using the strategy depth market
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Subscribe()
            Try
                ' Does nothing when already subscribed or when there is no strategy market. After
                ' subscribing, it raises the current depth at once so listeners get a starting
                ' snapshot without waiting for the next update.
                If Not mbIsSubscribed AndAlso moStrategyMarket IsNot Nothing Then

                    AddHandler moStrategyMarket.MarketDepthUpdate, AddressOf moStrategyMarket_MarketDepthUpdate
                    AddHandler moStrategyMarket.MarketCheckSubscription, AddressOf moStrategyMarket_MarketCheckSubscription

                    'VSpread only needs the highest quantities.
                    moStrategyMarket.DepthSubscribe(modMain.GlobalCore.Settings.GlobalSettings.DepthBuffer, DepthLevels.One)

                    mbIsSubscribed = True

                    RaiseEvent StrategyMarketDepthUpdate(Me, moStrategyMarket.GetDepth())
                End If

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Unsubscribe Strategy highest bid and lowest offer using the strategy depth market
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Unsubscribe()
            Try
                ' Detaches the handlers and asks for no depth buffer. The flag is cleared even
                ' when there is no market, which lets a later Subscribe on a new market go ahead.
                If moStrategyMarket IsNot Nothing Then
                    RemoveHandler moStrategyMarket.MarketDepthUpdate, AddressOf moStrategyMarket_MarketDepthUpdate
                    RemoveHandler moStrategyMarket.MarketCheckSubscription, AddressOf moStrategyMarket_MarketCheckSubscription
                    moStrategyMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.One)
                End If
                mbIsSubscribed = False

            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Is Strategy Item Subscribed
        ''' </summary>
        Private mbIsSubscribed As Boolean = False
        Public ReadOnly Property IsSubscribed As Boolean
            Get
                Return mbIsSubscribed
            End Get
        End Property

        '''<summary>
        '''   To String Override
        '''</summary>
        Public Overrides Function ToString() As String
            ' Used in tracing, for example by CreateRFQUDS, to identify the strategy by name and
            ' full description.
            Return String.Format("{0}: {1}", Name, DescriptionFull)
        End Function

        '''<summary>
        '''   Dispose
        '''</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Runs once. The option-only item is detached and disposed first. Clear runs before
            ' the flag is set, because Clear does nothing once mbIsDisposed is True.
            If Not mbIsDisposed Then
                If Me.moOptionOnlyStrategyItem IsNot Nothing Then
                    RemoveHandler Me.moOptionOnlyStrategyItem.StrategyMarketDepthUpdate, AddressOf moOptionsOnlyStrategyItem_DepthUpdate
                    RemoveHandler Me.moOptionOnlyStrategyItem.NewMarketDetails, AddressOf moOptionOnlyStrategyItem_NewMarketDetails
                    RemoveHandler Me.moOptionOnlyStrategyItem.Loaded, AddressOf moOptionOnlyStrategyItem_Loaded
                    Me.moOptionOnlyStrategyItem.Dispose()
                End If
                Clear()
                mbIsDisposed = True
            End If
        End Sub

        ''' <summary>
        ''' Creates a Strategy Item from a T4 Market
        ''' </summary>
        ''' <param name="poMarket"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function FromMarket(ByVal poMarket As DALLEDEX.APIPlus.Market) As DALLEDEX.T4Screen2.OptionStrategies.StrategyItem
            ' The returned item is not initialised; callers still need to call Init.
            Dim strategy As New DALLEDEX.T4Screen2.OptionStrategies.StrategyItem
            Try
                Select Case poMarket.StrategyType
                    Case StrategyType.Single
                        ' A single option market becomes one buy leg of ratio 1. A single future
                        ' market, or any other single market, gives an item with no legs.
                        If DALLEDEX.OptionsMath.Util.Modeling.GetFutureOption(poMarket.ContractType) = OptionsMath.FutureOptionType.Option Then
                            Dim legProtos As New List(Of StrategyLegBase)
                            legProtos.Add(New StrategyOptionLeg(poMarket, BuySell.Buy, 1, DALLEDEX.APIPlus.FuturesPriceCalculationScopeType.SimulatedFutPrice))
                            strategy.AddLegs(legProtos)
                        End If
                    Case Else
                        ' A leg with positive volume becomes a buy and any other volume becomes a
                        ' sell, with the absolute volume as the ratio. A volume of -3 therefore
                        ' gives a sell of ratio 3, and 0 gives a sell of ratio 0. Legs that are
                        ' neither option nor future are skipped.
                        Dim legProtos As New List(Of StrategyLegBase)
                        For i As Integer = 0 To poMarket.Legs.Count - 1
                            Select Case DALLEDEX.OptionsMath.Util.Modeling.GetFutureOption(poMarket.Legs(i).Market.ContractType)
                                Case OptionsMath.FutureOptionType.Option
                                    legProtos.Add(New StrategyOptionLeg(poMarket.Legs(i).Market, If(poMarket.Legs(i).Volume > 0, BuySell.Buy, BuySell.Sell), Math.Abs(poMarket.Legs(i).Volume), APIPlus.FuturesPriceCalculationScopeType.SimulatedFutPrice))
                                Case OptionsMath.FutureOptionType.Future
                                    legProtos.Add(New StrategyFutureLeg(poMarket.Legs(i).Market, If(poMarket.Legs(i).Volume > 0, BuySell.Buy, BuySell.Sell), Math.Abs(poMarket.Legs(i).Volume), APIPlus.FuturesPriceCalculationScopeType.SimulatedFutPrice, poMarket.Legs(i).Price, poMarket.Legs(i).Delta))
                            End Select
                        Next
                        strategy.AddLegs(legProtos)
                End Select
            Catch ex As Exception
                ' On failure the item is still returned, possibly with no legs.
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try
            Return strategy
        End Function

    End Class
End Namespace
