' Adapts spread-strategy settings and leg-market pricing attributes into objects that implement
' IConfigurable, so the grid configuration framework can show and edit them as property sets.
' MarketCreationParamWrapper and QuotationPricingParamWrapper hold no settings of their own: each
' property getter and setter reads or writes a member of the SpreadDefinition passed to the
' constructor, or of that definition's QuotationPricingParameters. MarketDetailsParamWrapper is a
' read-only view of one leg Market's pricing attributes, plus the buy/sell side it was given.
' Every instance creates a new GUID string as its ObjectId, and answers FilterProperty and
' IsEnabled per property name.
Imports System.Collections.Concurrent
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Security
Imports System.Xml.Serialization
Imports System.Linq
Imports System.Globalization


Imports T4.MarketDepth
Imports DALLEDEX.APIPlus
Imports T4.API
Imports DALLEDEX.Plugin
Imports T4.T4Message
Imports T4.Definitions
Imports T4.Screen
Imports DALLEDEX.T4Spreader
Imports DALLEDEX.T4Spreader.Defintion
Imports T4.Tools
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration


#Region "Configuration Wrapper Classes"

#Region "StrategyCreationParamWrapper"

''' <summary>
''' Exposes market-generation and strategy-formula settings of one SpreadDefinition under the "Legs"
''' category, reporting StrategyFormula differently depending on two flags of that same definition.
''' </summary>
<Configurable("")>
Class MarketCreationParamWrapper
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

    ''' <summary>
    ''' Assigned once in the constructor and never checked for Nothing, while every property and
    ''' both per-property queries dereference it, so the wrapper needs a real definition before any
    ''' member is used.
    ''' </summary>
    Private moSpreadDefinition As SpreadDefinition

    ''' <summary>
    ''' A fresh GUID per instance, so two wrappers built over the same definition still report
    ''' different ObjectIds, and a rebuilt wrapper does not keep the old id.
    ''' </summary>
    Private msConfigID As String = System.Guid.NewGuid.ToString
    <CLSCompliant(False)>
    Sub New(ByVal poSpreadDefinition As SpreadDefinition)
        moSpreadDefinition = poSpreadDefinition
    End Sub

    ''' <summary>
    ''' Passes the generation mode straight through to the definition; the HTML in the attribute is
    ''' help text describing the four matching modes offered to the user.
    ''' </summary>
    <PropertyConfig("Market Generation Mode",
         "<h4>Market Generation Mode</h4>" &
        "<p>For use when leg's <i>Fixed Market</i> shows <i>&lt;No Market&gt;</i></p>" &
        "<p><u>Adjacent Expiries</u>:</p>" &
        "<p>Expiries with the same maturity are matched across all legs.</>" &
        "<p><u>Sequential Expiries</u>:</p>" &
        "<p>The closest expiries are matched followed by the matching of the second closest expiries and so on. This matching continues until all expiries are exhausted for any of the constituent legs.</p>" &
         "<p><u>Nearest Adjacent Expiries</u>:</p>" &
         "<p>Matches expiries of most proximity to the expiry of the preceeding leg until the same expiry is reached or the expiry is of longer maturity.</p>" &
         "<p><u>Sequential Calendars</u>:</p>" &
         "<p>Matches expiries sequentially to expiries of larger maturity for 2-legged strategies. It creates forward marching calendar strategies.</p>")>
    Public Property MarketGeneration As MarketGeneration
        Get
            Return moSpreadDefinition.MarketGeneration
        End Get
        Set(value As MarketGeneration)
            moSpreadDefinition.MarketGeneration = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes the definition's formula text directly; whether the field can be edited is
    ''' decided by IsEnabled below, not by this property.
    ''' </summary>
    <PropertyConfig("Strategy Formula",
        "<h5>Strategy Formula</h5>" &
        "<p>Arithmetic formula representing the defined strategy. Built from current leg definitions. Read Only.</p>")>
    Public Property StrategyFormula As String
        Get
            Return moSpreadDefinition.StrategyFormula
        End Get
        Set(value As String)
            moSpreadDefinition.StrategyFormula = value
        End Set
    End Property

    ''' <summary>
    ''' A fixed category name that groups this wrapper's properties together; it is the only wrapper
    ''' in the file that uses "Legs".
    ''' </summary>
    Public ReadOnly Property Category() As String Implements T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Legs"
        End Get
    End Property

    ''' <summary>
    ''' Returns True in exactly one case: the name is "StrategyFormula" and the definition's
    ''' EnabledAdvancedPricing is False. For example, with advanced pricing off, "StrategyFormula"
    ''' gives True and "MarketGeneration" gives False; with it on, both give False.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
        ' Compares against the exact property name string, so a renamed property would silently
        ' stop matching here and in IsEnabled.
        If propertyname = "StrategyFormula" Then
            If moSpreadDefinition.EnabledAdvancedPricing = False Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns False only for "StrategyFormula" while StrategyFormulaOverride is False; every other
    ''' property, and the formula once the override is set, reports as enabled.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled

        If propertyname = "StrategyFormula" Then
            If moSpreadDefinition.StrategyFormulaOverride = False Then
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns the per-instance GUID fixed at construction, so it stays the same for the life of
    ''' this wrapper.
    ''' </summary>
    Public ReadOnly Property ObjectId() As String Implements T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    ''' <summary>
    ''' A constant display name, identical for every instance regardless of which definition is
    ''' wrapped.
    ''' </summary>
    Public ReadOnly Property ObjectName() As String Implements T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Custom Strategy Market Creation"
        End Get
    End Property
