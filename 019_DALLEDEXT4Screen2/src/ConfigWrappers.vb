' Two read-only adapters present a spreader quote snapshot to a T4Grid configuration display
' through IConfigurable. QuoteSnapshotParamWrapper reads the snapshot's quotation settings and its
' spread market's price parameters, mostly as strings built on each read, so every value reflects
' the snapshot at the moment the grid asks. QuoteSnapshotBookParamWrapper stands for one price
' level of a book: its constructor takes the level price and the depth quotes contributing to it
' and totals their volume once. It then formats the first ten contributors as rows "Depth 1" to
' "Depth 10". Each instance carries its own GUID as its object id.
Option Strict Off

Imports System.Collections.Generic
Imports DALLEDEX.T4Spreader
Imports DALLEDEX.APIPlus

''' <summary>
''' Wraps one QuoteSnapshot with getters only, so these rows can be read but not changed here.
''' Getters reach the snapshot's SpreadMarket through a cast to APIPlus.Market, so they need a
''' non-Nothing snapshot whose spread market really is a Market; otherwise the read throws.
''' </summary>
<DALLEDEX.T4Grid.Configuration.Configurable("")>
Friend Class QuoteSnapshotParamWrapper
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

    Private moQuoteSnapshot As DALLEDEX.T4Spreader.Quoting.QuoteSnapshot
    ''' <summary>
    ''' A new GUID string is made per wrapper instance and returned as ObjectId, so two wrappers
    ''' around the same snapshot still report different ids.
    ''' </summary>
    Private msConfigID As String = Guid.NewGuid.ToString

    <CLSCompliant(False)>
    Public Sub New(ByVal poQuoteSnapshot As DALLEDEX.T4Spreader.Quoting.QuoteSnapshot)
        moQuoteSnapshot = poQuoteSnapshot
    End Sub

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Time", "Time at which the quote snapshot was taken.")>
    Public ReadOnly Property Time() As String
        Get
            Return moQuoteSnapshot.Time.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Description", "Strategy market of quote snapshot.")>
    Public ReadOnly Property Description() As String
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).Display.Description(True)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("MarketID", "Strategy market ID of quote snapshot.")>
    Public ReadOnly Property MarketID() As String
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).MarketID
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quotation Method", "<p>What method to use to present the strategy quote snapshot.</p><p>The <u>Price</u> method displays quotes in Ticks.</p><p>The <u>NetChange</u> method displays quotes as the difference in Ticks from the last settlement.</p><p>The <u>Ratio</u> method displays quotes as the cumulative ratio of leg tick prices. <p>The <u>Product</u> method displays quotes as the cumulative product of leg tick prices.</p>")>
    Public ReadOnly Property QuotationMethod() As String
        Get
            Return moQuoteSnapshot.QuotationMethod.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quotation Pricing", "<p>What pricing model to use to compute strategy quote snapshot.</p><p>The <u>Cash</u> pricing method converts each leg price to Cash (i.e. Cash=Ticks*TickValue/Numerator) and aggregates all legs with multipliers.</p><p>The <u>Ticks</u> pricing method uses each leg Tick directly and aggregates all legs with multipliers.</p><p>The <u>Decimal</u> pricing method converts each leg price to Decimal (i.e. Decimal=Ticks/Denominator) and aggregates all legs with multipliers.</p><p>The <u>Yield</u> pricing method converts each leg price to its equivalent yield value and aggregates all legs with multipliers. Only supported for treasuries.</p>")>
    Public ReadOnly Property QuotationPricing() As String
        Get
            Return moQuoteSnapshot.QuotationPricing.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Price Parameters", "Price Parameters used to compute the strategy quotation from depth quotes.")>
    Public ReadOnly Property PriceParameters() As String
        Get
            ' PriceCode is replaced by "none" when it is Nothing, empty or only whitespace, so the
            ' row never shows an empty bracket.
            Dim lsPriceCode As String = CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).PriceCode
            If String.IsNullOrWhiteSpace(CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).PriceCode) Then lsPriceCode = "none"
            ' Joins four market values into one string. For example, PointValue 12.5, a
            ' MinPriceIncrement whose ToString gives 1, Decimals 2 and a blank price code give
            ' "PointValue [12.5] MinPriceIncrement [1] Decimals [2] PriceCode [none]". The cast is
            ' repeated for each value, so each one is read from the market at that moment.
            Return "PointValue [" + CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).PointValue.ToString() + "] MinPriceIncrement [" + CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).MinPriceIncrement.ToString() + "] Decimals [" + CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).Decimals.ToString() + "] PriceCode [" + lsPriceCode + "]"
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Price Parameters Leg", "Leg to use for the strategy's Price Parameters (i.e. TickValue, Numerator, Denominator). </p><p>By default, the strategy automatically uses the price parameters of the first defined leg (i.e. Leg 1).")>
    Public ReadOnly Property PriceParameterLeg() As String
        Get
            Return moQuoteSnapshot.PriceParameterLeg.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Price Code Enabled", "Whether the use of Price Code is enabled to format displayed prices.</p>By default, PriceCode is enabled to display prices in traditional form. When disabled for special cases (e.g. yield calculations), the Numerator and Denominator overrides are used to control the price display.")>
    Public ReadOnly Property PriceCodeEnabled() As String
        Get
            Return moQuoteSnapshot.PriceCodeEnabled.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Include Leg Implied Prices", "Whether to include implied prices from leg spreads into the leg outright bid and offer books. Implied prices from an underlying leg market are only included if such leg supports trading implieds.")>
    Public ReadOnly Property IncludeLegImpliedPrices() As String
        Get
            Return moQuoteSnapshot.IncludeLegImpliedPrices.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Sampling Rate", "The rate (in milliseconds) at which strategy quotes are built from the quotes of the underlying leg markets.  Minimum value = 0 ms. Maximum value = 20 ms. Default value = 0 ms (asynchronous).", MinValue:=0, MaxValue:=20)>
    Public ReadOnly Property SamplingRate() As String
        Get
            Return moQuoteSnapshot.SamplingRate.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Subscription Rate", "Subscription rate of depth/trade updates for the strategy legs: </p><p>Values allowed:</p><u>Fast</u> (DepthBuffer.FastTrade) </p><u>Normal</u> (DepthBuffer.SmartTrade).</p><u>Slow</> (DepthBuffer.SlowTrade).</p><p>Please note that FastTrade can lead to significant CPU requirements under fast markets.")>
    Public ReadOnly Property SubscriptionRate() As DALLEDEX.T4Spreader.SubscriptionRateMethod
        Get
            ' Unlike its neighbours, this getter returns the SubscriptionRateMethod value itself
            ' rather than a string.
            Return moQuoteSnapshot.SubscriptionRate
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("TradeMatching Interval", "Maximum time interval (in milliseconds) between adjacent leg trades in order to match a strategy trade. Default and Recommended: 50 milliseconds. Minimum=1.</p><p>Please note a higher value will result in increased trade matching and more demanding cpu requirements.", MinValue:=1)>
    Public ReadOnly Property TradeMatchingInterval() As String
        Get
            Return moQuoteSnapshot.TradeMatchingInterval.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("DueToSpread Matching", "When enabled, strategy trade matching (for charts and asynchronous trades) also includes implied leg trades from spreads. Note that exchange-provided implied leg trade prices may be off market. This may generate noise in charts. Default = Disabled.")>
    Public ReadOnly Property EnableDueToSpreadMatching() As String
        Get
            Return moQuoteSnapshot.EnableDueToSpreadMatching.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Quotation Scale Factor", "Scale factor to be applied to the total implied price (from all legs). This value affects the interval between adjacent display prices in the contract window. It is equivalent to applying a leg multiplier to the strategy's first leg.", DisplayDecimals:=10)>
    Public ReadOnly Property QuotationScaleFactor() As String
        Get
            Return moQuoteSnapshot.QuotationScaleFactor.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Implied Price Inversion", "When enabled, the total implied price (from all legs) is inverted. This results in the inversion of the strategy Bid and Offer depth books. Default = Disabled.")>
    Public ReadOnly Property ImpliedPriceInversion() As String
        Get
            Return moQuoteSnapshot.ImpliedPriceInversion.ToString
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Leg Price Multiplier", "Multiplier to apply to each leg price when computing the strategy quotation.")>
    Public ReadOnly Property LegMultipliers() As String
        Get
            ' Returned with no ToString call; under Option Strict Off any conversion needed from
            ' the snapshot's value to String happens implicitly here.
            Return moQuoteSnapshot.LegMultipliers
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Display Price Increment", "Current minimum price increment between two adjacent quotes of snapshot.")>
    Public ReadOnly Property DisplayPriceIncrement() As String
        Get
            Return moQuoteSnapshot.DisplayPriceIncrement.ToString
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            ' The Windows id "Central Standard Time" must exist on the machine, or
            ' FindSystemTimeZoneById throws TimeZoneNotFoundException and the Category read fails.
            Dim centralZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById("Central Standard Time")
            Dim centralTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(HighResolutionDateTime.UtcNow, centralZone)
            ' Category is rebuilt on every read from QuotationPricing and the current central
            ' time, in the form "Price Parameters - Ticks  (MM-dd-yyyy HH:mm:ss cst)" for Ticks
            ' pricing. The heading therefore shows when the grid last asked, not the snapshot's
            ' own Time.
            Return "Price Parameters - " + Me.QuotationPricing + "  (" + String.Format("{0:MM-dd-yyyy HH:mm:ss} cst", centralTime) + ")"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
        ' Returns False for any property name.
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
        ' Returns True for any property name.
        Return True
    End Function

    Public ReadOnly Property [ObjectId]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return Me.msConfigID
        End Get
    End Property

    ''' <summary>
    ''' PointValue, MinPriceIncrement, Decimals and PriceCode return the spread market's raw typed
    ''' values and carry no PropertyConfig attribute, unlike the string rows above. PriceCode here
    ''' is not replaced by "none" when blank.
    ''' </summary>
    Public ReadOnly Property PointValue() As Decimal
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).PointValue
        End Get
    End Property

    Public ReadOnly Property MinPriceIncrement() As Price
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).MinPriceIncrement
        End Get
    End Property

    Public ReadOnly Property Decimals() As Integer
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).Decimals
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            Return CType(moQuoteSnapshot.SpreadMarket, DALLEDEX.APIPlus.Market).PriceCode
        End Get
    End Property

    Public ReadOnly Property [ObjectName]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            ' Every parameter wrapper reports the same name, "Parameters", and is told apart only
            ' by its ObjectId.
            Return "Parameters"
        End Get
    End Property
