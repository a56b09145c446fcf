' Defines the abstract base for an order being built or revised, holding the shared fields
' (account, user, volume, prices, activation, display sizes) and checking them against the order's
' market before submission. Derived classes supply side, price type, time type, tags and live
' exchange state. Validate fills ValidationMessages with blocking errors and
' ValidationWarningMessages with warnings, and IsValid reruns it on each read. While price
' checking or revise-to-market checking is on, the object subscribes to the market's depth and, on
' every depth update, re-evaluates whether the limit would fill or the stop would trigger at once,
' raising change events. mbChanged and the activation's own Changed flag together mark unsent
' edits until ResetChangedFlag clears them.
Imports T4.Api

Public MustInherit Class OrderAction
    Implements IDisposable

    ''' <summary>
    ''' Host passed in at construction and kept for derived classes; nothing in this class reads it.
    ''' </summary>
    Protected ReadOnly moHost As Host
#Region "Attributes"

    ''' <summary>
    ''' Order-shape members that derived classes must supply. Validation, summaries and the dynamic
    ''' checks read BuySell and PriceType through these overrides, so they must return current
    ''' values.
    ''' </summary>
    Public MustOverride Property BuySell() As BuySell
    Public MustOverride Property PriceType() As PriceType
    Public MustOverride Property TimeType() As TimeType

    Public MustOverride Property OpenClose() As OpenClose

    Public MustOverride Property Tag() As String
    Public MustOverride Property TagRelationID() As String
    Public MustOverride Property PrimaryUser() As Boolean
    Public MustOverride ReadOnly Property IsWorking() As Boolean

    Public MustOverride ReadOnly Property IsHeld() As Boolean

    ''' <summary>
    ''' Starts True, so a newly built action counts as changed until ResetChangedFlag runs. Each
    ''' setter below sets it only when the value really differs, and the dynamic checks set it when
    ''' a derived state flips.
    ''' </summary>
    Protected mbChanged As Boolean = True
    Public MustOverride ReadOnly Property UniqueID() As String
    Public MustOverride ReadOnly Property ExchangeOrderID() As String
    Public MustOverride ReadOnly Property OrderLink() As OrderLink
    Public MustOverride ReadOnly Property TotalFillVolume() As Integer

    ''' <summary>
    ''' Raised by DynamicLimitPriceCheck and DynamicStopPriceCheck when the instant-fill or
    ''' instant-trigger state flips, but only while price checking is on.
    ''' </summary>
    Public Event InstantFillChanged(ByVal poOrderAction As OrderAction)
    Public Event InstantTriggerChanged(ByVal poOrderAction As OrderAction)
    Public Event ReviseToMarketPriceChanged(ByVal poOrderAction As OrderAction)
    ''' <summary>
    ''' Public so code outside the class can raise ReviseToMarketPriceChanged as well.
    ''' DynamicReviseToMarketPriceCheck raises the same event directly.
    ''' </summary>
    Public Sub RaiseReviseToMarketPriceChanged(ByVal poOrderAction As OrderAction)
        RaiseEvent ReviseToMarketPriceChanged(poOrderAction)
    End Sub

    ''' <summary>
    ''' Cleared and refilled on every Validate call. ValidationMessages holds the errors that make
    ''' IsValid false, and ValidationWarningMessages holds the instant-fill warnings that do not.
    ''' </summary>
    Public ReadOnly ValidationMessages As New ValidationMessageList
    Public ReadOnly ValidationWarningMessages As New ValidationMessageList

    ''' <summary>
    ''' Random GUID string created in the constructor, so it is unique to this object rather than to
    ''' any exchange order.
    ''' </summary>
    Public ReadOnly Property ID() As String
        Get
            Return mstrID
        End Get
    End Property
    Public ReadOnly Property Market() As Market
        Get
            Return moMarket
        End Get
    End Property

    ''' <summary>
    ''' Cached result of the last DynamicLimitPriceCheck. It is updated even when price checking is
    ''' off, but the event and change flag fire only when checking is on.
    ''' </summary>
    Public ReadOnly Property IsInstantFill() As Boolean
        Get
            Return mblnIsInstantFill
        End Get
    End Property
    Public ReadOnly Property IsInstantTrigger() As Boolean
        Get
            Return mblnIsInstantTrigger
        End Get
    End Property

    ''' <summary>
    ''' Not a plain getter: each read runs Validate, which clears and rebuilds both message lists.
    ''' Read it only when refreshed messages are wanted.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return Validate(OrderLink)
        End Get
    End Property

    Public Property Account() As Account
        Get
            Return moAccount
        End Get
        Set(ByVal Value As Account)
            If moAccount Is Value Then
                Return
            End If
            moAccount = Value
            mbChanged = True
        End Set
    End Property
    Public Property User() As User
        Get
            Return moUser
        End Get
        Set(ByVal Value As User)
            If moUser Is Value Then
                Return
            End If
            moUser = Value
            mbChanged = True
        End Set
    End Property

    Public Property Volume() As Integer
        Get
            Return miVolume
        End Get
        Set(ByVal Value As Integer)
            If miVolume = Value Then
                Return
            End If
            miVolume = Value
            mbChanged = True
        End Set
    End Property

    Public Property MaxShow() As Integer
        Get
            Return miMaxShow
        End Get
        Set(ByVal Value As Integer)
            If miMaxShow = Value Then
                Return
            End If
            miMaxShow = Value
            mbChanged = True
        End Set
    End Property

    Public Property MaxVolume() As Integer
        Get
            Return miMaxVolume
        End Get
        Set(value As Integer)
            If miMaxVolume = value Then
                Return
            End If
            miMaxVolume = value
            mbChanged = True
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so Nothing means no limit price. Validate treats Nothing versus a value as the
    ''' rule for each price type.
    ''' </summary>
    Public Property LimitPrice() As Price?
        Get
            Return moLimitPrice
        End Get
        Set(ByVal Value As Price?)
            ' Nullable Equals is true when both are Nothing, so clearing an already empty price is
            ' a no-op.
            If moLimitPrice.Equals(Value) Then
                Return
            End If
            moLimitPrice = Value

            ' Re-runs the instant-fill check immediately, so IsInstantFill reflects the new price
            ' without waiting for the next depth update.
            If mblnPriceChecking Then DynamicLimitPriceCheck()

            mbChanged = True
        End Set
    End Property
    Public Property StopPrice() As Price?
        Get
            Return moStopPrice
        End Get
        Set(ByVal Value As Price?)
            If moStopPrice.Equals(Value) Then
                Return
            End If
            moStopPrice = Value

            ' Same as for LimitPrice: the instant-trigger state is recomputed against current
            ' market data as soon as the stop price changes.
            If mblnPriceChecking Then DynamicStopPriceCheck()

            mbChanged = True
        End Set
    End Property
    Public Property TrailPrice() As Price?
        Get
            Return moTrailPrice
        End Get
        Set(ByVal Value As Price?)
            If moTrailPrice.Equals(Value) Then
                Return
            End If
            moTrailPrice = Value
            mbChanged = True
        End Set
    End Property
    Public Property Activation() As Activation
        Get
            Return moActivation
        End Get
        Set(ByVal Value As Activation)
            If moActivation Is Value Then
                Return
            End If
            ' Nothing is replaced by a fresh Activation for the market, so moActivation stays
            ' non-null for HasChanged, ResetChangedFlag and Validate, which dereference it. Only
            ' after Dispose has cleared the market can Nothing be stored.
            If Value Is Nothing AndAlso moMarket IsNot Nothing Then
                moActivation = New Activation(moMarket)
            Else
                moActivation = Value
            End If
            mbChanged = True
        End Set
    End Property

    ''' <summary>
    ''' IsStop and IsLimit cover disjoint price-type sets. OnMarketDepthUpdate relies on this to run
    ''' at most one dynamic check per update.
    ''' </summary>
    Public ReadOnly Property IsStop() As Boolean
        Get
            Select Case PriceType
                Case PriceType.StopLimit, PriceType.StopMarket, PriceType.StopSameLimit
                    Return True
            End Select
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Includes MarketIfTouched, Hit and Join. Hit and Join carry no limit price under Validate, so
    ''' DynamicLimitPriceCheck finds LimitPrice Nothing and reports no instant fill for them.
    ''' </summary>
    Public ReadOnly Property IsLimit() As Boolean
        Get
            Select Case PriceType
                Case PriceType.Limit, PriceType.MarketIfTouched, PriceType.Hit, PriceType.Join
                    Return True
            End Select
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Builds a new OrderPosition for the market returned by GetMarketByOrder on every read.
    ''' Returns an empty string when that position is empty or the order is not working, otherwise
    ''' the number of orders ahead in the queue.
    ''' </summary>
    Public ReadOnly Property PIQOrders() As String
        Get
            Dim oPosition As OrderPosition = New OrderPosition(Me, Market.GetMarketByOrder)
            If oPosition.IsEmpty OrElse IsWorking = False Then
                Return ""
            Else
                Return oPosition.OrdersAhead
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same as PIQOrders but returns the volume ahead of this order rather than the order count.
    ''' </summary>
    Public ReadOnly Property PIQContracts() As String
        Get
            Dim oPosition As OrderPosition = New OrderPosition(Me, Market.GetMarketByOrder)
            If oPosition.IsEmpty OrElse IsWorking = False Then
                Return ""
            Else
                Return oPosition.VolumeAhead
            End If
        End Get
    End Property
    ''' <summary>
    ''' Delegates to the shared Order formatter with raw prices plus fill volume, so the full
    ''' summary can include filled quantity.
    ''' </summary>
    Public Function GetFullOrderTypeSummary() As String
        Return Order.GetFullOrderTypeSummary(Me.Market, Me.BuySell, Me.PriceType, _
        Me.Volume, Me.LimitPrice, Me.StopPrice, Me.TimeType, Me.TotalFillVolume, Me.TrailPrice, Me.OrderLink, _
        Me.Activation, Me.MaxShow, Me.MaxVolume)
    End Function

    ''' <summary>
    ''' Unlike the full summary, converts limit, stop and trail prices to market display strings
    ''' first and omits side, volume and fills.
    ''' </summary>
    Public Function GetOrderTypeSummary() As String
        Return Order.GetOrderTypeSummary(Me.PriceType, _
        Me.TimeType, Price.ToDisplay(Me.Market, Me.LimitPrice), _
        Price.ToDisplay(Me.Market, Me.StopPrice), Me.OrderLink, Price.ToDisplay(Me.Market, Me.TrailPrice), Me.Activation, Me.MaxShow, Me.MaxVolume)
    End Function

    ''' <summary>
    ''' Turning this on starts depth checking and runs one revise-to-market price check right away,
    ''' so the has-price state matches the current book. Turning it off ends that checking, which
    ''' unsubscribes only when price checking is also off.
    ''' </summary>
    Public Property ReviseToMarket() As Boolean
        Get
            Return mblnReviseToMarket
        End Get
        Set(ByVal value As Boolean)
            If mblnReviseToMarket = value Then
                Return
            End If

            ' Marked changed before the side effects run. A change event raised inside
            ' DynamicReviseToMarketPriceCheck therefore finds the flag already set.
            mbChanged = True
            mblnReviseToMarket = value

            If mblnReviseToMarket Then
                BeginReviseToMarketChecking()
                DynamicReviseToMarketPriceCheck()
            Else
                EndReviseToMarketChecking()
            End If
        End Set
    End Property

#End Region

#Region "Private attributes"
    Private miVolume As Integer
    Private moLimitPrice As Price?
    Private moStopPrice As Price?
    Private moTrailPrice As Price?
    Private moActivation As Activation
    Private miMaxShow As Integer
    Private miMaxVolume As Integer

    Private moAccount As Account
    Private moMarket As Market
    Private mblnIsInstantFill As Boolean
    Private mblnIsInstantTrigger As Boolean
    Private mstrID As String
    ''' <summary>
    ''' True between BeginPriceChecking and EndPriceChecking. It makes the LimitPrice and StopPrice
    ''' setters re-check, and gates the instant fill and trigger events.
    ''' </summary>
    Private mblnPriceChecking As Boolean
    ''' <summary>
    ''' True while revise-to-market checking is on. Together with mblnPriceChecking it decides
    ''' whether a depth subscription is held.
    ''' </summary>
    Private blnReviseToMarketChecking As Boolean
    Private moUser As User
    ''' <summary>
    ''' Records whether this object's handlers and depth subscription are attached. It keeps
    ''' CheckSubscribe and CheckUnSubscribe from attaching twice or detaching what was never
    ''' attached.
    ''' </summary>
    Private mblnSubscribed As Boolean = False
    Private mblnReviseToMarket As Boolean
    ''' <summary>
    ''' Last known answer to whether the opposite side of the book has a price, and the baseline
    ''' DynamicReviseToMarketPriceCheck compares against to decide whether to raise its event.
    ''' </summary>
    Private mblnHasReviseToMarketPrice As Boolean = False
