' Maintains a rolling set of at most 100 option strategies built from market RFQ notifications,
' and relays each strategy's own events as collection events. An RFQ for an option contract either
' refreshes the existing item for that same market object, or builds a new item and queues it.
' When the queue is already full, the oldest item is unhooked, announced as removed and disposed
' before the new one enters. The queue keeps arrival order, while a dictionary, rebuilt from the
' queue after each change, serves lookups by strategy ID. The shared calculation timer and the
' subscription flag are handed to items through Init.
Imports DALLEDEX.T4Screen2.OptionStrategies
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSavedStrategy
    Friend Class RFQStrategies
        Implements IDisposable
        Implements IStrategiesCollection

        ' Lookup by ordered queue
        Private mStrategies As Queue(Of KeyValuePair(Of String, StrategyItem))
        ' Lookup by StrategyID 
        Private mDictionary As Dictionary(Of String, StrategyItem)

        ''' <summary>
        ''' A single timer, with its interval taken from the global option settings, is shared by
        ''' every item through Init; it is started in the constructor and stopped only in Dispose.
        ''' </summary>
        Private moCalculationTimer As New OptionSheet.CalculationTimer(SharedSettingsHost.Instance.OptionsGlobalSettings.StrategyCalculationTimer)

        Private mbIsDisposed As Boolean = False
        Private Const MaxRFQStrategies As Integer = 100
        ''' <summary>
        ''' Set by the shared constructor on first use of the type; the private constructor keeps
        ''' this the only instance this class creates.
        ''' </summary>
        Public Shared ReadOnly Instance As RFQStrategies
        Shared Sub New()
            Instance = New RFQStrategies()
        End Sub
        Public Shared ReadOnly Property HasInstance As Boolean
            Get
                If Instance IsNot Nothing Then
                    Return True
                End If
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Items are initialised with the negation of this flag, so while it is False they receive
        ''' True.
        ''' </summary>
        Private mbSubscriptionRequired As Boolean = False


        ''' <summary>
        ''' Starts the timer and attaches the RFQ handler, then allocates the queue with capacity
        ''' for the 100-item limit and an empty dictionary.
        ''' </summary>
        Private Sub New()
            moCalculationTimer.Start()
            AddHandler GlobalCore.Host.MarketData.MarketRFQ, AddressOf MarketData_MarketRFQ
            mStrategies = New Queue(Of KeyValuePair(Of String, StrategyItem))(MaxRFQStrategies)
            mDictionary = New Dictionary(Of String, StrategyItem)()
        End Sub

        ''' <summary>
        ''' The flag makes repeated calls do nothing. A first call detaches from RFQ notifications,
        ''' removes every item, raising StrategyRemoved for each, and then stops and disposes the
        ''' shared timer.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed Then
                mbIsDisposed = True
                If HasInstance Then
                    RemoveHandler GlobalCore.Host.MarketData.MarketRFQ, AddressOf MarketData_MarketRFQ
                    RemoveAll()
                    If moCalculationTimer IsNot Nothing Then
                        moCalculationTimer.Stop()
                        moCalculationTimer.Dispose()
                    End If
                End If
            End If
        End Sub


        ''' <summary>
        ''' This and the next two handlers turn an item's events into StrategyUpdated carrying that
        ''' item's ID; any exception is traced rather than passed back to the item.
        ''' </summary>
        Private Sub StrategyItem_CalculationUpdate(sender As Object, e As EventArgs)
            Try
                Dim strategy As StrategyItem = CType(sender, StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(strategy.StrategyID))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub
        Private Sub StrategyItem_Loaded(sender As Object, e As EventArgs)
            Try
                Dim strategy As StrategyItem = CType(sender, StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(strategy.StrategyID))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        Private Sub StrategyItem_StrategyMarketDepthUpdate(sender As Object, poDepth As APIPlus.MarketDepth)
            Try
                Dim strategy As StrategyItem = CType(sender, StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(strategy.StrategyID))
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub


        ''' <summary>
        ''' Non-option contract types are ignored. Markets are matched by reference with Is, so only
        ''' the same Market object counts as a repeat. On a repeat, the first match gets the RFQ
        ''' time as its display timestamp and is initialised again; it is not added twice.
        ''' </summary>
        Private Sub MarketData_MarketRFQ(poMarket As APIPlus.Market, penBuySell As BuySell, piVolume As Integer, psID As String, pdTime As Date)
            Try
                If OptionsMath.Util.Modeling.GetFutureOption(poMarket.ContractType) = OptionsMath.FutureOptionType.OPTION Then
                    Dim strategyitem As StrategyItem = Nothing
                    Dim filteredlist = mDictionary.Values.Where(Function(s) s.Market Is poMarket)
                    If filteredlist IsNot Nothing AndAlso filteredlist.Count > 0 Then
                        strategyitem = filteredlist(0)
                        strategyitem.DateTimeCreatedDisplay = String.Format("{0:MM/dd/yy HH:mm:ss}", pdTime)
                        strategyitem.Init(moCalculationTimer, (Not mbSubscriptionRequired))
                    Else
                        strategyitem = StrategyItem.FromMarket(poMarket)
                        AddStrategyItem(strategyitem)
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' The full check runs before Enqueue, so the count never exceeds 100; for example, with
        ''' 100 items held, the 101st new market evicts the earliest arrival. Its handlers are
        ''' detached before StrategyRemoved and Dispose, so nothing it raises afterwards reaches
        ''' this collection.
        ''' </summary>
        Private Sub AddStrategyItem(strategyitem As StrategyItem)
            Try
                If strategyitem IsNot Nothing Then
                    Dim strategy As StrategyItem
                    If mStrategies.Count = MaxRFQStrategies Then
                        Dim removedstrategy As StrategyItem = mStrategies.Peek.Value
                        RemoveHandler removedstrategy.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                        RemoveHandler removedstrategy.Loaded, AddressOf StrategyItem_Loaded
                        RemoveHandler removedstrategy.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                        mStrategies.Dequeue()
                        RaiseEvent StrategyRemoved(Me, New StrategyUpdateEventArgs(removedstrategy.StrategyID))
                        removedstrategy.Dispose()
                    End If
                    strategy = Nothing
                    ' The object queued, hooked and initialised is the one CopyTo leaves in
                    ' strategy, not the argument itself.
                    strategyitem.CopyTo(strategy)
                    mStrategies.Enqueue(New KeyValuePair(Of String, StrategyItem)(strategy.StrategyID, strategy))
                    ' The dictionary is rebuilt before the handlers are attached and Init runs, so
                    ' a lookup by ID already finds the item when its events begin.
                    UpdateDictionary()
                    AddHandler strategy.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                    AddHandler strategy.Loaded, AddressOf StrategyItem_Loaded
                    AddHandler strategy.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                    strategy.Init(moCalculationTimer, (Not mbSubscriptionRequired))
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' Rebuilds the dictionary from scratch in queue order. If two queued items share an ID,
        ''' Add throws at the second; the exception is traced, and the dictionary keeps only the
        ''' entries added before it.
        ''' </summary>
        Private Sub UpdateDictionary()
            Try
                mDictionary.Clear()
                For Each de As KeyValuePair(Of String, StrategyItem) In mStrategies
                    mDictionary.Add(de.Key, de.Value)
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try

        End Sub


