Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports System.ComponentModel
Imports System.Linq

Namespace Options.GlobalConfig
''' <summary>
''' The Configurable caption and the SharedSettingsChanged category tie this class to the options
''' global click-trading group of shared settings.
''' </summary>
<Configurable("Option Click Trading")>
<[SharedSettingsChanged](SharedSettingsChangedCategory.OptionsGlobalClickTrading)>
Friend Class OptionsClickTradingConfig
    Implements IConfigurable
    Implements APIPlus.ISettings

#Region "ISettings"

    ''' <summary>
    ''' Values read here go into the shared instance held by SharedSettingsHost.Instance, not into
    ''' Me. Loading through any instance changes the global settings, while SaveSettings writes Me,
    ''' so the two match only when Me is that shared instance.
    ''' </summary>
    Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings

        Try
            ' If the node is Nothing or has no OptionsClickTrading element, the current values are
            ' kept unchanged.
            If poNode IsNot Nothing Then
                ' descendant-or-self means the element can be poNode itself or nested anywhere
                ' below it. Only the first match is used.
                Dim loNode = poNode.SelectSingleNode("descendant-or-self::OptionsClickTrading")
                If Not loNode Is Nothing Then
                    ConfigUtil.RestoreConfigSettings(SharedSettingsHost.Instance.OptionsGlobalClickTradingConfig, loNode, False, ConfigContext.Default)
                End If
            End If

        Catch ex As Exception
            ' Errors are traced and swallowed so that loading the other settings can continue. The
            ' caller gets no signal that this section failed.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub

    Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
        Try
            If poNode IsNot Nothing Then
                ' The XPath also matches poNode itself and deeper descendants. Each match below
                ' poNode is removed from its own parent, and poNode itself is kept.
                For Each loNode As System.Xml.XmlNode In poNode.SelectNodes("descendant-or-self::OptionsClickTrading").Cast(Of System.Xml.XmlNode)().ToList()
                    If loNode IsNot poNode Then loNode.ParentNode.RemoveChild(loNode)
                Next
                ' The new element is created from poNode's owner document so it can be appended to
                ' poNode. An element from another document would be rejected.
                Dim loOptionsClickTradingConfigTempl As System.Xml.XmlNode = poNode.OwnerDocument.CreateElement("OptionsClickTrading")
                ConfigUtil.SaveConfigSettings(Me, loOptionsClickTradingConfigTempl, False, False, ConfigContext.Default, True)

                ' An element with nothing written into it is not appended. Because old elements
                ' were removed above, poNode then has no OptionsClickTrading element, and a later
                ' LoadSettings leaves the current values as they are.
                If Not IsEmptyXMLElement(loOptionsClickTradingConfigTempl) Then
                    poNode.AppendChild(loOptionsClickTradingConfigTempl)
                End If
            End If
        Catch ex As Exception
            ' As in LoadSettings, a failure is only traced and not rethrown. Saving the other
            ' sections can continue without this one.
            modTrace.TraceException(TraceLevel.Error, ex, "", "")
        End Try
    End Sub


#End Region

    ''' <summary>
    ''' Each initial value here must match the DefaultValue attribute on its property. If they
    ''' differ, a fresh instance reports a non-default value as default.
    ''' </summary>
    Private mbLeftJoinPrice As Boolean = True
    Private mbLeftJoinSize As Boolean = False
    Private mbLeftJoinEdge As Boolean = False
    Private mbLeftJoinLastTradePrice As Boolean = False
    Private mbEnableTradeThruTheoProtection As Boolean = False
    Private mdblTradeThruTheoSlippageInTicks As Double = 0.0
    Private mintPricePromptLevelsOptions As Integer = 4
    Private mintPricePromptLevelsFutures As Integer = 4
    Private mintOptionQuantity As Integer = 0
    Private mintFutureQuantity As Integer = 0
    Private mbUseSizeAsQuantityForPrice As Boolean = False
    Private mbUseSizeAsQuantityForSize As Boolean = False
    Private mbUseSizeAsQuantityForEdge As Boolean = False
    Private mbUseSizeAsQuantityForNetEdge As Boolean = False
    Private mintMaxQuantity As Integer = 0
    Private mblnViewOnlyAnalyzer As Boolean = False
    Private mblnDisablePopulateWithHedgeQuantity As Boolean = False
    ''' <summary>
    ''' The DefaultValue attribute on EntryMethodAnalyzerContract is the string "1", which parses to
    ''' ContractWindow = 1. Renumbering the enum changes which member that string names.
    ''' </summary>
    Private meEntryMethodAnalyzerContract As EntryMethodsContractWindow = EntryMethodsContractWindow.ContractWindow
    ''' <summary>
    ''' The DefaultValue strings "2" on this and the two strategy entry methods parse to PricePrompt
    ''' = 2.
    ''' </summary>
    Private meEntryMethodAnalyzerContractMonth As EntryMethodsCWPP = EntryMethodsCWPP.PricePrompt
    Private mblnViewOnlySheet As Boolean = False
    Private mblnViewOnlySolver As Boolean = False
    Private mblnViewOnlyOptionStrategies As Boolean = False
    Private meEntryMethodOnPriceSize As EntryMethodsCWPP = EntryMethodsCWPP.PricePrompt
    Private meEntryMethodOnNetEdge As EntryMethodsCWPP = EntryMethodsCWPP.PricePrompt

#Region "Price Prompt Trading"

    'Left Join Price +
    ''' <summary>
    ''' The price to be joined.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>checked left click = join, right click hit or lift unchecked left click = hit or lift, right click = join. 
    ''' This size applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Price", "<h4>JOIN WHEN LEFT CLICKING ON PRICE</h4><hr> " & _
    "<ul><li>Checked: Left click = join,  Right click hit or lift.</li> " & _
    "<li>Unchecked: Left click  = hit or lift, Right click = join.</li></ul>  " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul> " & _
    "<li>This size applies to the options sheet, option strategy solver, option strategies window and FaST board.</li></ul>", CustomGroup:="Price Prompt Order Join"), DefaultValue(True)>
    Public Property LeftJoinPrice() As Boolean
        Get
            Return mbLeftJoinPrice
        End Get
        Set(ByVal value As Boolean)
            ' No role check is made here. Any caller can change this value, while the edge and
            ' last-trade variants need ANTS1.
            mbLeftJoinPrice = value
        End Set
    End Property

    'Left Join Size +
    ''' <summary>
    ''' The size to be joined.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>checked left click = join, right click hit or lift unchecked left click = hit or lift, right click = join. 
    ''' This size applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Size", "<h4>JOIN WHEN LEFT CLICKING ON SIZE</h4><hr> " & _
    "<ul><li>Checked: Left click = join,  Right click hit or lift.</li> " & _
    "<li>Unchecked: Left click  = hit or lift, Right click = join.</li></ul>   " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul> " & _
    "<li>This size applies to the options sheet, option strategy solver, option strategies window and FaST board.</li></ul>", CustomGroup:="Price Prompt Order Join"), DefaultValue(False)>
    Public Property LeftJoinSize() As Boolean
        Get
            Return mbLeftJoinSize
        End Get
        Set(ByVal value As Boolean)
            mbLeftJoinSize = value
        End Set
    End Property

    'Left Join Edge +
    ''' <summary>
    ''' The edge to be joined.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>checked left click = join, right click hit or lift unchecked left click = hit or lift, right click = join. 
    ''' This size applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Edge", "<h4>JOIN WHEN LEFT CLICKING ON EDGE</h4><hr> " & _
    "<ul><li>Checked: Left click = join,  Right click hit or lift.</li> " & _
    "<li>Unchecked: Left click  = hit or lift, Right click = join.</li></ul>  " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul>  " & _
    "<li>This size applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul>", CustomGroup:="Price Prompt Order Join"), DefaultValue(False)>
    Public Property LeftJoinEdge() As Boolean
        Get
            Return mbLeftJoinEdge
        End Get
        Set(ByVal value As Boolean)
            ' A caller outside role ANTS1 can assign here without error, but the value is dropped
            ' and the old value stays. This applies to every caller of the setter, so a later read
            ' can differ from what was just set.
            If GlobalCore.Host.UserData.InRoleANTS1 Then mbLeftJoinEdge = value
        End Set
    End Property

    'Left Join Select Greek Last Trade Price +
    ''' <summary>
    ''' The last trade price to be joined.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>checked left click = join, right click hit or lift unchecked left click = hit or lift, right click = join. 
    ''' This applies to last trade under over and last trade under over diff on the options sheet.
    ''' </remarks>
    <PropertyConfig("Last Trade Over Under", "<h4>JOIN WHEN LEFT CLICKING ON LAST TRADE UNDER OVER</h4><hr> " & _
    "<ul><li>Checked: Left click = join,  Right click hit or lift.</li> " & _
    "<li>Unchecked: Left click  = hit or lift, Right click = join.</li></ul>  " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul> " & _
    "<li>This applies to last trade under over and last trade under over diff on the options sheet.</li></ul> ", CustomGroup:="Price Prompt Order Join"), DefaultValue(False)>
    Public Property LeftJoinLastTradePrice() As Boolean
        Get
            Return mbLeftJoinLastTradePrice
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mbLeftJoinLastTradePrice = value
        End Set
    End Property

    'Enable Trade Thru Theo Protection +
    ''' <summary>
    ''' Determines if trade thru theo protection is enabled.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Prior to price prompt being shown a warning will display if the price is through the theoretical value. 
    ''' After warning is told see okay the price prompt will display. 
    ''' This applies to the options sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Enable", "<h4>ENABLE TRADE THRU THEORETICAL VALUE WARNING</h4><hr> " & _
    " Prior to price prompt being shown a warning will display if the price is through the theoretical value.  " & _
    "After warning is confirmed the price prompt will display. " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul>  " & _
    "<li>This applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul> ",
    CustomGroup:="Price Prompt Trade Thru Theo Warning"), DefaultValue(False)>
    Public Property EnableTradeThruTheoWarning() As Boolean
        Get
            Return mbEnableTradeThruTheoProtection
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mbEnableTradeThruTheoProtection = value
        End Set
    End Property

    'Enable Trade Thru Theo Protection Slippage +
    ''' <summary>
    ''' The amount of slippage allowed.
    ''' </summary>
    ''' <value>Double</value>
    ''' <returns>Double</returns>
    ''' <remarks>Set the amount in options ticks for slippage through the theoretical value. 
    ''' This applies to the options sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Slippage", "<h4>AMOUNT OF SLIPPAGE ALLOWED</h4><hr>" & _
    "Set the amount in options ticks for slippage through the theoretical value. " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul><li>This applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul> ",
 DisplayDecimals:=5, MaxValue:=99, MinValue:=-99, ValueIncrement:=1,
 CustomGroup:="Price Prompt Trade Thru Theo Warning"), DefaultValue(0)> <ModelManagement.SeriesChange(SeriesChange.Advanced)> Public Property TradeThruTheoSlippageInTicks() As Double
        Get
            Return mdblTradeThruTheoSlippageInTicks
        End Get
        Set(ByVal value As Double)
            ' The value is in option ticks and may be negative, since the attribute allows -99 to
            ' 99. It is a Double, and the editor shows up to five decimals.
            If GlobalCore.Host.UserData.InRoleANTS1 Then mdblTradeThruTheoSlippageInTicks = value
        End Set
    End Property

    'Price Prompt Page Navigation +
    ''' <summary>
    ''' The number of visible price levels for the price prompt order entry method.
    ''' </summary>
    <PropertyConfig("Options", "<h4>Options Order Entry Price Prompt Levels</h4><hr>" & _
    "Set the number of visible price levels for the price prompt order entry method when used for submitting options orders.",
    CustomGroup:="Price Prompt Order Entry Levels",
    CustomEditor:="CommitOnlyNumSpin",
     DisplayDecimals:=0, MaxValue:=20, MinValue:=1, ValueIncrement:=1), DefaultValue(4)>
    Public Property PricePromptLevelsOptions() As Integer
        Get
            Return mintPricePromptLevelsOptions
        End Get
        Set(ByVal value As Integer)
            ' The setter does not clamp to the 1 to 20 range in the attribute. Only the editor
            ' applies that range, so code or restored XML can store 0, a negative number or more
            ' than 20.
            If GlobalCore.Host.UserData.InRoleANTS1 Then mintPricePromptLevelsOptions = value
        End Set
    End Property

    <PropertyConfig("Futures", "<h4>Futures Order Entry Price Prompt Levels</h4><hr>" & _
    "Set the number of visible price levels for the price prompt order entry method when used for submitting futures orders.",
     CustomGroup:="Price Prompt Order Entry Levels",
     CustomEditor:="CommitOnlyNumSpin",
     DisplayDecimals:=0, MaxValue:=20, MinValue:=1, ValueIncrement:=1), DefaultValue(4)>
    Public Property PricePromptLevelsFutures() As Integer
        Get
            Return mintPricePromptLevelsFutures
        End Get
        Set(ByVal value As Integer)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mintPricePromptLevelsFutures = value
        End Set
    End Property