#End Region


#Region "Constructor"

    Protected Sub New(ByVal poHost As Host, ByVal poAccount As Account, ByVal poMarket As Market)
        moHost = poHost
        ' Assigned through the property, which leaves mbChanged True, unlike the market, which is
        ' written to the field directly.
        Account = poAccount
        moMarket = poMarket
        mstrID = Guid.NewGuid.ToString
        ' Every new action starts with an Activation bound to its market, so the
        ' activation-dependent checks never see Nothing on a fresh object.
        moActivation = New Activation(poMarket)
    End Sub

    ''' <summary>
    ''' Both checking flags are cleared before CheckUnSubscribe, because it detaches only when both
    ''' are off. The market is cleared afterwards, since the unsubscribe calls need it. A second
    ''' Dispose does nothing, because the market is then Nothing.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If moMarket IsNot Nothing Then
            blnReviseToMarketChecking = False
            mblnPriceChecking = False

            CheckUnSubscribe()
            moMarket = Nothing
        End If
    End Sub

#End Region

#Region "Change Methods"

    ''' <summary>
    ''' An order counts as changed if its own fields changed or if its activation reports changes.
    ''' Either one is enough.
    ''' </summary>
    Friend Overridable Function HasChanged() As Boolean
        Return mbChanged OrElse moActivation.Changed
    End Function

    ''' <summary>
    ''' Clears both flags together, so the next HasChanged reflects only edits made after this call.
    ''' </summary>
    Friend Overridable Sub ResetChangedFlag()
        mbChanged = False
        moActivation.Changed = False
    End Sub

#End Region


#Region "Validate"
    ''' <summary>
    ''' Validation For Custom Strategies
    ''' </summary>
    Private Function ValidateCustomStrategies(ByVal orderlink As OrderLink) As Boolean

        ValidationMessages.Clear()
        ValidationWarningMessages.Clear()
        ' Account and market validators are passed this object and may add their own entries to
        ' the lists cleared just above. They run first, so their messages come before the
        ' order-level ones.
        Account.Validate(Me)
        Market.Validate(Me)


        If miVolume <= 0 AndAlso PriceType <> PriceType.Flatten Then
            ValidationMessages.Add(ValidationMessage.ValidationType.Volume, ResourceManager.GetResourceString(Me.GetType, "Volume must be greater than zero"), ValidationMessage.ValidationLevelType.Exception)
        End If

        ' Only ImmediateAndCancel and Normal are checked against market support here. Other
        ' explicit time types pass without a support check.
        Select Case TimeType
            Case TimeType.ImmediateAndCancel
                If Market.IsOrderTypeSupported(OrderType.ImmediateAndCancel) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Immediate and Cancel orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case TimeType.Normal
                If Market.IsOrderTypeSupported(OrderType.Normal) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Normal Day orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case TimeType.NA
                ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "TimeType must be specified"), ValidationMessage.ValidationLevelType.Exception)
        End Select

        Select Case PriceType
            Case PriceType.Market
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)
            Case PriceType.Limit
                If moLimitPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Limit orders must have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ' An existing limit price is tested against the book. A likely instant fill
                    ' becomes a warning, not an error, so IsValid can still be true.
                    ValidationWarningMessages.Add(CheckLimitPrice)
                End If
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Limit orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.NA
                ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "PriceType must be specified"), ValidationMessage.ValidationLevelType.Exception)
        End Select

        ' Any activation type other than None is a blocking error for these markets.
        If moActivation.Type <> ActivationType.None Then
            ValidationMessages.Add(ValidationMessage.ValidationType.Activation, ResourceManager.GetResourceString(Me.GetType, "Activation orders are not allowed"), ValidationMessage.ValidationLevelType.Exception)
        End If
        Return (ValidationMessages.Count = 0)
    End Function



    ''' <summary>
    ''' Main validation. It routes "SYN" exchange markets to the reduced rules, otherwise clears
    ''' both lists and checks volume by activation and link, time type support, prices by price
    ''' type, MaxShow and finally the activation's own rules. Returns True only when no error was
    ''' added; warnings do not count.
    ''' </summary>
    Friend Overridable Function Validate(ByVal orderlink As OrderLink) As Boolean

        If Market.Exchange.ExchangeID = "SYN" Then
            Return ValidateCustomStrategies(orderlink)

        End If

        ValidationMessages.Clear()
        ValidationWarningMessages.Clear()
        Account.Validate(Me)
        Market.Validate(Me)

        ' Held activations on dependent links (OcoDependent, OtoFollow) must carry zero volume.
        ' For example a held OtoFollow order with volume 5 fails here.
        If moActivation.Type = ActivationType.Held AndAlso (orderlink = OrderLink.OcoDependent OrElse orderlink = OrderLink.OtoFollow) Then
            If miVolume <> 0 Then
                ValidationMessages.Add(ValidationMessage.ValidationType.Volume, ResourceManager.GetResourceString(Me.GetType, "Held order volume must be zero"), ValidationMessage.ValidationLevelType.Exception)
            End If
        ElseIf moActivation.Type = ActivationType.Held AndAlso (orderlink = OrderLink.OtoParent OrElse orderlink = OrderLink.OtoCoc) Then
            If miVolume < 0 Then
                ValidationMessages.Add(ValidationMessage.ValidationType.Volume, ResourceManager.GetResourceString(Me.GetType, "Held order volume must be greater then or equal to zero"), ValidationMessage.ValidationLevelType.Exception)
            End If
        Else
            ' Other orders need positive volume, except BackOfficeCash and Flatten, which may have
            ' zero or less.
            If miVolume <= 0 AndAlso PriceType <> PriceType.BackOfficeCash _
                AndAlso PriceType <> PriceType.Flatten Then
                ValidationMessages.Add(ValidationMessage.ValidationType.Volume, ResourceManager.GetResourceString(Me.GetType, "Volume must be greater than zero"), ValidationMessage.ValidationLevelType.Exception)
            End If

        End If


        Select Case TimeType
            Case TimeType.CompleteVolume
                If Market.IsOrderTypeSupported(OrderType.CompleteVolume) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Complete Volume orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case TimeType.GoodTillCancelled
                If Market.IsOrderTypeSupported(OrderType.GoodTillCancelled) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Good Till Cancelled orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case TimeType.ImmediateAndCancel
                If Market.IsOrderTypeSupported(OrderType.ImmediateAndCancel) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Immediate and Cancel orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            ' Market on Close and Market on Open are both checked for market support and also
            ' require a Market price type. A Limit order with MarketOnClose gets a PriceType error
            ' as well.
            Case TimeType.MarketOnClose
                If Market.IsOrderTypeSupported(OrderType.MarketOnClose) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Market on Close orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
                If PriceType <> PriceType.Market Then ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "Market on Close orders must also be Market orders"), ValidationMessage.ValidationLevelType.Exception)
            Case TimeType.MarketOnOpen
                If Market.IsOrderTypeSupported(OrderType.MarketOnOpen) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Market on Open orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
                If PriceType <> PriceType.Market Then ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "Market on Open orders must also be Market orders"), ValidationMessage.ValidationLevelType.Exception)
            Case TimeType.Normal
                If Market.IsOrderTypeSupported(OrderType.Normal) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Normal Day orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case TimeType.NA
                ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "TimeType must be specified"), ValidationMessage.ValidationLevelType.Exception)
        End Select

        ' Each price type lists which prices it needs and which it forbids. A missing required
        ' price and a present forbidden price each add their own error, so one order can collect
        ' several.
        Select Case PriceType
            Case PriceType.Market
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)
            Case PriceType.Limit
                If moLimitPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Limit orders must have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ValidationWarningMessages.Add(CheckLimitPrice)
                End If
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Limit orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.MarketIfTouched
                If moLimitPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Market if Touched orders must have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ValidationWarningMessages.Add(CheckLimitPrice)
                End If
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Market If Touched orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.Hit
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Hit orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Hit orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Hit orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.Join
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Join orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Join orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Join orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.Pit
                If moLimitPrice Is Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Pit orders must have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Pit orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Pit orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)

            Case PriceType.StopLimit
                If moLimitPrice Is Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop Limit orders must have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop Limit orders must have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ' For stop types the stop price is checked against the book and the result
                    ' goes into ValidationMessages, not the warning list. A stop on the wrong side
                    ' of the market therefore makes the order invalid.
                    ValidationMessages.Add(CheckStopPrice)
                End If

            Case PriceType.StopMarket
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop Market orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop market orders must have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ValidationMessages.Add(CheckStopPrice)
                End If

            Case PriceType.StopSameLimit
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop Same Limit orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice Is Nothing Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNeeded, ResourceManager.GetResourceString(Me.GetType, "Stop Same Limit orders must have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    ValidationMessages.Add(CheckStopPrice)
                End If

            ' OverNight, Import and BackOfficePosition are price types that can never be entered,
            ' whatever the prices.
            Case PriceType.OverNight
                ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "Overnight position orders cannot be entered"), ValidationMessage.ValidationLevelType.Exception)
            Case PriceType.Import
                ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "Imported orders cannot be entered"), ValidationMessage.ValidationLevelType.Exception)
            Case PriceType.BackOfficePosition
                ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "Back office position orders cannot be entered"), ValidationMessage.ValidationLevelType.Exception)
            Case PriceType.Flatten
                If moLimitPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.LimitPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Flatten orders cannot have a limit price"), ValidationMessage.ValidationLevelType.Exception)
                If moStopPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.StopPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Flatten orders cannot have a stop price"), ValidationMessage.ValidationLevelType.Exception)
                If moTrailPrice IsNot Nothing Then ValidationMessages.Add(ValidationMessage.ValidationType.TrailPriceNotNeeded, ResourceManager.GetResourceString(Me.GetType, "Flatten orders cannot trail the market"), ValidationMessage.ValidationLevelType.Exception)
                ' Flatten needs only one of Market or Limit support. It fails only when the market
                ' supports neither.
                If Market.IsOrderTypeSupported(OrderType.Market) = False AndAlso Market.IsOrderTypeSupported(OrderType.Limit) = False Then
                    ValidationMessages.Add(ValidationMessage.ValidationType.TimeType, ResourceManager.GetResourceString(Me.GetType, "Flatten orders only allowed in markets that support either Market or Limit orders"), ValidationMessage.ValidationLevelType.Exception)
                End If
            Case PriceType.NA
                ValidationMessages.Add(ValidationMessage.ValidationType.PriceType, ResourceManager.GetResourceString(Me.GetType, "PriceType must be specified"), ValidationMessage.ValidationLevelType.Exception)
        End Select

        ' A MaxShow of zero skips the check entirely. Only a positive value needs market support.
        If miMaxShow < 0 Then
            ValidationMessages.Add(ValidationMessage.ValidationType.MaxShow, ResourceManager.GetResourceString(Me.GetType, "MaxShow must be greater than or equal to zero"), ValidationMessage.ValidationLevelType.Exception)
        ElseIf miMaxShow > 0 Then
            If Market.IsOrderTypeSupported(OrderType.MaxShow) = False Then
                ValidationMessages.Add(ValidationMessage.ValidationType.MaxShow, ResourceManager.GetResourceString(Me.GetType, "MaxShow orders not supported for ") & Market.Display.Description(True), ValidationMessage.ValidationLevelType.Exception)
            End If
        End If

        ' Activation rules run last and append to the same error list, so they count toward the
        ' return value.
        moActivation.Validate(ValidationMessages)

        Return (ValidationMessages.Count = 0)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no activation or market, or when the exchange uses prototype
    ''' market data. Otherwise it returns a list, possibly empty, of wrong-side stop errors.
    ''' </summary>
    Protected Function CheckStopPrice() As ValidationMessageList
        If moActivation IsNot Nothing AndAlso Market IsNot Nothing Then

            If Market.Exchange.MarketDataType = MarketDataType.Prototype Then Return Nothing

            Dim oValidationMessages As New ValidationMessageList

            ' Both are fetched once up front, so the trade and book being compared come from the
            ' same moment within this call.
            Dim oTrade As MarketTrade = Market.GetTrade
            Dim oDepth As MarketDepth = Market.GetDepth

            Select Case Activation.Type
                Case ActivationType.None
                    ' Buy stops are compared to the last trade if one exists, else to the best bid
                    ' including implieds. For example a buy stop at 99 with the last trade at 100
                    ' fails because 99 < 100. The book is consulted only when there is no last
                    ' trade.
                    If BuySell = BuySell.Buy Then

                        If Not oTrade.LastTrade.IsEmpty Then
                            ' moStopPrice is nullable. If either side of the comparison is Nothing
                            ' the result is Nothing, which If treats as false, so no message is
                            ' added.
                            If Me.moStopPrice < oTrade.LastTrade.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Buy Stop must be at or above last trade price"), ValidationMessage.ValidationLevelType.Exception)
                            End If

                        ElseIf Not oDepth.BestBidWithImplied.IsEmpty Then
                            If Me.moStopPrice < oDepth.BestBidWithImplied.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Buy Stop must be at or above best bid price"), ValidationMessage.ValidationLevelType.Exception)
                            End If
                        End If

                    Else

                        ' Sell stops are compared to the last trade if one exists, otherwise to
                        ' the best offer including implieds, using the mirrored comparison.
                        If Not oTrade.LastTrade.IsEmpty Then
                            If Me.moStopPrice > oTrade.LastTrade.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Sell Stop must be at or below last trade price"), ValidationMessage.ValidationLevelType.Exception)
                            End If

                        ElseIf Not oDepth.BestOfferWithImplied.IsEmpty Then
                            If Me.moStopPrice > oDepth.BestOfferWithImplied.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Sell Stop must be at or below best bid price"), ValidationMessage.ValidationLevelType.Exception)
                            End If
                        End If

                    End If

                ' For triggered or conditional activations the book is ignored and the stop is
                ' compared to the activation price. No message results when the activation has no
                ' price.
                Case ActivationType.Triggered, ActivationType.Conditional
                    If BuySell = BuySell.Buy Then
                        If moActivation.Price IsNot Nothing Then
                            If Me.moStopPrice < Activation.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Buy Stop must be at or above activation price"), ValidationMessage.ValidationLevelType.Exception)
                            End If
                        End If
                    Else
                        If moActivation.Price IsNot Nothing Then
                            If Me.moStopPrice > Activation.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.StopWrongSide, ResourceManager.GetResourceString(Me.GetType, "Sell Stop must be at or below activation price"), ValidationMessage.ValidationLevelType.Exception)
                            End If
                        End If
                    End If

            End Select

            Return oValidationMessages
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Mirrors CheckStopPrice but produces Warning-level instant-fill messages. It returns Nothing
    ''' when there is no activation or market, or when the exchange uses prototype data, and a
    ''' possibly empty list otherwise.
    ''' </summary>
    Protected Function CheckLimitPrice() As ValidationMessageList
        If moActivation IsNot Nothing AndAlso Market IsNot Nothing Then

            If Market.Exchange.MarketDataType = MarketDataType.Prototype Then Return Nothing

            Dim oValidationMessages As New ValidationMessageList

            Dim oDepth As MarketDepth = Market.GetDepth

            Select Case Activation.Type
                Case ActivationType.None
                    ' With revise-to-market on and no activation, no instant-fill warning is
                    ' produced, so a crossing limit is not flagged.
                    If Not ReviseToMarket Then
                        If BuySell = BuySell.Buy Then

                            ' Buy limits use the outright best offer when present and fall back to
                            ' the offer including implieds only when it is empty. For example a
                            ' buy limit at 100 against a best offer of 99.75 warns because 100 >=
                            ' 99.75.
                            If Not oDepth.BestOffer.IsEmpty Then
                                If Me.moLimitPrice >= oDepth.BestOffer.Price Then
                                    oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Buy Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                                End If
                            ElseIf Not oDepth.BestOfferWithImplied.IsEmpty Then
                                If Me.moLimitPrice >= oDepth.BestOfferWithImplied.Price Then
                                    oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Buy Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                                End If
                            End If
                        Else

                            ' Sell limits use the best bid, falling back to the implied-inclusive
                            ' bid, and warn when the limit is at or below it.
                            If Not oDepth.BestBid.IsEmpty Then
                                If Me.moLimitPrice <= oDepth.BestBid.Price Then
                                    oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Sell Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                                End If
                            ElseIf Not oDepth.BestBidWithImplied.IsEmpty Then
                                If Me.moLimitPrice <= oDepth.BestBidWithImplied.Price Then
                                    oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Sell Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                                End If
                            End If

                        End If
                    End If

                ' For triggered or conditional activations the limit is judged against the
                ' activation price instead of the book.
                Case ActivationType.Triggered, ActivationType.Conditional
                    If BuySell = BuySell.Buy Then
                        If moActivation.Price IsNot Nothing Then
                            If Me.moLimitPrice >= Activation.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Buy Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                            End If
                        End If
                    Else
                        If moActivation.Price IsNot Nothing Then
                            If Me.moLimitPrice <= Activation.Price Then
                                oValidationMessages.Add(ValidationMessage.ValidationType.LimitInstantFill, ResourceManager.GetResourceString(Me.GetType, "Sell Limit will fill instantly"), ValidationMessage.ValidationLevelType.Warning)
                            End If
                        End If
                    End If

            End Select

            Return oValidationMessages
        End If
        Return Nothing
    End Function


#End Region


#Region "Dynamic Checking"

    ''' <summary>
    ''' The four Begin and End methods only flip their flag and let CheckSubscribe or
    ''' CheckUnSubscribe decide. Ending one mode while the other is still on keeps the subscription.
    ''' </summary>
    Public Sub BeginReviseToMarketChecking()
        blnReviseToMarketChecking = True
        CheckSubscribe()
    End Sub

    Public Sub EndReviseToMarketChecking()
        blnReviseToMarketChecking = False
        CheckUnSubscribe()
    End Sub

    Public Sub BeginPriceChecking()
        mblnPriceChecking = True
        CheckSubscribe()
    End Sub

    Public Sub EndPriceChecking()
        mblnPriceChecking = False
        CheckUnSubscribe()
    End Sub

    Private Sub CheckSubscribe()
        ' Subscribes once when the first checking mode turns on. It attaches both handlers and
        ' asks the market for Top3 buffered, Level1 depth.
        If mblnSubscribed = False AndAlso (blnReviseToMarketChecking = True OrElse mblnPriceChecking = True) Then
            AddHandler moMarket.MarketCheckSubscription, AddressOf OnMarketCheckSubscription
            AddHandler moMarket.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
            moMarket.DepthSubscribe(DepthBuffer.Top3, DepthLevels.Level1)
            mblnSubscribed = True
        End If
    End Sub

    Private Sub CheckUnSubscribe()
        ' Detaches only when both modes are off. It removes both handlers and requests no depth
        ' buffer, but keeps the Level1 argument.
        If mblnSubscribed AndAlso (blnReviseToMarketChecking = False AndAlso mblnPriceChecking = False) Then
            RemoveHandler moMarket.MarketCheckSubscription, AddressOf OnMarketCheckSubscription
            RemoveHandler moMarket.MarketDepthUpdate, AddressOf OnMarketDepthUpdate
            moMarket.DepthSubscribe(DepthBuffer.None, DepthLevels.Level1)
            mblnSubscribed = False
        End If
    End Sub

    ''' <summary>
    ''' The market passes the buffer and levels by reference. This handler rewrites them with the
    ''' result of DepthSubscribeAtLeast against Top3 and Level1, adding this order's minimum to the
    ''' values the market gathers.
    ''' </summary>
    Private Sub OnMarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        penDepthBuffer = poMarket.DepthSubscribeAtLeast(DepthBuffer.Top3, penDepthBuffer)
        penDepthLevels = poMarket.DepthSubscribeAtLeast(DepthLevels.Level1, penDepthLevels)
    End Sub

    ''' <summary>
    ''' Derived classes get the update first through MarketDepthUpdate. After that only the check
    ''' for this order's price type runs.
    ''' </summary>
    Private Sub OnMarketDepthUpdate(poMarket As Market, poDepth As MarketDepth)
        MarketDepthUpdate(poMarket, poDepth)

        If IsLimit Then
            DynamicLimitPriceCheck()
        ElseIf IsStop Then
            DynamicStopPriceCheck()
        End If
    End Sub

    ''' <summary>
    ''' Empty hook for derived classes. It runs on every depth update while subscribed, before the
    ''' base class's own check.
    ''' </summary>
    Protected Overridable Sub MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth)

    End Sub

    ''' <summary>
    ''' Recomputes the instant-fill state from CheckLimitPrice. It counts as instant fill when the
    ''' limit is set, the price type is a limit type and at least one message comes back. It exits
    ''' early after Dispose because the market is cleared.
    ''' </summary>
    Protected Sub DynamicLimitPriceCheck()
        If moMarket Is Nothing Then Exit Sub

        Dim oValidationMessages As ValidationMessageList
        Dim blnIsInstantFill As Boolean

        If LimitPrice IsNot Nothing AndAlso IsLimit() Then
            oValidationMessages = New ValidationMessageList(Me.CheckLimitPrice)
            If oValidationMessages.Count > 0 Then blnIsInstantFill = True
        End If
        ' The cached state is always updated, but the change flag and event fire only while price
        ' checking is on. A flip seen during revise-only checking is therefore recorded silently.
        If blnIsInstantFill <> mblnIsInstantFill Then
            mblnIsInstantFill = blnIsInstantFill
            If mblnPriceChecking Then
                mbChanged = True
                RaiseEvent InstantFillChanged(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as DynamicLimitPriceCheck, using CheckStopPrice and the stop price types to
    ''' decide whether the stop would trigger immediately.
    ''' </summary>
    Protected Sub DynamicStopPriceCheck()
        If moMarket Is Nothing Then Exit Sub

        Dim oValidationMessages As ValidationMessageList
        Dim blnIsInstantTrigger As Boolean

        If StopPrice IsNot Nothing AndAlso IsStop() Then
            oValidationMessages = New ValidationMessageList(Me.CheckStopPrice)
            If oValidationMessages.Count > 0 Then blnIsInstantTrigger = True
        End If
        If blnIsInstantTrigger <> mblnIsInstantTrigger Then
            mblnIsInstantTrigger = blnIsInstantTrigger
            If mblnPriceChecking Then
                mbChanged = True
                RaiseEvent InstantTriggerChanged(Me)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Decides whether a price exists on the side a revise-to-market order would take: the best
    ''' offer including implieds for buys, the best bid including implieds for sells. Any other
    ''' BuySell value leaves it false.
    ''' </summary>
    Protected Sub DynamicReviseToMarketPriceCheck()
        If moMarket Is Nothing Then Exit Sub
        Dim bolHasReviseToMarketPrice As Boolean = False
        Dim oDepth As MarketDepth = moMarket.GetDepth
        If Me.BuySell = BuySell.Buy Then

            If oDepth.BestOfferWithImplied.Price IsNot Nothing Then
                bolHasReviseToMarketPrice = True
            End If

        ElseIf Me.BuySell = BuySell.Sell Then

            If oDepth.BestBidWithImplied.Price IsNot Nothing Then
                bolHasReviseToMarketPrice = True
            End If

        End If


        ' Raises only on a transition. For example, if the offer side empties while a buy is set
        ' to revise, the state moves from True to False, the order is marked changed and the event
        ' fires once.
        If bolHasReviseToMarketPrice <> mblnHasReviseToMarketPrice Then
            mblnHasReviseToMarketPrice = bolHasReviseToMarketPrice
            mbChanged = True
            RaiseEvent ReviseToMarketPriceChanged(Me)
        End If
    End Sub
#End Region

End Class
