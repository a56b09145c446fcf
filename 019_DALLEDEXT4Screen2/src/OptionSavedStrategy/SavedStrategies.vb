' Keeps one shared, ID-keyed set of saved option strategies and turns each strategy's calculation,
' loaded and market-depth events into a single StrategyUpdated event. AddStrategyItem stores a
' copy of the strategy, wires its events and initialises it against the shared calculation timer.
' LoadSettings rebuilds strategies from SavedStrategies/Strategy/Leg XML once the legs' contracts
' are loaded, and SaveSettings writes the current set back in the same shape; both hold the same
' lock. Subscribe switches market-data subscription for every held strategy, and its flag also
' decides how strategies added later are initialised.
Option Strict On
Option Explicit On

Imports System.Xml

Imports DALLEDEX.APIPlus
Imports DALLEDEX.OptionsMath

Namespace OptionSavedStrategy


    ''' <summary>
    ''' Carries the ID of a strategy that was updated or removed. SavedStrategies raises it through
    ''' StrategyUpdated and StrategyRemoved.
    ''' </summary>
    Public Class StrategyUpdateEventArgs : Inherits EventArgs
        Private mstrStrategyID As String
        Friend Sub New(ByVal strategyid As String)
            mstrStrategyID = strategyid
        End Sub
        Friend ReadOnly Property StrategyID() As String
            Get
                Return mstrStrategyID
            End Get
        End Property

    End Class

    Friend Class SavedStrategies
        Implements IStrategiesCollection, ISettings, IDisposable

        ''' <summary>
        ''' Holds copies made in AddStrategyItem, not the caller's objects, with one entry per
        ''' StrategyID. Adding an ID that is already present disposes the old entry and replaces it.
        ''' </summary>
        Private mStrategies As Dictionary(Of String, DALLEDEX.T4Screen2.OptionStrategies.StrategyItem)
        Private mSyncController As New SyncController("SavedStrategies.Monitor_Setttings")
        ''' <summary>
        ''' Every strategy gets this one timer through Init, and the CalculationTimer property
        ''' exposes it.
        ''' </summary>
        Private moCalculationTimer As New OptionSheet.CalculationTimer(Settings.SharedSettingsHost.Instance.OptionsGlobalSettings.StrategyCalculationTimer)
        Private mbIsDisposed As Boolean = False

        ''' <summary>
        ''' Built eagerly by the shared constructor, so the first use of the class creates the
        ''' collection and starts its timer.
        ''' </summary>
        Public Shared ReadOnly Instance As SavedStrategies
        Shared Sub New()
            Instance = New SavedStrategies()

        End Sub
        Public Shared ReadOnly Property HasInstance() As Boolean
            Get
                If Instance Is Nothing = False Then Return True
                Return False
            End Get

        End Property

        ''' <summary>
        ''' The timer starts before any strategy exists, so strategies added later join a timer that
        ''' is already running.
        ''' </summary>
        Private Sub New()
            moCalculationTimer.Start()
            mStrategies = New Dictionary(Of String, DALLEDEX.T4Screen2.OptionStrategies.StrategyItem)
        End Sub



        ''' <summary>
        ''' A second call does nothing because of mbIsDisposed. Only the timer is stopped and
        ''' released; held strategies and their handlers stay as they are. Once disposed, Subscribe
        ''' also does nothing.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Not mbIsDisposed = True Then
                mbIsDisposed = True
                If SavedStrategies.HasInstance = True Then
                    If moCalculationTimer IsNot Nothing Then
                        moCalculationTimer.Stop()
                        moCalculationTimer.Dispose()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Forwards the event with the strategy as sender. If the sender is not a StrategyItem, the
        ''' cast fails, the exception is traced and no event is raised.
        ''' </summary>
        Private Sub StrategyItem_CalculationUpdate(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                Dim oStrategy As OptionStrategies.StrategyItem = CType(sender, OptionStrategies.StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(oStrategy.StrategyID))
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Depth changes raise the same StrategyUpdated event as calculation updates, so listeners
        ''' cannot tell the two apart.
        ''' </summary>
        Private Sub StrategyItem_StrategyMarketDepthUpdate(ByVal sender As Object, ByVal poDepth As APIPlus.MarketDepth)
            'this is here to prevent the calculation optimization code
            Try
                Dim oStrategy As OptionStrategies.StrategyItem = CType(sender, OptionStrategies.StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(oStrategy.StrategyID))
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        Private Sub StrategyItem_Loaded(ByVal sender As Object, ByVal e As System.EventArgs)
            Try
                Dim oStrategy As OptionStrategies.StrategyItem = CType(sender, OptionStrategies.StrategyItem)
                RaiseEvent StrategyUpdated(sender, New StrategyUpdateEventArgs(oStrategy.StrategyID))
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' Returns without doing anything unless InRoleANTS1 is set. Otherwise the strategy is
        ''' copied, and only the copy is stored and wired. Unless PreserveOrginalDateTime is True,
        ''' its creation time is set to now in month/day/two-digit-year 24-hour format. Any
        ''' exception is traced, not thrown.
        ''' </summary>
        Public Sub AddStrategyItem(ByVal strategyitem As DALLEDEX.T4Screen2.OptionStrategies.StrategyItem, Optional ByVal PreserveOrginalDateTime As Boolean = False)
            Try
                If modMain.GlobalCore.Host.UserData.InRoleANTS1 = False Then Return

                If strategyitem Is Nothing = False Then
                    Dim newstrategyitem As OptionStrategies.StrategyItem = Nothing
                    ' newstrategyitem starts as Nothing, and everything below relies on CopyTo
                    ' assigning it.
                    strategyitem.CopyTo(newstrategyitem)

                    If PreserveOrginalDateTime = False Then newstrategyitem.DateTimeCreatedDisplay = String.Format("{0:MM/dd/yy HH:mm:ss}", HighResolutionDateTime.Now)

                    Dim oSavedStrategy As OptionStrategies.StrategyItem = Nothing
                    ' A strategy with the same ID is unhooked and disposed before it is
                    ' overwritten. Without this it could keep raising StrategyUpdated under an ID
                    ' that now belongs to the new copy.
                    If mStrategies.TryGetValue(newstrategyitem.StrategyID, oSavedStrategy) = True Then
                        'clean up the old strategy
                        RemoveHandler oSavedStrategy.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                        RemoveHandler oSavedStrategy.Loaded, AddressOf StrategyItem_Loaded
                        RemoveHandler oSavedStrategy.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                        oSavedStrategy.Dispose()

                    End If

                    ' Assigning through Item adds a new key or overwrites an existing one, so a
                    ' duplicate ID never throws the way Dictionary.Add would.
                    mStrategies.Item(newstrategyitem.StrategyID) = newstrategyitem

                    ' Handlers are attached before Init, so events raised from Init onward reach
                    ' listeners.
                    AddHandler newstrategyitem.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                    AddHandler newstrategyitem.Loaded, AddressOf StrategyItem_Loaded
                    AddHandler newstrategyitem.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                    ' The second argument is True while subscription is not required and False
                    ' once Subscribe(True) has run. Subscribe passes False itself when it
                    ' initialises strategies that are not loaded yet.
                    newstrategyitem.Init(Me.moCalculationTimer, Not mbSubscriptionRequired)
                End If
            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' An unknown ID changes nothing and raises no event. For a known ID, handlers are detached
        ''' and the entry is removed before disposal. StrategyRemoved then fires with this
        ''' collection as sender, unlike StrategyUpdated, whose sender is the strategy.
        ''' </summary>
        Public Sub RemoveStrategyItem(ByVal strategyid As String)
            Try
                Dim oSavedStrategy As OptionStrategies.StrategyItem = Nothing
                If mStrategies.TryGetValue(strategyid, oSavedStrategy) = True Then
                    'clean up the old strategy
                    RemoveHandler oSavedStrategy.CalculationUpdate, AddressOf StrategyItem_CalculationUpdate
                    RemoveHandler oSavedStrategy.Loaded, AddressOf StrategyItem_Loaded
                    RemoveHandler oSavedStrategy.StrategyMarketDepthUpdate, AddressOf StrategyItem_StrategyMarketDepthUpdate
                    mStrategies.Remove(strategyid)
                    oSavedStrategy.Dispose()

                    RaiseEvent StrategyRemoved(Me, New StrategyUpdateEventArgs(strategyid))
                End If

            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try

        End Sub

        ''' <summary>
        ''' Uses the dictionary's default string comparison, which is ordinal and case-sensitive. A
        ''' Nothing ID throws, because there is no Try block here.
        ''' </summary>
        Public Function ContainsStrategy(ByVal strategyid As String) As Boolean
            Return mStrategies.ContainsKey(strategyid)

        End Function

        ''' <summary>
        ''' Does nothing for a Nothing node or a node without any Leg. Strategies are added through
        ''' AddStrategyItem with their saved creation time, so the role check and the replace-by-ID
        ''' rule apply, and strategies already held but absent from the XML are kept.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            mSyncController.EnterLock("SavedStrategies::LoadSettings")
            Try
                If poNode Is Nothing = False Then
                    ' The callback reads this deep copy after Load is called, so later changes to
                    ' the caller's XML, such as SaveSettings removing SavedStrategies nodes,
                    ' cannot affect what it rebuilds.
                    Dim oSettingsNodecopy As XmlNode = poNode.CloneNode(True)
                    ' This query only confirms that at least one leg exists and gathers the leg
                    ' nodes whose contracts must be loaded first.
                    Dim xmlnodes As XmlNodeList = oSettingsNodecopy.SelectNodes("descendant-or-self::SavedStrategies/Strategy/Leg")
                    If xmlnodes Is Nothing = False Then
                        If xmlnodes.Count > 0 Then
                            Dim contractlistmarketsloader As New APIPlus.ContractListMarketsLoader(
                                    Sub(contractlist As List(Of Contract))
                                        ' The loaded contract list goes unused; each leg's
                                        ' contract is looked up again through MarketData by its
                                        ' saved IDs.
                                        Dim xmlnodes2 As XmlNodeList = oSettingsNodecopy.SelectNodes("descendant-or-self::SavedStrategies/Strategy")

                                        If xmlnodes2 IsNot Nothing Then
                                            For Each node As XmlNode In xmlnodes2
                                                If node.HasChildNodes = True Then

                                                    Dim strategyid As String = modGlobal.GetAttribute(node, "StrategyID", "")
                                                    ' A strategy with a blank or missing StrategyID is
                                                    ' skipped entirely.
                                                    If String.IsNullOrWhiteSpace(strategyid) = True Then Continue For
                                                    Dim datetimecreated As String = modGlobal.GetAttribute(node, "DateTimeCreated", "")

                                                    Dim leglist As XmlNodeList = node.SelectNodes("descendant-or-self::Leg")
                                                    Dim strategyleglist As New List(Of OptionStrategies.StrategyLegBase)
                                                    If leglist IsNot Nothing Then
                                                        For Each legnode As XmlNode In leglist
                                                            Dim exchangeid As String = modGlobal.GetAttribute(legnode, "ExchangeID", "")
                                                            Dim contractid As String = modGlobal.GetAttribute(legnode, "ContractID", "")
                                                            Dim marketid As String = modGlobal.GetAttribute(legnode, "MarketID", "")
                                                            ' A leg whose contract or market cannot be found is
                                                            ' dropped silently, and its strategy keeps whatever
                                                            ' legs remain.
                                                            Dim legcontract As Contract = modMain.GlobalCore.Host.MarketData.GetContract(exchangeid, contractid)
                                                            If legcontract Is Nothing = False Then
                                                                Dim legmarket As Market = legcontract.Markets(marketid)
                                                                If legmarket Is Nothing = False Then
                                                                    Dim seriesid As String = modGlobal.GetAttribute(legnode, "SeriesID", "")

                                                                    Dim legbuysell As BuySell
                                                                    ' These values are written as integer strings, which
                                                                    ' Enum.TryParse accepts; for example "1" parses to
                                                                    ' the BuySell member whose value is 1. A failed
                                                                    ' parse leaves the default: value 0 for the enums
                                                                    ' and a quantity of 0.
                                                                    [Enum].TryParse(Of BuySell)(modGlobal.GetAttribute(legnode, "BuySell", ""), legbuysell)
                                                                    Dim quantity As Integer
                                                                    Integer.TryParse(modGlobal.GetAttribute(legnode, "Quantity", ""), quantity)
                                                                    Dim futurepricescope As FuturesPriceCalculationScopeType
                                                                    ' CStr of the enum gives its numeric string, so a
                                                                    ' missing attribute falls back to
                                                                    ' RelativeToSelectedDate.
                                                                    [Enum].TryParse(Of FuturesPriceCalculationScopeType)(modGlobal.GetAttribute(legnode, "FuturePriceScope", CStr(FuturesPriceCalculationScopeType.RelativeToSelectedDate)), futurepricescope)
                                                                    Dim legprice As Nullable(Of Price) = Price.FromInvariant(modGlobal.GetAttribute(legnode, "LegPrice", ""))
                                                                    ' LegDelta stays as the raw saved string.
                                                                    Dim legdelta As String = modGlobal.GetAttribute(legnode, "LegDelta", "")

                                                                    ' Only futures legs receive the saved LegPrice and
                                                                    ' LegDelta. Option legs ignore both, and markets of
                                                                    ' any other contract type add no leg. The saved
                                                                    ' LegType attribute is never read; the market's
                                                                    ' ContractType decides.
                                                                    If legmarket.ContractType = ContractType.Future Then
                                                                        strategyleglist.Add(New OptionStrategies.StrategyFutureLeg(
                                                                            legmarket,
                                                                            legbuysell,
                                                                            quantity,
                                                                            futurepricescope,
                                                                            legprice,
                                                                            legdelta))

                                                                    ElseIf legmarket.ContractType = ContractType.CallOption OrElse legmarket.ContractType = ContractType.PutOption Then
                                                                        strategyleglist.Add(New OptionStrategies.StrategyOptionLeg(
                                                                            legmarket,
                                                                            legbuysell,
                                                                            quantity,
                                                                            futurepricescope))
                                                                    End If
                                                                End If
                                                            End If
                                                        Next legnode
                                                    End If

                                                    ' A strategy left with no usable legs is not
                                                    ' created.
                                                    If strategyleglist.Count > 0 Then
                                                        Dim strategy As New OptionStrategies.StrategyItem(strategyid, datetimecreated)
                                                        strategy.AddLegs(strategyleglist)
                                                        AddStrategyItem(strategy, True)
                                                    End If
                                                End If
                                            Next node
                                        End If
                                    End Sub)

                            ' Each leg node is offered to TryGetContractExpirySettings, and only
                            ' nodes it accepts add a contract to the loader.
                            For Each expirynode As XmlNode In xmlnodes
                                Dim expiry As Options.ContractExpirySettings = Nothing
                                If Options.Util.TryGetContractExpirySettings(expirynode, expiry) = True Then
                                    contractlistmarketsloader.Add(expiry.Contract)
                                End If
                            Next
                            ' Load is called while the LoadSettings lock is still held.
                            contractlistmarketsloader.Load()

                        End If
                    End If
                End If


            Catch ex As System.Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                mSyncController.ExitLock("SavedStrategies::LoadSettings")
            End Try

        End Sub

        ''' <summary>
        ''' First removes every SavedStrategies element below poNode (other than poNode itself), so
        ''' repeated saves do not pile up. It then writes one Strategy element per held strategy
        ''' with its legs, and appends the new container only if it is not empty. Exceptions are
        ''' traced and the lock is always released.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings

            mSyncController.EnterLock("SavedStrategies::SaveSettings")
            Try
                If poNode Is Nothing = False Then
                    Dim xmlnodes As XmlNodeList = poNode.SelectNodes("descendant-or-self::SavedStrategies")

                    Dim node As XmlNode
                    For Each node In xmlnodes
                        If node IsNot poNode Then node.ParentNode.RemoveChild(node)
                    Next
                    ' A document has no OwnerDocument, so in that case poNode is cast to
                    ' XmlDocument to create elements. Any other node without an owner makes the
                    ' cast fail, and that exception is only traced.
                    If poNode.OwnerDocument Is Nothing Then
                        node = CType(poNode, XmlDocument).CreateElement("SavedStrategies")
                    Else
                        node = poNode.OwnerDocument.CreateElement("SavedStrategies")
                    End If

                    ' A strategy with no legs still produces an empty Strategy element.
                    For Each strategy As OptionStrategies.StrategyItem In mStrategies.Values
                        Dim stratnode As XmlNode
                        If poNode.OwnerDocument Is Nothing Then
                            stratnode = CType(poNode, XmlDocument).CreateElement("Strategy")
                        Else
                            stratnode = poNode.OwnerDocument.CreateElement("Strategy")
                        End If
                        node.AppendChild(stratnode)
                        Call modGlobal.SaveAttribute(stratnode, "Name", strategy.Name)
                        Call modGlobal.SaveAttribute(stratnode, "DateTimeCreated", strategy.DateTimeCreatedDisplay)
                        Call modGlobal.SaveAttribute(stratnode, "StrategyID", strategy.StrategyID)

                        For Each leg As OptionStrategies.StrategyLegBase In strategy.Legs
                            Dim legnode As XmlNode = stratnode.OwnerDocument.CreateElement("Leg")
                            Call modGlobal.SaveAttribute(legnode, "ExchangeID", leg.Market.Contract.ExchangeID)
                            Call modGlobal.SaveAttribute(legnode, "ContractID", leg.Market.Contract.ContractID)
                            Call modGlobal.SaveAttribute(legnode, "MarketID", leg.MarketID)
                            ' Enums are written as integer strings. Quantity comes from leg.Ratio,
                            ' and LoadSettings reads it back as the leg quantity.
                            Call modGlobal.SaveAttribute(legnode, "BuySell", CStr(CInt(leg.BuySell)))
                            Call modGlobal.SaveAttribute(legnode, "Quantity", CStr(leg.Ratio))
                            Call modGlobal.SaveAttribute(legnode, "FuturePriceScope", CStr(CInt(leg.FuturesPriceScope)))
                            Call modGlobal.SaveAttribute(legnode, "LegPrice", Price.ToInvariant(leg.LegPrice))
                            Call modGlobal.SaveAttribute(legnode, "LegDelta", leg.LegDelta)
                            Call modGlobal.SaveAttribute(legnode, "LegType", CStr(CInt(leg.FutureOptionType)))
                            stratnode.AppendChild(legnode)
                        Next leg
                    Next strategy

                    ' When IsEmptyXMLElement reports the container as empty, nothing is appended.
                    ' Because older containers were already removed, the node is then left with no
                    ' SavedStrategies element at all.
                    If modGlobal.IsEmptyXMLElement(node) = False Then
                        poNode.AppendChild(node)
                    End If
                End If

            Catch ex As Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            Finally
                mSyncController.ExitLock("SavedStrategies::SaveSettings")
            End Try
        End Sub

        Public Event StrategyRemoved As IStrategiesCollection.StrategyRemovedEventHandler Implements IStrategiesCollection.StrategyRemoved
        Public Event StrategyUpdated As IStrategiesCollection.StrategyUpdatedEventHandler Implements IStrategiesCollection.StrategyUpdated
        ''' <summary>
        ''' Raised only when Subscribe switches the requirement off, with False as its argument.
        ''' </summary>
        Public Event StrategyCheckSubscription As IStrategiesCollection.StrategyCheckSubscriptionEventHandler Implements IStrategiesCollection.StrategyCheckSubscription

        Public ReadOnly Property CalculationTimer() As OptionSheet.CalculationTimer
            Get
                Return moCalculationTimer
            End Get
        End Property
        ''' <summary>
        ''' Returns the dictionary's live value collection, not a snapshot. Adding or removing a
        ''' strategy while a caller enumerates it invalidates the enumeration.
        ''' </summary>
        Public ReadOnly Property Items() As IEnumerable(Of OptionStrategies.StrategyItem)
            Get
                Return Me.mStrategies.Values
            End Get
        End Property
        ''' <summary>
        ''' IDs are copied into a separate dictionary first, because RemoveStrategyItem changes
        ''' mStrategies and that would break a loop over its values. StrategyRemoved fires once per
        ''' strategy.
        ''' </summary>
        Public Sub RemoveAll() Implements IStrategiesCollection.RemoveAll
            Try
                Dim dictstrategyid As New Dictionary(Of String, OptionStrategies.StrategyItem)
                For Each item As OptionStrategies.StrategyItem In Me.mStrategies.Values
                    dictstrategyid.Add(item.StrategyID, item)
                Next item
                For Each strategyid As String In dictstrategyid.Keys
                    Me.RemoveStrategyItem(strategyid)

                Next strategyid
            Catch ex As System.Exception
                Call modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

        ''' <summary>
        ''' On a miss the ByRef strategy is set to Nothing and the function returns False.
        ''' </summary>
        Public Function TryGetStrategy(ByVal strategyid As String, ByRef strategy As OptionStrategies.StrategyItem) As Boolean Implements IStrategiesCollection.TryGetStrategy
            Dim blnret As Boolean = False

            If mStrategies.TryGetValue(strategyid, strategy) = True Then
                blnret = True
            Else
                strategy = Nothing
            End If

            Return blnret

        End Function

        ''' <summary>
        ''' Starts as False, so strategies added before the first Subscribe(True) are initialised
        ''' with True as Init's second argument.
        ''' </summary>
        Private mbSubscriptionRequired As Boolean = False
        ''' <summary>
        ''' Does nothing after Dispose or when the requested state equals the current one. When
        ''' switching off, StrategyCheckSubscription fires before the flag changes and before any
        ''' strategy unsubscribes. When switching on, loaded strategies subscribe, and strategies
        ''' that are not loaded are initialised again with False.
        ''' </summary>
        Public Sub Subscribe(bSubscriptionRequired As Boolean) Implements IStrategiesCollection.Subscribe
            Try
                If mbIsDisposed = False Then
                    If mbSubscriptionRequired <> bSubscriptionRequired Then
                        If bSubscriptionRequired = False Then
                            RaiseEvent StrategyCheckSubscription(Me, bSubscriptionRequired) 'check with open position grid
                        End If

                        mbSubscriptionRequired = bSubscriptionRequired

                        For Each o As OptionStrategies.StrategyItem In mStrategies.Values
                            If mbSubscriptionRequired = True Then
                                If o.IsLoaded = True Then
                                    o.Subscribe()
                                Else
                                    o.Init(Me.moCalculationTimer, False)
                                End If
                            Else
                                o.Unsubscribe()
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                modTrace.TraceException(TraceLevel.Error, ex, "", "")
            End Try
        End Sub

    End Class

End Namespace