#End Region

#Region "Default Quantity"

    'Option Quantity +
    ''' <summary>
    ''' Returns the amount for global default for options trading.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks>Typically used in price prompt order entry. Follows the qty and global max for price prompt orders.</remarks>
    <PropertyConfig("Options", "<h4>Options Default Quantity</h4><hr>" & _
    "The global default trading quantity for options.",
    CustomGroup:="Default Quantities", CustomEditor:="CommitOnlyNumSpin",
 DisplayDecimals:=0, MaxValue:=5000, MinValue:=0, ValueIncrement:=1), DefaultValue(0)> Public Property OptionQuantity() As Integer
        Get
            Return mintOptionQuantity
        End Get
        Set(ByVal value As Integer)
            ' The setter does not check the 0 to 5000 range from the attribute. Zero is both the
            ' default and the lower bound.
            mintOptionQuantity = value
        End Set
    End Property

    'Future Quantity +
    ''' <summary>
    ''' Returns the amount for global default for future trading.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks>Typically used in price prompt order entry. Follows the qty and global max for price prompt orders. </remarks>
    <PropertyConfig("Futures", "<h4>Futures Default Quantity</h4><hr>" & _
    "The global default trading quantity for futures.",
    CustomGroup:="Default Quantities", CustomEditor:="CommitOnlyNumSpin",
 DisplayDecimals:=0, MaxValue:=5000, MinValue:=0, ValueIncrement:=1), DefaultValue(0)> Public Property FutureQuantity() As Integer
        Get
            Return mintFutureQuantity
        End Get
        Set(ByVal value As Integer)
            mintFutureQuantity = value
        End Set
    End Property

