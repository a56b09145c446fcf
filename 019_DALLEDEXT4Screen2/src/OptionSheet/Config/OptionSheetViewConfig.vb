Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config
    ''' <summary>
    ''' One option-sheet layout: which columns show, and their order (SortOrder, the column tags in
    ''' display order). The presets (ViewConfigTheo, ViewConfigInventory ...) set the flags and call
    ''' CreateSortOrder.
    ''' </summary>
    <Configurable("Views"), SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)>
    Public Class ViewConfig
        Inherits ViewConfigBase

        ''' <summary>
        ''' Property initializers run after MyBase.New and before CreateSortOrder, so every Show
        ''' flag is already True here and a new view's SortOrder lists every column tag.
        ''' </summary>
        Public Sub New(viewname As String)
            MyBase.New(viewname)
            CreateSortOrder()
        End Sub

        ''' <summary>
        ''' Works like the one-argument constructor, with the id also passed to the base, so
        ''' SortOrder again starts with every column.
        ''' </summary>
        Public Sub New(id As String, viewname As String)
            MyBase.New(id, viewname)
            CreateSortOrder()
        End Sub

        Public Overrides ReadOnly Property Category As String
            Get
                ' Every instance returns this same fixed category text, whatever its name or id.
                Return "Options.Option Sheet.Views"
            End Get
        End Property

        ''' <summary>The tags of the shown columns in display order.</summary>
        Public Property SortOrder As String() = New String() {}

        ''' <summary>SortOrder as saved with the view.</summary>
        <PropertyConfig("Column Order", "The order of the columns.")>
        Public Property ColumnOrder As String
            Get
                ' The tags joined by commas: {"Strike","Edge"} gives "Strike,Edge", and an empty
                ' SortOrder gives an empty string.
                Return String.Join(",", SortOrder)
            End Get
            Set(value As String)
                ' Nothing or an empty string gives an empty array. Split keeps empty pieces and
                ' duplicates, so "Strike,,Edge" gives three entries with an empty middle one.
                ' Nothing checks the tags against the Show flags.
                SortOrder = If(String.IsNullOrEmpty(value), New String() {}, value.Split(","c))
            End Set
        End Property

        ''' <summary>The column order is saved with the view but not edited by hand.</summary>
        Public Overrides Function FilterProperty(propertyname As String) As Boolean
            ' True only for the exact name ColumnOrder, and False for every other property name.
            Return propertyname = "ColumnOrder"
        End Function

        ''' <summary>Orders the shown columns as the flags are declared.</summary>
        Public Sub CreateSortOrder()
            ' The list is built fresh on each call, so repeated calls never pile up tags.
            Dim oList As New List(Of String)
            ' GetProperties on ViewConfig returns its public properties, inherited ones included,
            ' but not those a subclass adds. The order it returns them in is the order the tags
            ' get.
            For Each pi As Reflection.PropertyInfo In GetType(ViewConfig).GetProperties()
                ' Only Boolean properties whose names begin with Show count as column flags.
                If pi.Name.StartsWith("Show") AndAlso pi.PropertyType Is GetType(Boolean) Then
                    ' A True flag adds its name with the four-letter Show prefix cut off, so
                    ' ShowCPTheo gives "CPTheo" and ShowOI gives "OI". False flags are left out,
                    ' so a hidden column also drops out of the order.
                    If CBool(pi.GetValue(Me, Nothing)) Then oList.Add(pi.Name.Substring(4))
                End If
            Next
            ' This replaces any order set before, including one restored through ColumnOrder.
            ' Calling it after loading a view resets the order to the flag order.
            SortOrder = oList.ToArray
        End Sub

        ''' <summary>
        ''' Each flag's PropertyConfig gives the name shown in settings and a description. Its tag
        ''' in SortOrder is the property name without Show, not that display name.
        ''' </summary>
        <PropertyConfig("Strike", "Shows the Strike column.")>
        Public Property ShowStrike As Boolean = True

        <PropertyConfig("Separator1", "Shows the Separator1 column.")>
        Public Property ShowSeparator1 As Boolean = True

        <PropertyConfig("Strike Two", "Shows the Strike Two column.")>
        Public Property ShowStrikeTwo As Boolean = True

        <PropertyConfig("Inventory CP", "Shows the Inventory CP column.")>
        Public Property ShowInventoryCP As Boolean = True

        <PropertyConfig("Inventory Net", "Shows the Inventory Net column.")>
        Public Property ShowInventoryNet As Boolean = True

        <PropertyConfig("CP Theo", "Shows the CP Theo column.")>
        Public Property ShowCPTheo As Boolean = True

        <PropertyConfig("CP Delta", "Shows the CP Delta column.")>
        Public Property ShowCPDelta As Boolean = True

        <PropertyConfig("Straddle", "Shows the Straddle column.")>
        Public Property ShowStraddle As Boolean = True

        <PropertyConfig("Working Orders", "Shows the Working Orders column.")>
        Public Property ShowWorkingOrders As Boolean = True

        <PropertyConfig("Bid Offer Price", "Shows the Bid Offer Price column.")>
        Public Property ShowBidOfferPrice As Boolean = True

        <PropertyConfig("Bid Offer Volatility", "Shows the Bid Offer Volatility column.")>
        Public Property ShowBidOfferVolatility As Boolean = True

        <PropertyConfig("Bid Ask Volume", "Shows the Bid Ask Volume column.")>
        Public Property ShowBidAskVolume As Boolean = True

        <PropertyConfig("Edge", "Shows the Edge column.")>
        Public Property ShowEdge As Boolean = True

        <PropertyConfig("Volatility", "Shows the Volatility column.")>
        Public Property ShowVolatility As Boolean = True

        <PropertyConfig("Vega", "Shows the Vega column.")>
        Public Property ShowVega As Boolean = True

        <PropertyConfig("OEV", "Shows the OEV column.")>
        Public Property ShowOEV As Boolean = True

        <PropertyConfig("OEG", "Shows the OEG column.")>
        Public Property ShowOEG As Boolean = True

        <PropertyConfig("OET", "Shows the OET column.")>
        Public Property ShowOET As Boolean = True

        <PropertyConfig("Gamma", "Shows the Gamma column.")>
        Public Property ShowGamma As Boolean = True

        <PropertyConfig("Theta", "Shows the Theta column.")>
        Public Property ShowTheta As Boolean = True

        <PropertyConfig("Vega Cash", "Shows the Vega Cash column.")>
        Public Property ShowVegaCash As Boolean = True

        <PropertyConfig("Theta Cash", "Shows the Theta Cash column.")>
        Public Property ShowThetaCash As Boolean = True

        <PropertyConfig("Slope Premium", "Shows the Slope Premium column.")>
        Public Property ShowSlopePremium As Boolean = True

        <PropertyConfig("Strike Distance Percentage", "Shows the Strike Distance Percentage column.")>
        Public Property ShowStrikeDistancePercentage As Boolean = True

        <PropertyConfig("Strike St Dev DTE", "Shows the Strike St Dev DTE column.")>
        Public Property ShowStrikeStDevDTE As Boolean = True

        <PropertyConfig("Strike St Dev", "Shows the Strike St Dev column.")>
        Public Property ShowStrikeStDev As Boolean = True

        <PropertyConfig("Strike Rent", "Shows the Strike Rent column.")>
        Public Property ShowStrikeRent As Boolean = True

        <PropertyConfig("Last Trade", "Shows the Last Trade column.")>
        Public Property ShowLastTrade As Boolean = True

        <PropertyConfig("Theo At Fut Settle", "Shows the Theo At Fut Settle column.")>
        Public Property ShowTheoAtFutSettle As Boolean = True

        ''' <summary>
        ''' The tag here is "SettlesLessTheoPriceAtFutSettleOverUnder": the display name has spaces,
        ''' but a tag never does.
        ''' </summary>
        <PropertyConfig("Settles Less Theo Price At Fut Settle Over Under", "Shows the Settles Less Theo Price At Fut Settle Over Under column.")>
        Public Property ShowSettlesLessTheoPriceAtFutSettleOverUnder As Boolean = True

        <PropertyConfig("Theo Vol At Fut Settle", "Shows the Theo Vol At Fut Settle column.")>
        Public Property ShowTheoVolAtFutSettle As Boolean = True

        <PropertyConfig("Settle Vol", "Shows the Settle Vol column.")>
        Public Property ShowSettleVol As Boolean = True

        <PropertyConfig("Settle Vol Less Vol At Settle", "Shows the Settle Vol Less Vol At Settle column.")>
        Public Property ShowSettleVolLessVolAtSettle As Boolean = True

        <PropertyConfig("Settles", "Shows the Settles column.")>
        Public Property ShowSettles As Boolean = True

        <PropertyConfig("Settles Less Theo", "Shows the Settles Less Theo column.")>
        Public Property ShowSettlesLessTheo As Boolean = True

        <PropertyConfig("Net Change", "Shows the Net Change column.")>
        Public Property ShowNetChange As Boolean = True

        <PropertyConfig("Last Trade Volume", "Shows the Last Trade Volume column.")>
        Public Property ShowLastTradeVolume As Boolean = True

        <PropertyConfig("TTV", "Shows the TTV column.")>
        Public Property ShowTTV As Boolean = True

        <PropertyConfig("OI", "Shows the OI column.")>
        Public Property ShowOI As Boolean = True

        <PropertyConfig("OI Net Chg", "Shows the OI Net Chg column.")>
        Public Property ShowOINetChg As Boolean = True

        <PropertyConfig("Last Trade Price Over Under Theo Price", "Shows the Last Trade Price Over Under Theo Price column.")>
        Public Property ShowLastTradePriceOverUnderTheoPrice As Boolean = True

        ''' <summary>
        ''' A flag added below this one joins CreateSortOrder's result with no other change, as long
        ''' as it is Boolean and its name starts with Show.
        ''' </summary>
        <PropertyConfig("Last Trade Diff Over Under Theo Price", "Shows the Last Trade Diff Over Under Theo Price column.")>
        Public Property ShowLastTradeDiffOverUnderTheoPrice As Boolean = True

    End Class
End Namespace