#Region "IStrategiesCollection"
        Public Event StrategyRemoved As IStrategiesCollection.StrategyRemovedEventHandler Implements IStrategiesCollection.StrategyRemoved
        Public Event StrategyUpdated As IStrategiesCollection.StrategyUpdatedEventHandler Implements IStrategiesCollection.StrategyUpdated
        Public Event StrategyCheckSubscription As IStrategiesCollection.StrategyCheckSubscriptionEventHandler Implements IStrategiesCollection.StrategyCheckSubscription

        Public ReadOnly Property CalculationTimer As OptionSheet.CalculationTimer
            Get
                Return moCalculationTimer
            End Get
        End Property

        ''' <summary>
        ''' Returns the dictionary's live value collection, so callers see the contents as of the
        ''' latest rebuild.
        ''' </summary>
        Public ReadOnly Property Items As IEnumerable(Of StrategyItem)
            Get
                Return mDictionary.Values
            End Get
        End Property

        ''' <summary>
        ''' The pass count is fixed from the starting size, and each pass takes the oldest item. The
        ''' dictionary is rebuilt before disposal, so lookups stop finding the item before
        ''' StrategyRemoved fires with the ID captured earlier. An exception ends the loop and
        ''' leaves the remaining items in place.
        ''' </summary>
        Public Sub RemoveAll() Implements IStrategiesCollection.RemoveAll
            Try
                Dim l As Integer = mStrategies.Count
                For i As Integer = 1 To l
                    Dim strategy As StrategyItem = mStrategies.Peek.Value
                    Dim strategyid As String = strategy.StrategyID
                    RemoveHandler strategy.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                    RemoveHandler strategy.Loaded, AddressOf StrategyItem_Loaded
                    RemoveHandler strategy.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                    mStrategies.Dequeue()
                    UpdateDictionary()
                    strategy.Dispose()
                    RaiseEvent StrategyRemoved(Me, New StrategyUpdateEventArgs(strategyid))
                Next
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

        ''' <summary>
        ''' On a miss the out parameter is set to Nothing, so callers never receive a stale
        ''' reference.
        ''' </summary>
        Public Function TryGetStrategy(strategyid As String, ByRef strategy As StrategyItem) As Boolean Implements IStrategiesCollection.TryGetStrategy
            Dim bResult As Boolean = False
            If mDictionary.TryGetValue(strategyid, strategy) Then
                bResult = True
            Else
                strategy = Nothing
            End If
            Return bResult
        End Function

        ''' <summary>
        ''' Acts only when not disposed and when the requested value differs from the current one;
        ''' for example, a second Subscribe(True) does nothing. StrategyCheckSubscription is raised
        ''' only when switching off, before the flag changes and before any item is unsubscribed.
        ''' </summary>
        Public Sub Subscribe(bSubscriptionRequired As Boolean) Implements IStrategiesCollection.Subscribe
            Try
                If Not mbIsDisposed Then
                    If mbSubscriptionRequired <> bSubscriptionRequired Then
                        If Not bSubscriptionRequired Then
                            RaiseEvent StrategyCheckSubscription(Me, bSubscriptionRequired)
                        End If
                        mbSubscriptionRequired = bSubscriptionRequired
                        For Each strategy As StrategyItem In mDictionary.Values
                            If mbSubscriptionRequired Then
                                strategy.Subscribe()
                            Else
                                strategy.Unsubscribe()
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                TraceException(TraceLevel.Error, ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