#End Region

#Region "Use Size as Quantity"

    'Use Size as Quantity for Price +
    ''' <summary>
    ''' Determines the use of bid and offer size as the quantity to trade for option strategies when clicking on price.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Uses bid size when clicking bid price and uses offer size when clicking offer price for option strategies. 
    ''' This applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Price", "<h4>USE SIZE AS QUANTITY FOR PRICE</h4><hr> " & _
    "<ul><li>Use the bid size as the quantity to trade when clicking on the  bid price " & _
    "for option strategies.</li>  " & _
    "<li>Use the offer size as the quantity to trade when clicking on the offer price " & _
    "for option strategies.</li></ul> " & _
    " <h5>Comments:</h5><hr> " & _
    "<ul><li>This applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul>",
    CustomGroup:="Use Size as Trade Quantity"), DefaultValue(False)>
    Public Property UseSizeAsQuantityForPrice() As Boolean
        Get
            Return mbUseSizeAsQuantityForPrice
        End Get
        Set(ByVal value As Boolean)
            ' No role check is made here. The price and size flags are open to all callers, while
            ' the edge and net-edge flags need ANTS1.
            mbUseSizeAsQuantityForPrice = value
        End Set
    End Property

    'Use Size as Quantity for Size +
    ''' <summary>
    ''' Determines the use of bid and offer size as the quantity to trade for option strategies when clicking on size.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Uses bid size when clicking bid size and uses offer size when clicking offer size for option strategies. 
    ''' This applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Size", "<h4>USE SIZE AS QUANTITY FOR SIZE</h4><hr> " & _
    "<ul><li>Use the bid size as the quantity to trade when clicking on the bid size " & _
            "for option strategies.</li>  " & _
    "<li>Use the offer size as the quantity to trade when clicking on the offer size " & _
            "for option strategies.</li></ul> " & _
    " <h5>Comments:</h5><hr> " & _
    "<ul><li>This applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul>",
    CustomGroup:="Use Size as Trade Quantity"), DefaultValue(False)>
    Public Property UseSizeAsQuantityForSize() As Boolean
        Get
            Return mbUseSizeAsQuantityForSize
        End Get
        Set(ByVal value As Boolean)
            mbUseSizeAsQuantityForSize = value
        End Set
    End Property

    'Use Size as Quantity for Edge +
    ''' <summary>
    ''' Determines the use of bid and offer size as the quantity to trade for option strategies when clicking on edge.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Uses bid size when clicking bid edge and uses offer size when clicking offer edge for option strategies. 
    ''' This applies to the option sheet, solver, option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Edge", "<h4>USE SIZE AS QUANTITY FOR EDGE</h4><hr> " & _
    "<ul><li>Use the bid size as the quantity to trade when clicking on the bid edge " & _
            "for option strategies.</li>  " & _
    "<li>Use the offer size as the quantity to trade when clicking on the offer edge " & _
            "for option strategies.</li></ul> " & _
    " <h5>Comments:</h5><hr> " & _
    "<ul><li>This applies to the options sheet, option strategy solver, option strategies window, and FaST board.</li></ul>",
    CustomGroup:="Use Size as Trade Quantity"), DefaultValue(False)>
    Public Property UseSizeAsQuantityForEdge() As Boolean
        Get
            Return mbUseSizeAsQuantityForEdge
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mbUseSizeAsQuantityForEdge = value
        End Set
    End Property

    'Use Size as Quantity for Net Edge +
    ''' <summary>
    ''' Determines the use of bid and offer size as the quantity to trade for option strategies when clicking on net edge.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Uses the size relative to the net edge when clicking on the net edge for option strategies. 
    ''' This applies to the option strategies window and FaST board.
    ''' </remarks>
    <PropertyConfig("Net Edge", "<h4>USE SIZE AS QUANTITY FOR NET EDGE</h4><hr> " & _
    "<ul><li>Use the size relative to the net edge as the quantity to trade " & _
            "when clicking on the net edge for option strategies.</li></ul> " & _
    " <h5>Comments:</h5><hr> " & _
    "<ul><li>This applies to the option strategies window and FaST board.</li></ul> ",
    CustomGroup:="Use Size as Trade Quantity"), DefaultValue(False)>
    Public Property UseSizeAsQuantityForNetEdge() As Boolean
        Get
            Return mbUseSizeAsQuantityForNetEdge
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mbUseSizeAsQuantityForNetEdge = value
        End Set
    End Property

    'Max Quantity +
    ''' <summary>
    ''' Determines the maximum quantity to trade when pressing on the bid and offer size and 
    ''' net edge if active.
    ''' </summary>
    ''' <value>Integer</value>
    ''' <returns>Integer</returns>
    ''' <remarks>Price, size and edge applies to the options sheet. Price and size  applies
    ''' to the solver, option strategies window and FaST board. Net edge applies to the 
    ''' option strategies window. This does not override any risk parameter.
    ''' </remarks>
    <PropertyConfig("Max Quantity", "<h4>MAX QUANTITY</h4><hr>" & _
    " <ul><li>The maximum quantity to trade when pressing on the bid size, offer " & _
            "size and net edge . " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul> " & _
    "<li>Price, size and edge applies to the options sheet.</li> " & _
    "<li>Price and size  applies to the option sheet, option strategy solver, option strategies " & _
            "window, and FaST board.</li> " & _
    "<li>Net edge applies to the option strategies window.</li>  " & _
    "<li>This does not override any risk parameter.</li></ul>",
    CustomGroup:="Use Size as Trade Quantity", MinValue:=1), DefaultValue(0)> Public Property MaxQuantity() As Integer
        Get
            Return mintMaxQuantity
        End Get
        Set(ByVal value As Integer)
            ' The setter does not check the range. The field starts at 0 while the attribute's
            ' MinValue is 1, so the editor's lower bound and the stored default differ.
            mintMaxQuantity = value
        End Set
    End Property

#End Region

#Region "ANALYZER"

    'View Only Analyzer +
    ''' <summary>
    ''' Determines if click trading is allowed on all portfolio analyzers.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Prevents click trading on all portfolio analyzer windows.</remarks>
    <PropertyConfig("View Only", "<h4>PORTFOLIO ANALYZER VIEW ONLY</h4><hr>" & _
    "Prevent click trading on all portfolio analyzers.", CustomGroup:="Portfolio Analyzer"), DefaultValue(False)>
    Public Property ViewOnlyAnalyzer() As Boolean
        Get
            Return mblnViewOnlyAnalyzer
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mblnViewOnlyAnalyzer = value
        End Set
    End Property

    'Disable Populate with Hedge Quantity +
    ''' <summary>
    ''' Disables auto populate the quantity field with the delta value when clicking on
    ''' the contract or contract month delta.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Disables auto populating quantity with delta on contract and contract month reports.</remarks>
    <PropertyConfig("Disable Hedge Quantity", "<h4>DISABLE HEDGE QUANTITY</h4><hr>" & _
    "Disable auto populatation of the quantity with the delta amount. " & _
    "<h5>Comments:</h5><hr> " & _
    "<ul> " & _
    "<li>This applies to contract and contract month reports.</li></ul>", CustomGroup:="Portfolio Analyzer"), DefaultValue(False)>
    Public Property DisablePopulateWithHedgeQuantity() As Boolean
        Get
            Return mblnDisablePopulateWithHedgeQuantity
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mblnDisablePopulateWithHedgeQuantity = value
        End Set
    End Property

    'Default Entry Method Analysis Window (Contract) +
    ''' <summary>
    ''' Returns the default entry method for
    ''' analyzer windows for delta clicks.
    ''' </summary>
    ''' <value>EntryMethodsContractWindow</value>
    ''' <returns>EntryMethodsContractWindow</returns>
    ''' <remarks>Use view only to prevent click trading on all analyzer windows.</remarks>
    <PropertyConfig("Contract Slide", "<h4>CONTRACT SLIDE - ORDER ENTRY METHOD</h4><hr>" & _
    "Choose the order entry method when the delta is clicked. " & _
    " The delta's quantity is used for the trade's quantity. This defaults to the front month. " & _
    " To disable click trading on all analyzer windows set the view only.",
    CustomGroup:="Portfolio Analyzer"), DefaultValue(GetType(EntryMethodsContractWindow), "1")> _
    Public Property EntryMethodAnalyzerContract() As EntryMethodsContractWindow
        Get
            Return meEntryMethodAnalyzerContract
        End Get
        Set(ByVal value As EntryMethodsContractWindow)
            If GlobalCore.Host.UserData.InRoleANTS1 Then meEntryMethodAnalyzerContract = value
        End Set
    End Property


    'Default Entry Method Analysis Window (Contract Month) +
    ''' <summary>
    ''' Returns the default entry method for
    ''' contract month analyzer windows for delta clicks.
    ''' </summary>
    ''' <value>EntryMethodsCWPP</value>
    ''' <returns>EntryMethodsCWPP</returns>
    ''' <remarks>User can set to view only to disable click trading on all analyzer windows.</remarks>
    <PropertyConfig("Contract Month Slide", "<h4>CONTRACT MONTH SLIDE - ORDER ENTRY METHOD</h4><hr>" & _
    "Choose the order entry method when the delta is clicked. " & _
    " The delta's quantity is used for the trade's quantity. " & _
    " This defaults to the market. To disable click trading " & _
    "on all analyzer windows set the view only.",
    CustomGroup:="Portfolio Analyzer"), DefaultValue(GetType(EntryMethodsCWPP), "2")> Public Property EntryMethodAnalyzerContractMonth() As EntryMethodsCWPP
        Get
            Return meEntryMethodAnalyzerContractMonth
        End Get
        Set(ByVal value As EntryMethodsCWPP)
            If GlobalCore.Host.UserData.InRoleANTS1 Then meEntryMethodAnalyzerContractMonth = value
        End Set
    End Property