End Class

#End Region


#Region "StrategyDetailsParamWrapper"

''' <summary>
''' Shows one leg Market's point value, minimum increment, denominator and annotated price code as
''' read-only properties under "Advanced Pricing", together with the side chosen for that leg.
''' </summary>
<Configurable("")>
Class MarketDetailsParamWrapper
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable


    ''' <summary>
    ''' Stored by the constructor and read by every pricing property, so all values reflect the
    ''' Market's current state at the time they are read.
    ''' </summary>
    Private moMarket As Market
    Private menSide As BuySell = BuySell.Undefined
    ''' <summary>
    ''' Fallback display name, kept when the market's description comes back null or whitespace.
    ''' </summary>
    Private msObjectName As String = "Leg"
    Private msConfigID As String = System.Guid.NewGuid.ToString
    ''' <summary>
    ''' The constructor dereferences poMarket.Display immediately, so the market must not be
    ''' Nothing; the description is fetched twice, once for the blank test and once for the
    ''' assignment.
    ''' </summary>
    <CLSCompliant(False)>
    Sub New(ByVal poMarket As Market, ByVal pmenSide As BuySell)
        moMarket = poMarket
        If String.IsNullOrWhiteSpace(moMarket.Display.Description(True)) = False Then
            msObjectName = moMarket.Display.Description(True)
        End If
        menSide = pmenSide
    End Sub


    ''' <summary>
    ''' Returns the market's point value unchanged; minValue -1 and eight display decimals are
    ''' metadata for the dialog only.
    ''' </summary>
    <PropertyConfig("PointValue", "Value of one point.",
                    minValue:=-1, displayDecimals:=8)>
    Public ReadOnly Property PointValue() As Decimal
        Get
            Return moMarket.PointValue
        End Get
    End Property

    <PropertyConfig("MinPriceIncrement", "Minimum price movement.",
                    minValue:=-1)>
    Public ReadOnly Property MinPriceIncrement() As Price
        Get
            Return moMarket.MinPriceIncrement
        End Get
    End Property

    ''' <summary>
    ''' Derived on every read from the market's Decimals through Price.DecimalsToDenominator rather
    ''' than stored, so it follows any change to the market's decimals.
    ''' </summary>
    <PropertyConfig("Denominator", "Price Denominator.")>
    Public ReadOnly Property Denominator() As Integer
        Get
            Return Price.DecimalsToDenominator(moMarket.Decimals)
        End Get
    End Property


    ''' <summary>
    ''' Returns the market's raw price code with a readable explanation appended by
    ''' AnnotatePriceCode, so the displayed string is longer than the stored code.
    ''' </summary>
    <PropertyConfig("PriceCode", "Custom code for the formatting of displayed prices with the use of the Denominator.")>
    Public ReadOnly Property PriceCode() As String
        Get
            Return AnnotatePriceCode(moMarket.PriceCode)
        End Get
    End Property

    ''' <summary>
    ''' Same category string as QuotationPricingParamWrapper, so both wrappers' properties appear
    ''' under one heading.
    ''' </summary>
    Public ReadOnly Property Category() As String Implements T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Advanced Pricing"
        End Get
    End Property

    ''' <summary>
    ''' Always False for every property name, unlike MarketCreationParamWrapper, which filters one
    ''' property conditionally.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
        Return False
    End Function

    ''' <summary>
    ''' Always True; the properties are still not editable because each is ReadOnly with no setter.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property ObjectId() As String Implements T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    Public ReadOnly Property ObjectName() As String Implements T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return msObjectName
        End Get
    End Property

    ''' <summary>
    ''' Returns the side given to the constructor; it carries no PropertyConfig attribute, unlike
    ''' the four pricing properties above.
    ''' </summary>
    Public ReadOnly Property Side() As BuySell
        Get
            Return menSide
        End Get
    End Property

    ''' <summary>
    ''' Prepends a non-blank prefix to the current name; calls add up, so starting from "Leg" two
    ''' calls with "1: " give "1: 1: Leg". Blank or null prefixes are ignored.
    ''' </summary>
    Public Sub SetObjectNamePrefix(ByVal psPrefix As String)
        If String.IsNullOrWhiteSpace(psPrefix) = False Then
            msObjectName = psPrefix + msObjectName
        End If
    End Sub

    ''' <summary>
    ''' Appends a non-blank suffix the same way; prefix and suffix calls can be mixed in any order,
    ''' each applying to the name as it stands then.
    ''' </summary>
    Public Sub SetObjectNameSuffix(ByVal psSuffix As String)
        If String.IsNullOrWhiteSpace(psSuffix) = False Then
            msObjectName += psSuffix
        End If
    End Sub

    ''' <summary>
    ''' Enhance meaning to PriceCode values to facilitate user selection from configuration dialog.
    ''' </summary>
    ''' <param name="psPriceCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function AnnotatePriceCode(ByVal psPriceCode As String) As String
        ' Starts as the input so every branch has a defined result; most branches keep the
        ' original code and add a bracketed description after it.
        Dim lsPriceCode As String = psPriceCode

        ' Matches the whole code string exactly, so "a" or " A" fall through to Case Else and come
        ' back unchanged.
        Select Case psPriceCode

            ' The one branch that replaces the code entirely instead of appending to it.
            Case ""

                lsPriceCode = "NONE (Denominator Divide)"

            Case "0"

                lsPriceCode = psPriceCode & " (Denominator Divide)"

            ' Several letters share one branch with an "M" code; "A" gives "A (Halves PPPFFT -
            ' T=0,5)" and "MA" gives "MA (Halves PPPFFT - T=0,5)".
            Case "A", "MA"

                'Halves  
                lsPriceCode = psPriceCode & " (Halves PPPFFT - T=0,5)"

            Case "B"

                'Fourths  PPPFFT 
                lsPriceCode = psPriceCode & " (Fourths PPPFFT - T=0,2,4,6)"

            Case "C", "MB"
                'DEPRECATED CODE
                'Modified Fourths
                lsPriceCode = psPriceCode & " (Modified Fourths PPPFFT - T=0,2,5,7)"

            Case "D", "MC"
                'DEPRECATED CODE
                'Fourths 
                lsPriceCode = psPriceCode & " (Fourths PPPFFT - T=0,2,4,6)"

            Case "E"
                'Modified decimal fourths PPPPPF - F=0,2,5,7
                lsPriceCode = psPriceCode & " (Modified decimal fourths PPPPPF - F=0,2,5,7)"

            ' Shares the thirty-seconds wording with "F"/"ME" but carries the range FF=0-15
            ' instead of 0-31.
            Case "MD"
                'Thirty seconds 
                lsPriceCode = psPriceCode & " (Thirty seconds PPPPFF - FF=0-15)"

            Case "F", "ME"
                'Thirty seconds 
                lsPriceCode = psPriceCode & " (Thirty seconds PPPPFF - FF=0-31)"

            ' Accepts the numeric code "26" alongside the letter codes; codes "25" and "27"
            ' further down are also numeric and get their own branches.
            Case "G", "26", "MF"
                'DEPRECATED CODE
                'Sixty Fourths 
                lsPriceCode = psPriceCode & " (Sixty Fourths PPPPFF - FF=0-63)"

            Case "H", "MG"
                'DEPRECATED CODE
                'Half thirty seconds
                lsPriceCode = psPriceCode & " (Half thirty seconds PPPFFT - FF=0-31, T=0,5)"

            Case "I", "MH"
                'DEPRECATED CODE
                'Quarter thirty seconds 
                lsPriceCode = psPriceCode & " (Quarter thirty seconds PPPFFT - FF=0-31, T=0,2,5,7)"

            Case "J", "MI"
                'DEPRECATED CODE
                'Half sixty fourths 
                lsPriceCode = psPriceCode & " (Half sixty fourths PPPFFT - FF=0-63, T=0,5)"

            Case "K"
                'DEPRECATED CODE
                '1/20 points  
                lsPriceCode = psPriceCode & " (1/20 points PPPPFF - FF=05 increments)"

            Case "L"
                'Half points
                lsPriceCode = psPriceCode & " (Half points PPPPPF - F=0,5)"

            Case "M"
                'Five one thousandths 
                lsPriceCode = psPriceCode & " (Five one thousandths PPPTTT - T=0,5)"

            Case "N"
                'One hundredths 
                lsPriceCode = psPriceCode & " (One hundredths PPPPFF)"

            Case "O"
                'Tenths  
                lsPriceCode = psPriceCode & " (Tenths PPPPPF)"

            Case "P"
                'Ten hundredths  
                lsPriceCode = psPriceCode & " (Ten hundredths PPPFFT)"

            Case "Q"
                'No decimals  
                lsPriceCode = psPriceCode & " (No decimals PPPPPP)"

            Case "R"
                'Modified 1/40 points  
                lsPriceCode = psPriceCode & " (Modified 1/40 points PPPPFF - F=0,2,5,7)"

            Case "S"
                'Quarter One Hundredths 
                lsPriceCode = psPriceCode & " (Quarter One Hundredths PPPFFTT  - TT=00, 25, 50, 75)"

            Case "25"
                'DEPRECATED CODE
                'Thirty seconds 
                lsPriceCode = psPriceCode & " (Thirty seconds PPPPFF - FF=0-31)"

            Case "27"
                'DEPRECATED CODE
                'Half thirty seconds 
                lsPriceCode = psPriceCode & " (Half thirty seconds PPPFFT - FF=0-31, T=0,5)"

            ' Codes "I0" to "I9" produce the same formula text and differ only in the leading
            ' constant, which grows by a factor of ten per digit, from 1.0 for "I0" to
            ' 1,000,000,000.0 for "I9".
            Case "I0"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 1.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I1"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 10.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I2"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 100.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I3"
                'CME FX
                lsPriceCode = psPriceCode & " (CME FX: 1,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I4"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 10,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I5"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 100,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I6"
                'CME FX
                lsPriceCode = psPriceCode & " (CME FX: 1,000,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I7"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 10,000,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I8"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 100,000,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            Case "I9"
                'CME FX 
                lsPriceCode = psPriceCode & " (CME FX: 1,000,000,000.0 / Ticks * iDenominator) + 0.5) / Denominator)"

            ' Any code not listed, such as "XYZ", is returned exactly as given, so unlisted codes
            ' still show in the dialog without annotation.
            Case Else

                lsPriceCode = psPriceCode

        End Select

        ' Returns either the annotated string or the untouched code; callers should not parse this
        ' result back into a price code.
        Return lsPriceCode
    End Function

End Class

#End Region

#Region "QuotationPricingParamWrapper"

''' <summary>
''' Exposes the definition's QuotationPricingParameters as editable properties under "Advanced
''' Pricing", with every property shown and enabled.
''' </summary>
<Configurable("")>
Class QuotationPricingParamWrapper
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

    ''' <summary>
    ''' Every accessor reads QuotationPricingParameters from this field again on each call, so if
    ''' the definition swaps in another parameters object, later reads and writes go to the new one.
    ''' </summary>
    Private moSpreadDefinition As SpreadDefinition

    Private msConfigID As String = System.Guid.NewGuid.ToString
    <CLSCompliant(False)>
    Sub New(ByVal poSpreadDefinition As SpreadDefinition)
        moSpreadDefinition = poSpreadDefinition
    End Sub

    ''' <summary>
    ''' The leg index is written through without range checks here; the help text says the first
    ''' defined leg is used by default.
    ''' </summary>
    <PropertyConfig("Price Parameters Leg",
    "Leg to use for the strategy's Price Parameters (i.e. TickValue, Numerator, Denominator). </p>" &
     "<p>By default, the strategy automatically uses the price parameters of the first defined leg (i.e. Leg 1).")>
    Public Property Leg As Integer
        Get
            Return moSpreadDefinition.QuotationPricingParameters.Leg
        End Get
        Set(value As Integer)
            moSpreadDefinition.QuotationPricingParameters.Leg = value
        End Set
    End Property

    <PropertyConfig("Price Parameters Method",
    "The method to use to set up Price Parameters (i.e. TickValue, Numerator, Denominator) for the spread market. </p>" &
    "<p>The <u>Auto</u> method indicates that the price parameters will be automatically selected from the defined Price Parameters Leg. </p>" &
    "<p>The <u>Override</u> method allows the manual override of price parameters. " &
    "The override price parameters are defaulted to -1. If any override price parameter is not modified from -1, " &
    "the corresponding price parameter from the selected Price Parameters Leg will be used.")>
    Public Property PricingParametersMethod As PricingParametersMethod
        Get
            Return moSpreadDefinition.QuotationPricingParameters.PricingParametersMethod
        End Get
        Set(value As PricingParametersMethod)
            moSpreadDefinition.QuotationPricingParameters.PricingParametersMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable, so Nothing can stand apart from any numeric value; the wrapper passes either
    ''' through unchanged.
    ''' </summary>
    <PropertyConfig("Minimum Price Increment Override",
    "Override the spread market Numerator from the selected Price Parameter Leg." +
    "</p>The default of zero indicates that the Numerator of the Price Parameters Leg will be used.")>
    Public Property MinPriceIncrementOverride As Decimal?
        Get
            Return moSpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride
        End Get
        Set(value As Decimal?)
            moSpreadDefinition.QuotationPricingParameters.MinPriceIncrementOverride = value
        End Set
    End Property

    ''' <summary>
    ''' Also a nullable Decimal passed straight through; the help text describes -1 as the default
    ''' meaning that the leg's value is used.
    ''' </summary>
    <PropertyConfig("Decimals Override",
    "Override the number of decimal places are shown the spread market." +
    "</p>The default of -1 indicates that the Denominator of the Price Parameters Leg will be used.")>
    Public Property DecimalsOverride As Decimal?
        Get
            Return moSpreadDefinition.QuotationPricingParameters.DecimalsOverride
        End Get
        Set(value As Decimal?)
            moSpreadDefinition.QuotationPricingParameters.DecimalsOverride = value
        End Set
    End Property

    <PropertyConfig("PriceCode Disabled",
    "Enables/Disables Price Code conversions for formatting display prices." +
    "</p>By default, PriceCode is enabled to display prices in traditional form. " +
    "When disabled for special cases (e.g. yield calculations), the Numerator and Denominator overrides are used to control the price display.")>
    Public Property PriceCodeDisabled As Boolean
        Get
            Return moSpreadDefinition.QuotationPricingParameters.PriceCodeDisabled
        End Get
        Set(value As Boolean)
            moSpreadDefinition.QuotationPricingParameters.PriceCodeDisabled = value
        End Set
    End Property

    <PropertyConfig("Include Leg Implied Prices",
     "Whether to include implied prices from leg spreads into the leg outright bid and offer books. " +
     "Implied prices from an underlying leg market are only included if such leg supports trading implieds.")>
    Public Property IncludeLegImpliedPrices As Boolean
        Get
            Return moSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices
        End Get
        Set(value As Boolean)
            moSpreadDefinition.QuotationPricingParameters.IncludeLegImpliedPrices = value
        End Set
    End Property

    ''' <summary>
    ''' The 0 to 20 ms bounds exist only as attribute metadata for the dialog; the setter itself
    ''' stores whatever integer it receives.
    ''' </summary>
    <PropertyConfig("Sampling Rate",
    "The rate (in milliseconds) at which strategy quotes are built from the quotes of the underlying leg markets. " +
    " Minimum value = 0 ms. Maximum value = 20 ms. Default value = 0 ms (asynchronous).",
    minValue:=0, maxValue:=20)> Public Property SamplingRate As Integer
        Get
            Return moSpreadDefinition.QuotationPricingParameters.SamplingRate
        End Get
        Set(value As Integer)
            moSpreadDefinition.QuotationPricingParameters.SamplingRate = value
        End Set
    End Property

    ''' <summary>
    ''' Stores an enum choice; the help text maps Fast, Normal and Slow to depth-buffer modes, with
    ''' Fast described as costly in busy markets.
    ''' </summary>
    <PropertyConfig("Subscription Rate",
    "Subscription rate of depth/trade updates for the strategy legs: " +
    "</p><p>Values allowed:" +
    "</p><u>Fast</u> (DepthBuffer.FastTrade) " +
    "</p><u>Normal</u> (DepthBuffer.SmartTrade)." +
    "</p><u>Slow</> (DepthBuffer.SlowTrade)." +
    "</p><p>Please note that FastTrade can lead to significant CPU requirements under busy markets.")> Public Property SubscriptionRate As SubscriptionRateMethod
        Get
            Return moSpreadDefinition.QuotationPricingParameters.SubscriptionRate
        End Get
        Set(value As SubscriptionRateMethod)
            moSpreadDefinition.QuotationPricingParameters.SubscriptionRate = value
        End Set
    End Property

    ''' <summary>
    ''' The minimum of 1 is again attribute metadata only; the setter does not enforce it.
    ''' </summary>
    <PropertyConfig("TradeMatching Interval",
     "Maximum time interval (in milliseconds) between adjacent leg trades in order " +
     "to match a strategy trade. Default and Recommended: 50 milliseconds. Minimum=1." +
     "</p><p>Please note a higher value will result in increased trade matching and more demanding cpu requirements.",
                    minValue:=1)>
    Public Property TradeMatchingInterval As Integer
        Get
            Return moSpreadDefinition.QuotationPricingParameters.TradeMatchingInterval
        End Get
        Set(value As Integer)
            moSpreadDefinition.QuotationPricingParameters.TradeMatchingInterval = value
        End Set
    End Property

    <PropertyConfig("DueToSpread Matching",
     "When enabled, strategy trade matching (for charts and asynchronous trades) also includes implied leg trades from spreads. " +
     "Note that exchange-provided implied leg trade prices may be off market. This may generate noise in charts. Default = Disabled.")>
    Public Property EnableDueToSpreadMatching As Boolean
        Get
            Return moSpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching
        End Get
        Set(value As Boolean)
            moSpreadDefinition.QuotationPricingParameters.EnableDueToSpreadMatching = value
        End Set
    End Property

    ''' <summary>
    ''' A Double passed through unchanged, shown to ten decimals; the help text equates it to a
    ''' multiplier on the first leg.
    ''' </summary>
    <PropertyConfig("Quotation Scale Factor",
         "Scale factor to be applied to the total implied price (from all legs). " +
         "This value affects the interval between adjacent display prices in the contract window. " +
         "It is equivalent to applying a leg multiplier to the strategy's first leg.",
    displayDecimals:=10)>
    Public Property QuotationScaleFactor As Double
        Get
            Return moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor
        End Get
        Set(value As Double)
            moSpreadDefinition.QuotationPricingParameters.QuotationScaleFactor = value
        End Set
    End Property

    ''' <summary>
    ''' A Boolean flag passed through; per the help text it inverts the total implied price and so
    ''' swaps bid and offer books.
    ''' </summary>
    <PropertyConfig("Implied Price Inversion",
         "When enabled, the total implied price (from all legs) is inverted. " +
         "This results in the inversion of the strategy Bid and Offer depth books. Default = Disabled.")>
    Public Property ImpliedPriceInversion As Boolean
        Get
            Return moSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion
        End Get
        Set(value As Boolean)
            moSpreadDefinition.QuotationPricingParameters.ImpliedPriceInversion = value
        End Set
    End Property

    Public ReadOnly Property Category() As String Implements T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Advanced Pricing"
        End Get
    End Property

    ''' <summary>
    ''' Always False for every property name, matching MarketDetailsParamWrapper.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.FilterProperty
        Return False
    End Function

    ''' <summary>
    ''' Always True, so every property in this wrapper, including SamplingRate and
    ''' TradeMatchingInterval, reports as editable.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements T4Grid.Configuration.IConfigurable.IsEnabled


        Return True
    End Function

    ''' <summary>
    ''' Per-instance GUID, created when the wrapper is constructed.
    ''' </summary>
    Public ReadOnly Property ObjectId() As String Implements T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return msConfigID
        End Get
    End Property

    ''' <summary>
    ''' A constant display name shared by all instances of this wrapper.
    ''' </summary>
    Public ReadOnly Property ObjectName() As String Implements T4Grid.Configuration.IConfigurable.ObjectName
        Get
            Return "Quotation Pricing"
        End Get
    End Property
End Class

#End Region

#End Region
