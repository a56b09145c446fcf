' Wraps an existing order as an editable revision. The constructor copies the order's current
' volume, prices, activation and tag into the inherited OrderAction fields. Side, type and
' identity properties read straight through to the wrapped order, and their setters ignore any
' value. When revising to the market, both market depth updates and Validate check whether the
' opposite side of the book has a usable price. The wrapped order's own update event is raised
' again with this action as its sender.
Imports T4.Core

Public Class OrderReviseAction
    Inherits OrderAction

    Public Event OrderUpdate(poOrderReviseAction As OrderReviseAction)

    ''' <summary>
    ''' WithEvents lets moOrder_OrderUpdate subscribe to this order's OrderUpdate event.
    ''' </summary>
    Private WithEvents moOrder As Order

    Private mstrTag As String = ""
    ''' <summary>
    ''' Nothing means no revise-to-market slippage has been set.
    ''' </summary>
    Private miReviseToMarkettSlippage As Integer? = Nothing

    ''' <summary>
    ''' Records whether a usable price was last found on the opposite side. MarketDepthUpdate
    ''' compares new results against it to detect a change, and Validate overwrites it.
    ''' </summary>
    Private mblnHasReviseToMarketPrice As Boolean

    REM ---------------------------------------------------------------------------
    REM Properties
    Public ReadOnly Property Order As Order
        Get
            Return moOrder
        End Get
    End Property

    Public Overloads ReadOnly Property Account As Account
        Get
            Return MyBase.Account
        End Get
    End Property


    Public Overrides Property BuySell As BuySell
        Get
            ' The empty setter discards writes, so the side always comes from the wrapped order.
            ' The following pass-through properties work the same way.
            Return Order.BuySell
        End Get
        Set(value As BuySell)
        End Set
    End Property

    Public Overrides Property OpenClose As OpenClose
        Get
            Return Order.OpenClose
        End Get
        Set(value As OpenClose)
        End Set
    End Property

    Public Overrides Property PriceType As PriceType
        Get
            Return Order.PriceType
        End Get
        Set(value As PriceType)
        End Set
    End Property

    Public Overrides Property PrimaryUser As Boolean
        Get
            ' True only for PrimaryUserType.Primary; any other value maps to False, and the empty
            ' setter discards writes.
            Return Order.PrimaryUser = PrimaryUserType.Primary
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Overrides Property Tag As String
        Get
            Return mstrTag
        End Get
        Set(value As String)
            ' A null tag is stored as ""; any other value is trimmed, so "  A1 " becomes "A1".
            If value Is Nothing Then
                mstrTag = ""
            Else
                mstrTag = value.Trim()
            End If
        End Set
    End Property

    Public Overrides Property TagRelationID As String
        Get
            Return Order.TagRelationID
        End Get
        Set(value As String)
        End Set
    End Property

    Public Overrides Property TimeType As TimeType
        Get
            Return Order.TimeType
        End Get
        Set(value As TimeType)
        End Set
    End Property

    Public Overrides ReadOnly Property IsWorking As Boolean
        Get
            Return Order.IsWorking
        End Get
    End Property

    Public Overrides ReadOnly Property IsHeld As Boolean
        Get
            Return Order.Status = DALLEDEX.OrderStatus.Held
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID As String
        Get
            Return Order.UniqueID
        End Get
    End Property

    Public Overrides ReadOnly Property ExchangeOrderID As String
        Get
            Return Order.ExchangeOrderID
        End Get
    End Property

    Public Overrides ReadOnly Property OrderLink As OrderLink
        Get
            Return Order.OrderLink
        End Get
    End Property

    Public Overrides ReadOnly Property TotalFillVolume As Integer
        Get
            Return Order.TotalFillVolume
        End Get
    End Property


    ''' <summary>
    ''' Slippage to use when revising to the market.
    ''' </summary>
    ''' <value>Integer.</value>
    Public Property ReviseToMarketSlippage As Integer?
        Get
            Return miReviseToMarkettSlippage
        End Get
        Set(value As Integer?)
            If value.HasValue Then

                ' Negative values clamp to 0, so -3 is stored as 0. mbChanged is set only when the
                ' stored value actually differs: setting 2 twice flags a change once. Clearing to
                ' Nothing does not set mbChanged.
                Dim iIQVal As Integer = Math.Max(0, value.Value)
                If Not miReviseToMarkettSlippage.HasValue OrElse miReviseToMarkettSlippage.Value <> iIQVal Then
                    mbChanged = True
                    miReviseToMarkettSlippage = iIQVal
                End If
            Else
                miReviseToMarkettSlippage = Nothing
            End If
        End Set
    End Property

    REM ---------------------------------------------------------------------------
    REM Methods

    Protected Overrides Sub MarketDepthUpdate(poMarket As Market, poDepth As MarketDepth)
        If ReviseToMarket Then
            ' Assumes a price is available. A buy then checks the best offer including implied
            ' prices, and a sell checks the best bid. If the side is neither, the flag stays True.
            Dim blnHasReviseToMarketPrice As Boolean = True

            ' Reads fresh depth from Market instead of using the poDepth argument.
            Dim oDepth As MarketDepth = Market.GetDepth()

            If BuySell = BuySell.Buy Then
                If oDepth.BestOfferWithImplied.IsEmpty OrElse Not oDepth.BestOfferWithImplied.Price.HasValue Then
                    blnHasReviseToMarketPrice = False
                End If
            ElseIf BuySell = BuySell.Sell Then
                If oDepth.BestBidWithImplied.IsEmpty OrElse Not oDepth.BestBidWithImplied.Price.HasValue Then
                    blnHasReviseToMarketPrice = False
                End If
            End If

            ' Only a flip raises the event. For example, if offers vanish after being present, the
            ' flag goes from True to False and the event fires once. Further empty updates raise
            ' nothing.
            If Not mblnHasReviseToMarketPrice = blnHasReviseToMarketPrice Then
                mbChanged = True
                mblnHasReviseToMarketPrice = blnHasReviseToMarketPrice
                RaiseReviseToMarketPriceChanged(Me)
            End If
        End If
    End Sub

    Friend Sub New(ByVal poHost As Host, ByVal poOrder As Order)
        ' The account and market always come from the order being revised.
        MyBase.New(poHost, poOrder.Account, poOrder.Market)
        moOrder = poOrder
        ' Seeds the editable fields from the order's current state, so the revision starts from
        ' what is on the order now.
        Volume = Order.CurrentVolume
        MaxShow = Order.CurrentMaxShow
        MaxVolume = Order.MaxVolume
        LimitPrice = Order.CurrentLimitPrice
        StopPrice = Order.CurrentStopPrice
        TrailPrice = Order.TrailPrice
        Activation = New Activation(Order.Activation)
        Tag = Order.Tag
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()
        moOrder = Nothing
    End Sub

    Friend Overrides Function Validate(ByVal orderlink As OrderLink) As Boolean
        ' The base result is ignored. The return value instead counts every message, so messages
        ' added by the base call also make validation fail.
        MyBase.Validate(orderlink)
        If Me.ReviseToMarket Then
            ' A non-limit order adds an exception-level message, but the market check below still
            ' runs.
            If Me.PriceType <> PriceType.Limit Then
                Me.ValidationMessages.Add(ValidationMessage.ValidationType.ReviseToMarketNotLimit, GetResourceString(Me.GetType, "Order must be a limit order to be revised to the market"), ValidationMessage.ValidationLevelType.Exception)
            End If
            Dim blnMarketExists As Boolean = False
            Dim oDepth As MarketDepth = Me.Market.GetDepth
            If Me.BuySell = BuySell.Buy Then
                If oDepth.BestOfferWithImplied.IsEmpty OrElse Not oDepth.BestOfferWithImplied.Price.HasValue Then
                    Me.ValidationMessages.Add(ValidationMessage.ValidationType.ReviseToMarketNoMarket, GetResourceString(Me.GetType, "No offers exist in the current market"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    blnMarketExists = True
                End If
            ElseIf Me.BuySell = BuySell.Sell Then
                If oDepth.BestBidWithImplied.IsEmpty OrElse Not oDepth.BestBidWithImplied.Price.HasValue Then
                    Me.ValidationMessages.Add(ValidationMessage.ValidationType.ReviseToMarketNoMarket, GetResourceString(Me.GetType, "No bids exist in the current market"), ValidationMessage.ValidationLevelType.Exception)
                Else
                    blnMarketExists = True
                End If
            End If

            ' Refreshes the flag without setting mbChanged or raising the changed event. The next
            ' depth update compares against this value. It is False when no usable price was found
            ' or the side is neither buy nor sell.
            mblnHasReviseToMarketPrice = blnMarketExists
        End If

        Return ValidationMessages.Count = 0
    End Function

    ''' <summary>
    ''' Raises the order's update again with this action as the argument, so listeners get the
    ''' action rather than the order.
    ''' </summary>
    Private Sub moOrder_OrderUpdate(poOrder As Order) Handles moOrder.OrderUpdate
        RaiseEvent OrderUpdate(Me)
    End Sub
End Class