#End Region

#Region "Sheet"

    'View Only Sheet +
    ''' <summary>
    ''' Determines if click trading is allowed on all option sheets.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Prevents click trading on all option sheets.</remarks>
    <PropertyConfig("View Only", "<h4>OPTION SHEETS VIEW ONLY</h4><hr>" & _
    "Prevent click trading on all option sheet windows.", CustomGroup:="Option Sheets"), DefaultValue(False)>
    Public Property ViewOnlySheet() As Boolean
        Get
            Return mblnViewOnlySheet
        End Get
        Set(ByVal value As Boolean)
            ' No role check is made here, unlike ViewOnlySolver and ViewOnlyOptionStrategies. Any
            ' caller can change this value.
            mblnViewOnlySheet = value
        End Set
    End Property

#End Region

#Region "Solver"

    'View Only Solver +
    ''' <summary>
    ''' Determines if click trading is allowed on the option strategy solver.
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Prevents click trading on the option strategy solver.
    ''' </remarks>
    <PropertyConfig("View Only", "<h4>OPTION STRATEGY SOLVER VIEW ONLY</h4><hr>" & _
    "Prevent click trading on the option strategy solver.",
     CustomGroup:="Option Strategy Solver"), DefaultValue(False)>
    Public Property ViewOnlySolver() As Boolean
        Get
            Return mblnViewOnlySolver
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mblnViewOnlySolver = value
        End Set
    End Property

#End Region

#Region "FaST Board/OptionStrategies"

    'View Only Option Strategies +
    ''' <summary>
    ''' Determines if click trading is on option strategies windows and FaST boards
    ''' </summary>
    ''' <value>Boolean</value>
    ''' <returns>Boolean</returns>
    ''' <remarks>Prevents click trading on all option strategies windows and FaST boards.</remarks>
    <PropertyConfig("View Only", "<h4>OPTION STRATEGIES VIEW ONLY</h4><hr>" & _
    "Prevent click trading on all option strategies windows " & _
    "and FaST boards.", CustomGroup:="Option Strategies & FaST Board"), DefaultValue(False)>
    Public Property ViewOnlyOptionStrategies() As Boolean
        Get
            Return mblnViewOnlyOptionStrategies
        End Get
        Set(ByVal value As Boolean)
            If GlobalCore.Host.UserData.InRoleANTS1 Then mblnViewOnlyOptionStrategies = value
        End Set
    End Property

    'Default Entry Method Price and Size (Option Strategies) +
    ''' <summary>
    ''' Returns the default entry method for
    ''' option strategies windows and fast boards
    ''' for price and size clicks
    ''' </summary>
    ''' <value>EntryMethodsCWPP</value>
    ''' <returns>EntryMethodsCWPP</returns>
    ''' <remarks>This defaults to the price prompt. To disable click trading 
    ''' on all option strategies windows set the view only option to true.</remarks>
    <PropertyConfig("Price and Size", "<h4>PRICE AND SIZE - ORDER ENTRY METHOD</h4><hr>" & _
    "Choose the order entry method when the price or size is clicked.",
    CustomGroup:="Option Strategies & FaST Board"), DefaultValue(GetType(EntryMethodsCWPP), "2")> Public Property EntryMethodOnPriceSize() As EntryMethodsCWPP
        Get
            Return meEntryMethodOnPriceSize
        End Get
        Set(ByVal value As EntryMethodsCWPP)
            If GlobalCore.Host.UserData.InRoleANTS1 Then meEntryMethodOnPriceSize = value
        End Set
    End Property

    'Default Entry Method Net Edge (Option Strategies) +
    ''' <summary>
    ''' Returns the default entry method for
    ''' option strategies windows and fast boards
    ''' for net edge clicks
    ''' </summary>
    ''' <value>EntryMethodsCWPP</value>
    ''' <returns>EntryMethodsCWPP</returns>
    ''' <remarks>This defaults to the price prompt. 
    ''' To disable click trading on all option strategies windows set the view
    ''' only option to true.</remarks>
    <PropertyConfig("Net Edge", "<h4>NET EDGE - ORDER ENTRY METHOD</h4><hr>" & _
    "Choose the order entry method when the net edge is clicked.",
    CustomGroup:="Option Strategies & FaST Board"), DefaultValue(GetType(EntryMethodsCWPP), "2")> Public Property EntryMethodOnNetEdge() As EntryMethodsCWPP
        Get
            Return meEntryMethodOnNetEdge
        End Get
        Set(ByVal value As EntryMethodsCWPP)
            If GlobalCore.Host.UserData.InRoleANTS1 Then meEntryMethodOnNetEdge = value
        End Set
    End Property