End Class


''' <summary>
''' Holds one aggregated level of a strategy book. All fields are set in the constructor and only
''' read afterwards.
''' </summary>
<DALLEDEX.T4Grid.Configuration.Configurable("")>
Friend Class QuoteSnapshotBookParamWrapper
    Implements DALLEDEX.T4Grid.Configuration.IConfigurable

    Private moBookType As DALLEDEX.T4Spreader.BookType
    ''' <summary>
    ''' Zero-based level index; ObjectName adds one for display.
    ''' </summary>
    Private miBookDisplayLevel As Integer = 0
    ''' <summary>
    ''' Holds the caller's list by reference, so later changes to that list show in the Depth rows
    ''' and NumberOfDepthContributions. They do not show in miVolume, which is summed once at
    ''' construction.
    ''' </summary>
    Private mlDepthContributors As List(Of DALLEDEX.T4Spreader.Quoting.QuoteSnapshot.Depth)
    Private mdblPrice As Double
    Private miVolume As Integer
    ''' <summary>
    ''' Help text returned by Legend. It explains how a level's strategy quote is derived from leg
    ''' quotes and describes the "Price (Volume) Legs leg|priced (leg volume)" layout that
    ''' GetDepthValues produces.
    ''' </summary>
    Private Const mcsDepthToolTipEdit As String = "Depth quote contributing to the strategy quote at this book level.

Depth Structure:

Implied Strategy Quote (Strategy Quote Volume) ""Legs"" TicksLegQuote | PricedLegQuote (Leg Volume)

Computation of Aggregate Implied Price:

Aggregate Implied Price (Cash/Decimal/Yield) = Sum of (PricedLegQuote * LegSide * LegMultiplier) for all legs
Aggregate Implied Price (Ticks) = Sum of (TicksLegQuote * LegSide * LegMultiplier) for all legs

Computation of Level Strategy Quote:

Level Strategy Quote (Cash) = Aggregate Implied Price (Ticks) * (Numerator/TickValue) * PriceCodeConversionFactor
Level Strategy Quote (Ticks) = Aggregate Implied Price (Ticks) * PriceCodeConversionFactor
Level Strategy Quote (Decimal/Yield) = Aggregate Implied Price (Ticks) * (Denominator) * PriceCodeConversionFactor

* Rounded per the strategy Numerator over multiple depths for this level under the Price Code formatting (of the Price Parameters Leg).

PriceCodeConversionFactor:

Multiplying factor depending on the Price Code of the Price Parameters Leg. If the Price Code is zero or none, this factor
is the inverse of the Denominator. For other price codes, the PriceCodeConversionFactor is equal to 1. The strategy 
quote is appropriately converted to the traditional formatting of the leg instrument (as shown in its leg contract window)
per the value of the Price Code (shown in parentheses)."
    Private msConfigID As String = Guid.NewGuid.ToString

    <CLSCompliant(False)>
    Public Sub New(ByVal piBookDisplayLevel As Integer, ByVal poBookType As DALLEDEX.T4Spreader.BookType, ByVal poLevelQuotes As KeyValuePair(Of Double, List(Of DALLEDEX.T4Spreader.Quoting.QuoteSnapshot.Depth)))
        moBookType = poBookType
        miBookDisplayLevel = piBookDisplayLevel
        mlDepthContributors = poLevelQuotes.Value
        mdblPrice = poLevelQuotes.Key
        ' Volume is the sum over all contributors; for example, volumes 3, 5 and 2 give 10. An
        ' empty list gives 0, and a Nothing list makes the loop below throw.
        miVolume = 0

        For Each loDepth As DALLEDEX.T4Spreader.Quoting.QuoteSnapshot.Depth In mlDepthContributors
            miVolume += loDepth.Volume
        Next
    End Sub

    Public ReadOnly Property NumberOfDepthContributions() As Integer
        Get
            ' Counts every contributor, which may be more than the ten Depth rows shown.
            Return mlDepthContributors.Count
        End Get
    End Property
    Public ReadOnly Property Price() As Double
        Get
            Return mdblPrice
        End Get
    End Property

    Public ReadOnly Property Volume() As Integer
        Get
            Return miVolume
        End Get
    End Property

    Public ReadOnly Property Legend() As String
        Get
            Return mcsDepthToolTipEdit
        End Get
    End Property

    Default Public ReadOnly Property Depth(ByVal iLevel As Integer) As DALLEDEX.T4Spreader.Quoting.QuoteSnapshot.Depth
        Get
            ' An index below 0, above 9 or past the end of the list gives Nothing rather than an
            ' exception, so this indexer exposes at most ten contributors.
            If iLevel > -1 AndAlso iLevel < 10 AndAlso iLevel < mlDepthContributors.Count Then
                Return mlDepthContributors(iLevel)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns the text for zero-based contributor piDepthLevel, or Nothing when the list is
    ''' shorter. It walks the list counting entries instead of indexing into it, and unlike the
    ''' indexer it has no ten-item cap.
    ''' </summary>
    Public Function GetDepthValues(ByVal piDepthLevel As Integer) As String
        Dim lsDepthContribution As String = Nothing
        Dim liCount As Integer = 0
        For Each loDepth As DALLEDEX.T4Spreader.Quoting.QuoteSnapshot.Depth In mlDepthContributors
            If liCount = piDepthLevel Then
                lsDepthContribution = loDepth.Price.ToString() + " (" + loDepth.Volume.ToString() + ")"
                lsDepthContribution += " Legs "
                For liLegs As Integer = 0 To loDepth.LegQuotes.UnderlyingQuotes.Length - 1
                    Dim lsPricedLeg As String = Nothing
                    ' A leg gets a "|priced" part only when PricedLegQuotes has an entry at the
                    ' same index, so a shorter priced array drops the suffix for the trailing
                    ' legs. For example, contributor 99 (4) with leg quotes 100 (4) and 98 (6) and
                    ' one priced value 1250 gives "99 (4) Legs 100|1250 (4) 98 (6)".
                    If liLegs < loDepth.PricedLegQuotes.Length Then
                        lsPricedLeg = "|" + loDepth.PricedLegQuotes(liLegs).ToString()
                    End If
                    lsDepthContribution += loDepth.LegQuotes.UnderlyingQuotes(liLegs).Price.ToString() + lsPricedLeg + " (" + loDepth.LegQuotes.UnderlyingQuotes(liLegs).Volume.ToString() + ") "
                Next
                ' Trim removes the space left after the last leg's volume.
                lsDepthContribution = lsDepthContribution.Trim()
                ' Stops as soon as the requested contributor has been formatted.
                Exit For
            End If
            liCount = liCount + 1
        Next
        Return lsDepthContribution
    End Function


    ''' <summary>
    ''' Depth0 to Depth9 map zero-based indexes to the one-based labels "Depth 1" to "Depth 10".
    ''' Rows past the contributor count read as Nothing.
    ''' </summary>
    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 1")>
    Public ReadOnly Property Depth0() As String
        Get
            Return GetDepthValues(0)
        End Get
    End Property
    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 2")>
    Public ReadOnly Property Depth1() As String
        Get
            Return GetDepthValues(1)
        End Get
    End Property
    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 3")>
    Public ReadOnly Property Depth2() As String
        Get
            Return GetDepthValues(2)
        End Get
    End Property
    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 4")>
    Public ReadOnly Property Depth3() As String
        Get
            Return GetDepthValues(3)
        End Get
    End Property
    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 5")>
    Public ReadOnly Property Depth4() As String
        Get
            Return GetDepthValues(4)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 6")>
    Public ReadOnly Property Depth5() As String
        Get
            Return GetDepthValues(5)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 7")>
    Public ReadOnly Property Depth6() As String
        Get
            Return GetDepthValues(6)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 8")>
    Public ReadOnly Property Depth7() As String
        Get
            Return GetDepthValues(7)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 9")>
    Public ReadOnly Property Depth8() As String
        Get
            Return GetDepthValues(8)
        End Get
    End Property

    <DALLEDEX.T4Grid.Configuration.PropertyConfig("Depth 10")>
    Public ReadOnly Property Depth9() As String
        Get
            Return GetDepthValues(9)
        End Get
    End Property

    Public ReadOnly Property [Category]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.Category
        Get
            Return "Book Snapshot"
        End Get
    End Property

    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.FilterProperty
        Return False
    End Function

    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
        Return True
    End Function

    Public ReadOnly Property [ObjectId]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
        Get
            Return Me.msConfigID
        End Get
    End Property

    Public ReadOnly Property [ObjectName]() As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
        Get
            ' For example, display level 2, price 101.25 and volume 10 give "<book type> Level 3 :
            ' 101.25 (10)", with the book type's ToString name first.
            Return moBookType.ToString + " Level " + (miBookDisplayLevel + 1).ToString() + " : " + mdblPrice.ToString() + " (" + miVolume.ToString() + ")"
        End Get
    End Property

End Class
