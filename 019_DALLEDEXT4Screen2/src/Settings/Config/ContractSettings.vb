' Holds the contract-window options of the trading screen, shows them in a configuration editor
' through PropertyConfig attributes and IConfigurable, and stores them as attributes on an XML
' node. Many of the boolean options are views over two bit-flag values, OrderToolbar and
' ScreenOrderType, so toggling one option flips one bit, and saving the whole value covers every
' such option. Ten properties hold no state of their own and read and write the OrderEntrySettings
' object passed to the constructor, so changes reach every other holder of that object. Some
' setters also push values into host-wide settings. LoadSettings and SaveSettings are paired: most
' attributes are written only when the value differs from the fallback LoadSettings uses when the
' attribute is missing.
Imports System.Xml
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Screen2.Settings
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports System.Drawing.Design
Imports DALLEDEX.T4Grid

Namespace Settings.Config
''' <summary>
''' The class implements ISettings for XML load and save, and IConfigurable for the editor, which
''' reads Category, FilterProperty, IsEnabled, ObjectId and ObjectName at the end of the class.
''' </summary>
<DALLEDEX.T4Grid.Configuration.Configurable("Contract Settings")>
Public Class ContractSettings
    Implements ISettings
    Implements IConfigurable

    ''' <summary>
    ''' Starts at AvgOpenFill, but LoadSettings falls back to None when AF is missing. Assigning
    ''' through the property only updates the host calculation when the value actually changes.
    ''' </summary>
    Dim meAveragePriceDisplay As DefaultSettings.AveragePriceDisplay = DefaultSettings.AveragePriceDisplay.AvgOpenFill
    ''' <summary>
    ''' Written through the DepthBuffer property after load, so the charting-role check in its
    ''' setter applies to stored values too.
    ''' </summary>
    Dim meDepthBuffer As DepthBuffer = DepthBuffer.Imbalance
    Dim meAutoPull As AutoPullType = AutoPullType.None
    ''' <summary>
    ''' Same rules as meDepthBuffer, kept separately for DDE use through DDEDepthBuffer.
    ''' </summary>
    Dim meDDEDepthBuffer As DepthBuffer = DepthBuffer.Imbalance
    Dim miAutoVolume As Integer = -1
    ''' <summary>
    ''' Plain flag for ShowOrderTemplates, stored under SOTMP rather than as a bit of OrderToolbar.
    ''' </summary>
    Dim mblnShowOrderTemplates As Boolean = False
    '' 4.4-174-Issue 2757 - Time & Sales Order Entry
    Dim moOrderEntrySettings As OrderEntrySettings

    ''' <summary>
    ''' The instance must not be Nothing: AutoPull, AutoVolume and the other delegated properties
    ''' dereference it on every get and set, and LoadSettings calls several of them.
    ''' </summary>
    Public Sub New(orderentrysettings As OrderEntrySettings)
        moOrderEntrySettings = orderentrysettings 'Needed for the OrderEntrySetting properties below
    End Sub

    ''' <summary>
    ''' Bit-flag value; SeparateMarket, SeparateMIT, SeparateStop, SeparateStopLimit and
    ''' SeparateStopSameLimit each read or toggle one bit of it. Saved whole under SOT.
    ''' </summary>
    Public Property ScreenOrderType As ScreenOrderType = T4Screen2.ScreenOrderType.All
    ''' <summary>
    ''' Bit-flag value behind the Show* toolbar properties except ShowOrderTemplates. Saved whole
    ''' under OTB.
    ''' </summary>
    Public Property OrderToolbar As OrderToolbarType = OrderToolbarType.Default
    <PropertyConfig("Left Click Price Centering", "<h4>Left Click Price Centering</h4><hr><p>Single click price centering on a left mouse click while over the price column of a contract window.</p><p></p><p>When in price mode, the contract window will scroll to expose more prices above or below the clicked price</p>", CustomGroup:="Price Column Centering")> Public Property LeftClickPriceCenterMode As MarketTrader2.ClickPriceCenterMode = MarketTrader2.ClickPriceCenterMode.Price
    <PropertyConfig("Right Click Price Centering", "<h4>Right Click Price Centering</h4><hr><p>Single click price centering on a right mouse click while over the price column of a contract window.</p><p></p><p>When in price mode, the contract window will scroll to expose more prices above or below the clicked price</p>", CustomGroup:="Price Column Centering")> Public Property RightClickPriceCenterMode As MarketTrader2.ClickPriceCenterMode = MarketTrader2.ClickPriceCenterMode.Market
    <PropertyConfig("Show on Price Column", "<h4>Show on Price Column</h4><hr><p>Displays the last trade price on the price column of the contract window.</p>", CustomGroup:="Last Trade")> Public Property LastTradeInPrice As Boolean = True
    <PropertyConfig("Average Fill Price Display", "<h4>Average Fill Price Display</h4><hr><p>Avg Open Fill:</p><p>Calculate using the fifo matched open fills only.</><p>Day Breakeven:</p><p>Calculate using all the fills for the day = 'sum(buys)-sum(sells)/net'.</p><p>Open Until Closed:</p><p>Calculate using increasing open positions only. Average only changes when a position is increased and not when it is reduced.</p>", CustomGroup:="Other")> Property AveragePriceDisplay() As DefaultSettings.AveragePriceDisplay
        Get
            Return meAveragePriceDisplay
        End Get
        Set(value As DefaultSettings.AveragePriceDisplay)
            ' Skipping equal values means the host setting is not touched again. As a result,
            ' assigning AvgOpenFill to a fresh instance leaves the host calculation as it was.
            If meAveragePriceDisplay = value Then Exit Property

            meAveragePriceDisplay = value
            ' Maps each display choice to the host's average-price calculation. None has no case,
            ' so choosing None leaves the host calculation on its previous type.
            Select Case meAveragePriceDisplay
                Case DefaultSettings.AveragePriceDisplay.AvgOpenFill
                    GlobalCore.Host.Settings.AvgPriceCalculation = APIPlus.Settings.AvgPriceCalculationType.FifoMatch
                Case DefaultSettings.AveragePriceDisplay.AvgOpenUntilClosed
                    GlobalCore.Host.Settings.AvgPriceCalculation = APIPlus.Settings.AvgPriceCalculationType.OpenUntilClosed
                Case DefaultSettings.AveragePriceDisplay.AvgTotalFill
                    GlobalCore.Host.Settings.AvgPriceCalculation = APIPlus.Settings.AvgPriceCalculationType.Average
                Case DefaultSettings.AveragePriceDisplay.AvgDayFill
                    GlobalCore.Host.Settings.AvgPriceCalculation = APIPlus.Settings.AvgPriceCalculationType.DayAverage
            End Select
        End Set
    End Property
    <PropertyConfig("Ladder Refresh Optimization Level", "<h4>Ladder Refresh Optimization Level</h4><hr><p>Levels aid in striking a balance between market data throughput and a workstation's ability to render graphics based on the market data.</p>", CustomGroup:="Other")> Public Property FlushTimerInterval As ContractWindowFlushTimerIntervalType = ContractWindowFlushTimerIntervalType.VeryFast
    <PropertyConfig("Price Limits", "<h4>Price Limits</h4><hr><p>Whether or not to display price limits in gray on the contract window.</p>", CustomGroup:="Other")> Public Property PriceLimits As Boolean = True
    <PropertyConfig("Mode Countdown", "<h4>Mode Countdown</h4><hr><p>Whether or not to display a countdown to the next market mode change on the contract window. Only works on markets where we have an exchange published trading schedule. </p>", CustomGroup:="Market Mode")> Public Property MarketModeCountdown As Boolean = True
    ''' <summary>
    ''' MinValue and MaxValue bound only the editor. LoadSettings assigns the MODECTDWNTME value
    ''' without clamping, and IsEnabled greys this out while MarketModeCountdown is False.
    ''' </summary>
    <PropertyConfig("Mode Countdown Time", "<h4>Mode Countdown Time</h4><hr><p>The number of seconds to countdown to the next market mode change. </p>", CustomGroup:="Market Mode", MaxValue:=84000, MinValue:=1, DisplayDecimals:=0)> Public Property MarketModeCountdownTime As Integer = 30
    <PropertyConfig("Activation Orders", "<h4>Activation Orders</h4><hr><p>Adds the Activation Order tools to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowActivationOrders As Boolean
        Get
            ' True only when every bit of Activation is set. With OrderToolbar = Activation Or
            ' Flatten, the And yields Activation, which equals the flag, so this returns True.
            If (OrderToolbar And OrderToolbarType.Activation) = OrderToolbarType.Activation Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ' Or sets the bit and And Not clears it. Other toolbar bits are left untouched, so
                ' each Show* property below can be toggled independently.
                OrderToolbar = OrderToolbar Or OrderToolbarType.Activation
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.Activation
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same bit test and set/clear pattern as ShowActivationOrders, applied to the Flatten bit; the
    ''' following toolbar properties repeat it for their own bits.
    ''' </summary>
    <PropertyConfig("Flatten Position", "<h4>Flatten Position</h4><hr><p>Adds the flatten position tool to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowFlatten As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.Flatten) = OrderToolbarType.Flatten Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.Flatten
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.Flatten
            End If
        End Set
    End Property
    <PropertyConfig("GTC's", "<h4>GTC's</h4><hr><p>Adds the GTC tool to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowGTCs As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.GTCs) = OrderToolbarType.GTCs Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.GTCs
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.GTCs
            End If
        End Set
    End Property
    <PropertyConfig("Max Show Orders", "<h4>Max Show Orders</h4><hr><p>Adds the Max Show tool to the contract window toolbar.  These are also called icebergs.</p>", CustomGroup:="Order Toolbar")> Public Property ShowMaxShowOrders As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.MaxShow) = OrderToolbarType.MaxShow Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.MaxShow
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.MaxShow
            End If
        End Set
    End Property
    <PropertyConfig("OCO's", "<h4>OCO's</h4><hr><p>Adds the OCO tools to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowOCOs As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.OCOs) = OrderToolbarType.OCOs Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.OCOs
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.OCOs
            End If
        End Set
    End Property
    ''' <summary>
    ''' Unlike its neighbours, this is not a bit of OrderToolbar, so changing OrderToolbar never
    ''' alters it.
    ''' </summary>
    <PropertyConfig("Order Templates", "<h4>Order Templates</h4><hr><p>Adds the order template tool to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowOrderTemplates As Boolean
        Get
            Return mblnShowOrderTemplates
        End Get
        Set(value As Boolean)
            mblnShowOrderTemplates = value
        End Set
    End Property
    <PropertyConfig("Order Types", "<h4>Order Types</h4><hr><p>Adds the order type tools to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowOrderTypes As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.OrderTypes) = OrderToolbarType.OrderTypes Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.OrderTypes
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.OrderTypes
            End If
        End Set
    End Property
    <PropertyConfig("Reverse Position", "<h4>Reverse Position</h4><hr><p>Adds the reverse position tool to the contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowReverse As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.Reverse) = OrderToolbarType.Reverse Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.Reverse
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.Reverse
            End If
        End Set
    End Property
    <PropertyConfig("Trailing Orders", "<h4>Trailing Orders</h4><hr><p>Adds the trailing order tool to contract window toolbar.</p>", CustomGroup:="Order Toolbar")> Public Property ShowTrailing As Boolean
        Get
            If (OrderToolbar And OrderToolbarType.Trailing) = OrderToolbarType.Trailing Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                OrderToolbar = OrderToolbar Or OrderToolbarType.Trailing
            Else
                OrderToolbar = OrderToolbar And Not OrderToolbarType.Trailing
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same pattern as the toolbar properties, but on ScreenOrderType: setting the Market bit marks
    ''' the market order tool as separate.
    ''' </summary>
    <PropertyConfig("Market", "<h4>Market</h4><hr><p>Adds a separate Market order tool to the contract window toolbar and removes the tool from the order types drop down.</p>", CustomGroup:="Separate Order Type")> Public Property SeparateMarket As Boolean
        Get
            If (ScreenOrderType And ScreenOrderType.Market) = ScreenOrderType.Market Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ScreenOrderType = ScreenOrderType Or ScreenOrderType.Market
            Else
                ScreenOrderType = ScreenOrderType And Not ScreenOrderType.Market
            End If
        End Set
    End Property
    <PropertyConfig("MIT", "<h4>MIT</h4><hr><p>Adds a separate Market If Touched tool to the contract window toolbar and removes the tool from the order types drop down.</p>", CustomGroup:="Separate Order Type")> Public Property SeparateMIT As Boolean
        Get
            If (ScreenOrderType And ScreenOrderType.MIT) = ScreenOrderType.MIT Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ScreenOrderType = ScreenOrderType Or ScreenOrderType.MIT
            Else
                ScreenOrderType = ScreenOrderType And Not ScreenOrderType.MIT
            End If
        End Set
    End Property
    ''' <summary>
    ''' The Stop option is stored in the SM bit of ScreenOrderType.
    ''' </summary>
    <PropertyConfig("Stop", "<h4>Separate Stop</h4><hr><p>Adds a separate Stop tool to the contract window toolbar and removes the tool from the order types drop down.</p>", CustomGroup:="Separate Order Type")> Public Property SeparateStop As Boolean
        Get
            If (ScreenOrderType And ScreenOrderType.SM) = ScreenOrderType.SM Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ScreenOrderType = ScreenOrderType Or ScreenOrderType.SM
            Else
                ScreenOrderType = ScreenOrderType And Not ScreenOrderType.SM
            End If
        End Set
    End Property
    ''' <summary>
    ''' The Stop Limit option uses the SL bit.
    ''' </summary>
    <PropertyConfig("Stop Limit", "<h4>Stop Limit</h4><hr><p>Adds a separate Stop Limit tool to the contract window toolbar and removes the tool from the order types drop down.</p>", CustomGroup:="Separate Order Type")> Public Property SeparateStopLimit As Boolean
        Get
            If (ScreenOrderType And ScreenOrderType.SL) = ScreenOrderType.SL Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ScreenOrderType = ScreenOrderType Or ScreenOrderType.SL
            Else
                ScreenOrderType = ScreenOrderType And Not ScreenOrderType.SL
            End If
        End Set
    End Property
    ''' <summary>
    ''' The Stop Same Limit option uses the SSL bit.
    ''' </summary>
    <PropertyConfig("Stop Same Limit", "<h4>Stop Same Limit</h4><hr><p>Adds a separate SSL tool to the contract window toolbar and removes the tool from the order types drop down.</p>", CustomGroup:="Separate Order Type")> Public Property SeparateStopSameLimit As Boolean
        Get
            If (ScreenOrderType And ScreenOrderType.SSL) = ScreenOrderType.SSL Then
                Return True
            End If
            Return False
        End Get
        Set(value As Boolean)
            If value Then
                ScreenOrderType = ScreenOrderType Or ScreenOrderType.SSL
            Else
                ScreenOrderType = ScreenOrderType And Not ScreenOrderType.SSL
            End If
        End Set
    End Property
    <PropertyConfig("Drag Drop", "<h4>Drag Drop</h4><hr><p>Orders can be revised with a drag and drop on the contract window.  A revision can either be initiated on the most recent order entered at a given price or on all orders working at a given price.</p>", CustomGroup:="Revision")> Public Property DragReviseLastOrder As DefaultSettings.DragRevise = DefaultSettings.DragRevise.All

    ''' <summary>
    ''' Backing field for PullLocation. LoadSettings can force it to Right through the RP attribute.
    ''' </summary>
    Dim mePullLocation As PullLocation = PullLocation.Left
    <PropertyConfig("Pull Location", "<h4>Pull Location</h4><hr><p>Displays the Pull tool on the left or on the right.</p>", CustomGroup:="Pull")> Public Property PullLocation As PullLocation
        Get
            Return mePullLocation
        End Get
        Set(value As PullLocation)
            mePullLocation = value
        End Set
    End Property

    '' 4.4-174-Issue 2757 - Time & Sales Order Entry
    Public Property DepthBuffer() As DepthBuffer
        Get
            Return meDepthBuffer
        End Get
        Set(value As DepthBuffer)
            ' Imbalance2 is folded into ChartDepth before the role check, so it is never stored.
            ' For example, assigning Imbalance2 for a user with the charting role stores
            ' ChartDepth.
            If value = DepthBuffer.Imbalance2 Then value = DepthBuffer.ChartDepth
            ' ChartDepth is allowed only for users in the charting role. Without that role it is
            ' replaced by Imbalance, the default, which SaveSettings then omits from the XML.
            If Not GlobalCore.Host.UserData.InRoleCharting AndAlso value = DepthBuffer.ChartDepth Then
                meDepthBuffer = DepthBuffer.Imbalance
            Else
                meDepthBuffer = value
            End If
        End Set
    End Property
    Public Property DDEDepthBuffer() As DepthBuffer
        Get
            Return meDDEDepthBuffer
        End Get
        Set(value As DepthBuffer)
            ' Same normalisation and role check as DepthBuffer, applied to the DDE buffer.
            If value = DepthBuffer.Imbalance2 Then value = DepthBuffer.ChartDepth
            If Not GlobalCore.Host.UserData.InRoleCharting AndAlso value = DepthBuffer.ChartDepth Then
                meDDEDepthBuffer = DepthBuffer.Imbalance
            Else
                meDDEDepthBuffer = value
            End If
        End Set
    End Property
    <PropertyConfig("Auto Pull", "<h4>Auto Pull</h4><hr><p>Attempts to cancel orders that are already working that may fill against an order being placed.</p><p>User:  Will pull orders accross all accounts for a particular user.<p>Account:  Will only pull orders that exist in the same account as the order being placed.</p>", CustomGroup:="Pull")> Public Property AutoPull As AutoPullType
        Get
            ' Pure pass-through: the value lives in moOrderEntrySettings, so the unused local
            ' auto-pull field never reflects it.
            Return moOrderEntrySettings.AutoPull
        End Get
        Set(value As AutoPullType)
            moOrderEntrySettings.AutoPull = value
        End Set
    End Property
    <PropertyConfig("Auto Quantity Reset")> Public Property AutoVolumeEnabled As Boolean
        Get
            Return moOrderEntrySettings.AutoVolumeEnabled
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.AutoVolumeEnabled = value
        End Set
    End Property
    <PropertyConfig("Auto Quantity Reset Value")> Public Property AutoVolume As Integer
        Get
            Return moOrderEntrySettings.AutoVolume
        End Get
        Set(value As Integer)
            moOrderEntrySettings.AutoVolume = value
        End Set
    End Property
    <PropertyConfig("Cumulative At Price")> Public Property LastTradeTotalVolume As Boolean
        Get
            Return moOrderEntrySettings.LastTradeTotalVolume
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.LastTradeTotalVolume = value
        End Set
    End Property
    <PropertyConfig("Delay Market Confirmation")> Public Property ForceDelayMarketConfirmation As Boolean
        Get
            Return moOrderEntrySettings.ForceDelayMarketConfirmation
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.ForceDelayMarketConfirmation = value
        End Set
    End Property
    <PropertyConfig("Mouse Auto Focus")> Public Property XMouse As Boolean
        Get
            Return moOrderEntrySettings.XMouse
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.XMouse = value
        End Set
    End Property
    <PropertyConfig("Mouse Submission Mode")> Public Property MouseDownTrading As Boolean
        Get
            Return moOrderEntrySettings.MouseDownTrading
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.MouseDownTrading = value
        End Set
    End Property
    <PropertyConfig("One Click Stop")> Public Property OneClickStop As Boolean
        Get
            Return moOrderEntrySettings.OneClickStop
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.OneClickStop = value
        End Set
    End Property
    <PropertyConfig("Reset Order Type")> Public Property ResetOrderType As Boolean
        Get
            Return moOrderEntrySettings.ResetOrderType
        End Get
        Set(value As Boolean)
            moOrderEntrySettings.ResetOrderType = value
        End Set
    End Property
    <PropertyConfig("Right Click Net Clip")> Public Property RightClickNetClip As Int32
        Get
            Return moOrderEntrySettings.RightClickNetClip
        End Get
        Set(value As Int32)
            moOrderEntrySettings.RightClickNetClip = value
        End Set
    End Property


    ''' <summary>
    ''' Derived view of meDepthBuffer: ChartDepth and Imbalance both give Imbalance, and every other
    ''' value gives None. The DDE buffer is not consulted.
    ''' </summary>
    Public ReadOnly Property QBDepthBuffer() As DepthBuffer
        Get
            Select Case meDepthBuffer
                Case DepthBuffer.ChartDepth
                    Return DepthBuffer.Imbalance
                Case DepthBuffer.Imbalance
                    Return DepthBuffer.Imbalance
                Case Else
                    Return DepthBuffer.None
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Reads every option from poNode, using the third GetAttribute argument as the fallback.
    ''' Delegated properties write straight into the shared OrderEntrySettings, and the TC and POF
    ''' attributes update global objects rather than this instance.
    ''' </summary>
    Public Sub LoadSettings(Optional poNode As XmlNode = Nothing) Implements ISettings.LoadSettings

        Me.LeftClickPriceCenterMode = CType(GetAttribute(poNode, "LCPCM", CInt(MarketTrader2.ClickPriceCenterMode.Price)), MarketTrader2.ClickPriceCenterMode)
        Me.RightClickPriceCenterMode = CType(GetAttribute(poNode, "RCPCM", CInt(MarketTrader2.ClickPriceCenterMode.Market)), MarketTrader2.ClickPriceCenterMode)
        ' LastTradeTotalVolume is stored in moOrderEntrySettings. Loading it here overwrites
        ' whatever that shared object held.
        Me.LastTradeTotalVolume = CBool(GetAttribute(poNode, "LTTV", CStr(True)))
        Me.LastTradeInPrice = CBool(GetAttribute(poNode, "LTIP", CStr(True)))
        Me.ResetOrderType = CBool(GetAttribute(poNode, "SA", CStr(False)))
        Me.MouseDownTrading = CBool(GetAttribute(poNode, "MDT", CStr(False)))
        ' The attribute is read as an integer and assigned to the enum-typed property, so the
        ' stored text must be the numeric enum value that SaveSettings writes.
        Me.DragReviseLastOrder = CInt(GetAttribute(poNode, "DRLO", CStr((DefaultSettings.DragRevise.All))))
        Me.ForceDelayMarketConfirmation = CBool(GetAttribute(poNode, "DelayMktPrompt", CStr(True)))

        '' 4.5-282-3300
        Select Case GetAttribute(poNode, "AP", AutoPullType.None.ToString())
            ' The literal "True" comes from a boolean form of the attribute and maps to per-user
            ' pulling.
            Case "True"
                AutoPull = AutoPullType.User
            Case Else
                ' Other text is parsed as an AutoPullType name or number. SaveSettings writes CStr
                ' of the enum, a number, which TryParse accepts. Unparseable text falls back to
                ' None.
                If Not [Enum].TryParse(GetAttribute(poNode, "AP", AutoPullType.None.ToString()), AutoPull) Then AutoPull = AutoPullType.None
        End Select

        ' -1 is the fallback, and SaveSettings skips writing AV when the value is -1, so the pair
        ' round-trips.
        Me.AutoVolume = CInt(GetAttribute(poNode, "AV", CStr(-1)))
        ' 99999 is both the load fallback and the value SaveSettings treats as default.
        Me.RightClickNetClip = CInt(GetAttribute(poNode, "RCNC", CStr(99999)))

        '' 4.2-12-Issue 2378-Remove Average Price
        Select Case CStr(0)
            Case CStr(True)
                Me.AveragePriceDisplay = DefaultSettings.AveragePriceDisplay.AvgOpenFill
            Case CStr(False)
                Me.AveragePriceDisplay = DefaultSettings.AveragePriceDisplay.None
            Case Else
                ' The selector is the fixed string "0", so this branch runs and AF is read as an
                ' integer. When AF is missing the result is None, which the setter maps to no host
                ' calculation change.
                Me.AveragePriceDisplay = CInt(GetAttribute(poNode, "AF", CStr(DefaultSettings.AveragePriceDisplay.None)))
        End Select

        ' When RP is true, PullLocation becomes Right and the PullLocation attribute is ignored.
        ' SaveSettings never writes RP, only PullLocation.
        Dim blnRP As Boolean = CBool(GetAttribute(poNode, "RP", Boolean.FalseString))
        If blnRP Then
            ''10.3 phantom only right side pull
            Me.PullLocation = PullLocation.Right
        Else
            Me.PullLocation = CInt(GetAttribute(poNode, "PullLocation", CStr(PullLocation.Left)))
        End If
        Me.OneClickStop = CBool(GetAttribute(poNode, "OCS", CStr(False)))
        '' 4.4-174-Issue 2757 - Time & Sales Order Entry
        Me.DepthBuffer = CInt(GetAttribute(poNode, "BUF", CStr(DepthBuffer.Imbalance)))
        ' Both buffer values pass through their setters here, so Imbalance2 and role-restricted
        ' ChartDepth values in the XML are normalised on load.
        Me.DDEDepthBuffer = CInt(GetAttribute(poNode, "DDEBUF", CStr(DepthBuffer.Imbalance)))
        Me.XMouse = CBool(GetAttribute(poNode, "XMouse", CStr(True)))
        Me.PriceLimits = CBool(GetAttribute(poNode, "PRCLMT", CStr(True)))

        Me.MarketModeCountdown = CBool(GetAttribute(poNode, "MODECTDWN", CStr(True)))
        Me.MarketModeCountdownTime = CInt(GetAttribute(poNode, "MODECTDWNTME", CStr(30)))

        Me.ShowOrderTemplates = CBool(GetAttribute(poNode, "SOTMP", CStr(False)))
        ' Only switches the global PullOnFlatten flag on. A missing or false POF leaves the flag
        ' as it already was.
        If CBool(GetAttribute(poNode, "POF", CStr(False))) Then
            APIPlus.OrderTemplates.OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate.PullOnFlatten = True
        End If

        ''Always have tradeconfirmations be off going forward
        If IsNumeric(GetAttribute(poNode, "TC", CStr(0))) Then
            ' Numeric text is cast directly to TradeConfirm; SaveSettings writes the enum as a
            ' number, so this is the usual path, and a missing TC gives 0.
            GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = CInt(GetAttribute(poNode, "TC", CStr(0)))
        Else
            ' Non-numeric text is treated as a boolean: "True" gives Top, anything CBool reads as
            ' false gives None.
            If CBool(GetAttribute(poNode, "TC", CStr(0))) Then
                GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.Top
            Else
                GlobalCore.Settings.OrderEntrySettings.TradeConfirmations = TradeConfirm.None
            End If
        End If


        ''4.4.156-3579
        Me.ScreenOrderType = CType(GetAttribute(poNode, "SOT", CStr(ScreenOrderType.All)), ScreenOrderType)


        ' Loaded after ShowOrderTemplates and the other options, and replaces every toolbar bit at
        ' once. The Show* toggles therefore reflect exactly the stored OTB value.
        Me.OrderToolbar = CType(GetAttribute(poNode, "OTB", CStr(OrderToolbarType.Default)), OrderToolbarType)

        ' The attribute is read with an integer fallback and assigned to the enum-typed property
        ' without an explicit conversion.
        Me.FlushTimerInterval = GetAttribute(poNode, "FlushTimerInterval", CType(ContractWindowFlushTimerIntervalType.VeryFast, Integer))

    End Sub


    ''' <summary>
    ''' Writes only attributes whose values differ from the LoadSettings fallbacks, so a node for an
    ''' all-default instance stays empty. TC and POF are taken from the global objects that
    ''' LoadSettings updates.
    ''' </summary>
    Public Sub SaveSettings(poNode As XmlNode, Optional pblnMinimum As Boolean = False) Implements ISettings.SaveSettings

        If Me.RightClickPriceCenterMode <> MarketTrader2.ClickPriceCenterMode.Market Then
            SaveAttribute(poNode, "RCPCM", CStr(Me.RightClickPriceCenterMode))
        End If
        If Me.LeftClickPriceCenterMode <> MarketTrader2.ClickPriceCenterMode.Price Then
            SaveAttribute(poNode, "LCPCM", CStr(Me.LeftClickPriceCenterMode))
        End If
        If Me.LastTradeTotalVolume = False Then
            SaveAttribute(poNode, "LTTV", CStr(Me.LastTradeTotalVolume))
        End If
        If Me.LastTradeInPrice = False Then
            SaveAttribute(poNode, "LTIP", CStr(Me.LastTradeInPrice))
        End If
        ' AP is written only when the master user has no auto-pull of its own and this instance
        ' has one. With any master-user setting, the local value is not persisted.
        If GlobalCore.Host.UserData.MasterUser.AutoPull = AutoPullType.None AndAlso AutoPull <> AutoPullType.None Then
            SaveAttribute(poNode, "AP", CStr(AutoPull))
        End If
        If Me.AutoVolume <> -1 Then
            SaveAttribute(poNode, "AV", CStr(Me.AutoVolume))
        End If
        If Me.RightClickNetClip <> 99999 Then
            SaveAttribute(poNode, "RCNC", CStr(Me.RightClickNetClip))
        End If

        ' MDT, SA, SOTMP and OCS default to False on load, so they are written only when True.
        If Me.MouseDownTrading Then SaveAttribute(poNode, "MDT", CStr(Me.MouseDownTrading))
        If Me.DragReviseLastOrder <> DefaultSettings.DragRevise.All Then
            SaveAttribute(poNode, "DRLO", CStr(Me.DragReviseLastOrder))
        End If
        If Me.ResetOrderType Then SaveAttribute(poNode, "SA", CStr(Me.ResetOrderType))
        If Me.ShowOrderTemplates Then SaveAttribute(poNode, "SOTMP", CStr(Me.ShowOrderTemplates))
        ' The flag lives on the global flatten template, so every instance saving settings writes
        ' POF while it is set.
        If APIPlus.OrderTemplates.OrderTemplateManager.Instance.SystemTemplates.FlattenPositionTemplate.PullOnFlatten Then
            SaveAttribute(poNode, "POF", CStr(True))
        End If
        ' Written as the numeric enum value, which LoadSettings reads back through its IsNumeric
        ' path.
        If GlobalCore.Settings.OrderEntrySettings.TradeConfirmations <> TradeConfirm.None Then
            SaveAttribute(poNode, "TC", CStr(GlobalCore.Settings.OrderEntrySettings.TradeConfirmations))
        End If


        If Me.ForceDelayMarketConfirmation = False Then
            SaveAttribute(poNode, "DelayMktPrompt", CStr(Me.ForceDelayMarketConfirmation))
        End If
        ' Compared against None, the load fallback, not against the field's AvgOpenFill start
        ' value. AvgOpenFill is therefore written as AF.
        If Me.AveragePriceDisplay <> DefaultSettings.AveragePriceDisplay.None Then
            SaveAttribute(poNode, "AF", CStr(Me.AveragePriceDisplay))
        End If
        ' Right is written as its numeric value. RP is never written, so a loaded RP=true is
        ' stored as PullLocation from then on.
        If Not Me.PullLocation = PullLocation.Left Then
            SaveAttribute(poNode, "PullLocation", CStr(Me.PullLocation))
        End If
        ' Both buffers compare against Imbalance. A ChartDepth value that survived the role check
        ' is saved as a number.
        If Me.DepthBuffer <> DepthBuffer.Imbalance Then SaveAttribute(poNode, "BUF", CStr(Me.DepthBuffer))
        If Me.DDEDepthBuffer <> DepthBuffer.Imbalance Then SaveAttribute(poNode, "DDEBUF", CStr(Me.DDEDepthBuffer))
        ' False is written as CStr(CInt(False)), the text "0". CBool("0") on load gives False, so
        ' the value round-trips.
        If Me.XMouse = False Then SaveAttribute(poNode, "XMouse", CStr(CInt(Me.XMouse)))
        If Me.PriceLimits = False Then SaveAttribute(poNode, "PRCLMT", CStr(CInt(Me.PriceLimits)))
        If Me.MarketModeCountdown = False Then SaveAttribute(poNode, "MODECTDWN", CStr(CInt(Me.MarketModeCountdown)))
        If Me.MarketModeCountdownTime <> 30 Then SaveAttribute(poNode, "MODECTDWNTME", CStr(Me.MarketModeCountdownTime))
        ' Whole flag values are written numerically, and LoadSettings reads them back with CType
        ' into the same enum types.
        If Me.ScreenOrderType <> ScreenOrderType.All Then SaveAttribute(poNode, "SOT", CStr(Me.ScreenOrderType))
        If Me.OrderToolbar <> OrderToolbarType.Default Then SaveAttribute(poNode, "OTB", CStr(Me.OrderToolbar))
        If OneClickStop Then SaveAttribute(poNode, "OCS", CStr(OneClickStop))
        ' The interval enum is written as a number. LoadSettings uses an integer fallback and
        ' assigns the value to the enum-typed property.
        If FlushTimerInterval <> ContractWindowFlushTimerIntervalType.VeryFast Then SaveAttribute(poNode, "FlushTimerInterval", CStr(Me.FlushTimerInterval))
    End Sub


    ''' <summary>
    ''' Dotted category path the editor uses to place this object.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Windows.Contract Window"
        End Get
    End Property

    ''' <summary>
    ''' Returns True for the ten properties that delegate to moOrderEntrySettings and for the names
    ''' "TradeConfirmations" and "PullOnFlatten". Any other name returns False.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Select Case propertyname

            Case NameOf(AutoVolume), NameOf(LastTradeTotalVolume), NameOf(XMouse), "TradeConfirmations",
                    NameOf(ForceDelayMarketConfirmation), NameOf(MouseDownTrading),
                    NameOf(AutoVolumeEnabled), NameOf(ResetOrderType), NameOf(OneClickStop), NameOf(RightClickNetClip),
                    NameOf(AutoPull), "PullOnFlatten"
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' MarketModeCountdownTime is disabled while MarketModeCountdown is False. Every other property
    ''' is always enabled.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        If propertyname = NameOf(MarketModeCountdownTime) Then
            If MarketModeCountdown = False Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' A new GUID is generated for each instance, so ObjectId differs between instances and between
    ''' runs and is never saved.
    ''' </summary>
    Dim mConfigID As String = Guid.NewGuid.ToString

    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    ''' <summary>
    ''' Fixed display name, the same for every instance. Instances are told apart by ObjectId.
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Contract"
        End Get
    End Property
End Class
End Namespace