#End Region
#Region "IConfigurable"

    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Options.Click Trading"
        End Get
    End Property

    ''' <summary>
    ''' Filters the property list by the current user's role. Within the Select/Case
    ''' each named property returns a Boolean for the filter.
    ''' </summary>
    ''' <param name="propertyname">The name of the property to test.</param>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        ' Users in role ANTS1 get False for every property name. Users in role ANTSAuto1 but not
        ' ANTS1 get True only for the listed names. Users in neither role get False for every
        ' name, but the setters for the listed properties still ignore their changes because those
        ' setters check ANTS1.
        If GlobalCore.Host.UserData.InRoleANTS1 Then
            Return False
        ElseIf GlobalCore.Host.UserData.InRoleANTSAuto1 Then
            Select Case propertyname
                ' This list matches the properties whose setters are gated on ANTS1. A property
                ' added to one place and not the other is either shown to ANTSAuto1 users with
                ' edits that do nothing, or handled by the filter but editable by anyone.
                Case "LeftJoinEdge",
                "LeftJoinLastTradePrice",
                "EnableTradeThruTheoWarning",
                "TradeThruTheoSlippageInTicks",
                "PricePromptLevelsOptions",
                "PricePromptLevelsFutures",
                "UseSizeAsQuantityForEdge",
                "UseSizeAsQuantityForNetEdge",
                "ViewOnlyAnalyzer",
                "DisablePopulateWithHedgeQuantity",
                "EntryMethodAnalyzerContract",
                "EntryMethodAnalyzerContractMonth",
                "ViewOnlySolver",
                "ViewOnlyOptionStrategies",
                "EntryMethodOnPriceSize",
                "EntryMethodOnNetEdge"
                    Return True
                Case Else
                    Return False
            End Select
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Some properties depend on the values of other properties in this class.
    ''' Returns whether the named property is enabled in the current state.
    ''' </summary>
    ''' <param name="propertyname">The name of the property to test.</param>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Each check below can only turn the flag off, so their order does not matter and one
        ' match is enough to disable the property. Names not mentioned here are always enabled.
        Dim lblnEnabled As Boolean = True
        'Max Quantity depends use size as quantity for price, size, edge, net edge
        If propertyname = "MaxQuantity" AndAlso
            mbUseSizeAsQuantityForPrice = False AndAlso
            mbUseSizeAsQuantityForSize = False AndAlso
            mbUseSizeAsQuantityForEdge = False AndAlso
            mbUseSizeAsQuantityForNetEdge = False _
            Then
            lblnEnabled = False
        End If

        ' Only the net-edge entry method is disabled by this view-only flag.
        ' EntryMethodOnPriceSize stays enabled even when option strategies are view only.
        If mblnViewOnlyOptionStrategies AndAlso
            (propertyname = "EntryMethodOnNetEdge" _
            Or propertyname = "EntryMethodTheoOnSaved" _
            Or propertyname = "EntryMethodTheoOnRFQ") _
            Then
            lblnEnabled = False
        End If

        ' View-only on analyzers disables both analyzer entry methods and the hedge-quantity
        ' switch.
        If ViewOnlyAnalyzer AndAlso
            (propertyname = "EntryMethodAnalyzerContract" _
            Or propertyname = "DisablePopulateWithHedgeQuantity" _
            Or propertyname = "EntryMethodAnalyzerContractMonth") _
            Then
            lblnEnabled = False
        End If

        ' View-only on sheets disables all four left-join switches, including the two that only
        ' ANTS1 users can change.
        If ViewOnlySheet AndAlso
            (propertyname = "LeftJoinPrice" _
            Or propertyname = "LeftJoinSize" _
            Or propertyname = "LeftJoinEdge" _
            Or propertyname = "LeftJoinLastTradePrice") _
            Then
            lblnEnabled = False
        End If

        ' Slippage only matters while the warning is on, so it is greyed out while
        ' EnableTradeThruTheoWarning is False.
        If EnableTradeThruTheoWarning = False AndAlso
            propertyname = "TradeThruTheoSlippageInTicks" Then
            lblnEnabled = False
        End If

        Return lblnEnabled
    End Function

    ''' <summary>
    ''' A new GUID is made for each instance and is never saved. ObjectId therefore differs between
    ''' instances and between runs.
    ''' </summary>
    Private msConfigID As String = System.Guid.NewGuid.ToString

    ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "Click Trading"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Undefined = 0 is the value an uninitialised or unknown stored integer becomes. It is shown
    ''' as "(none)".
    ''' </summary>
    Public Enum EntryMethodsCWPP As Integer
        <Description("(none)")>
        Undefined = 0
        <Description("Contract Window")>
        ContractWindow = 1
        <Description("Price Prompt")>
        PricePrompt = 2
    End Enum

    ''' <summary>
    ''' This enum repeats the first two members of EntryMethodsCWPP with the same numbers but leaves
    ''' out PricePrompt. The contract analyzer cannot be set to price prompt.
    ''' </summary>
    Public Enum EntryMethodsContractWindow As Integer
        <Description("(none)")>
        Undefined = 0
        <Description("Contract Window")>
        ContractWindow = 1
    End Enum

End Class
End Namespace
