' Holds the user-editable settings for how the profile heat map shades cells by edge. These are a
' method choice, a switch between a single edge level and a graduated range, and start/end level
' pairs measured in volatility and in ticks, each in an overall, a bid and an offer variant. Every
' setting is a plain property over a private field, and no property reads another, so the class
' stores state and computes nothing. It implements IConfigurable so a configuration framework can
' identify the object, file it under a category and ask which properties to filter or enable.
' Attributes on each property carry the caption, HTML help, editor bounds, step, decimals and
' default value, and mark each edit as a heat-map series change.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.ModelManagement

Namespace OptionSheet.Config
''' <summary>
''' The title given here and the string ObjectName returns are separate literals that do not match,
''' so anything matching this object by name must use the ObjectName value rather than this caption.
''' </summary>
<Configurable("Profile Heat Map", "User configurable settings.")>
Friend Class ProfileHeatMapConfig
    Implements IConfigurable

    ''' <summary>
    ''' Starts at the Ticks member, while the property's DefaultValue is written as the string "3",
    ''' which DefaultValueAttribute converts to the enum through its type converter; keep the two in
    ''' step when either the enum numbering or this initializer changes.
    ''' </summary>
    Private meHeatMapEdgeMethod As modOptions.HeatMapEdgeMethodType = modOptions.HeatMapEdgeMethodType.Ticks
    ''' <summary>
    ''' True selects the graduated range described in the AllowEdgeRange help text, and False
    ''' selects a single edge level; this field starts True, matching that property's DefaultValue.
    ''' </summary>
    Private mblnAllowEdgeRange As Boolean = True

    ''' <summary>
    ''' Vol
    ''' </summary>
    Private mHeatMapEdgeVolStartingLevel As Double = -0.005         ' Starting Point to display vol amount
    ''' <summary>
    ''' With the start level above, the default span is 0.005, from -0.005 up to 0, which is exactly
    ''' ten editor steps of 0.0005.
    ''' </summary>
    Private mHeatMapEdgeVolEndingLevel As Double = 0                ' Displays Max Vol Color if equal or greater than this amount

    ''' <summary>
    ''' Bid
    ''' </summary>
    Private mHeatMapEdgeBidVolStartingLevel As Double = -0.005         ' Starting Point to display vol amount
    ''' <summary>
    ''' The bid pair starts with the same -0.005 to 0 defaults as the overall pair but is stored
    ''' separately, so editing one pair never changes the other.
    ''' </summary>
    Private mHeatMapEdgeBidVolEndingLevel As Double = 0               ' Displays Max Vol Color if equal or greater than this amount

    ''' <summary>
    ''' Offer
    ''' </summary>
    Private mHeatMapEdgeOfferVolStartingLevel As Double = -0.005         ' Starting Point to display vol amount
    ''' <summary>
    ''' The offer pair is likewise independent of the bid and overall pairs and starts at the same
    ''' -0.005 to 0.
    ''' </summary>
    Private mHeatMapEdgeOfferVolEndingLevel As Double = 0               ' Displays Max Vol Color if equal or greater than this amount

    ''' <summary>
    ''' Ticks
    ''' </summary>
    Private mHeatMapEdgeTicksStartingLevel As Double = -1                      ' Starting range to display levels Ticks
    ''' <summary>
    ''' The default tick span from -1 to 0 is four editor steps of 0.25.
    ''' </summary>
    Private mHeatMapEdgeTicksEndingLevel As Double = 0                        ' Diplays Max Tick Color if equal or greater than this amount

    ''' <summary>
    ''' Bid
    ''' </summary>
    Private mHeatMapEdgeBidTicksStartingLevel As Double = -1                        ' Starting range to display levels Ticks on Bid
    ''' <summary>
    ''' The bid tick pair repeats the -1 to 0 defaults of the overall tick pair and is held
    ''' separately.
    ''' </summary>
    Private mHeatMapEdgeBidTicksEndingLevel As Double = 0                        ' Diplays Max Tick Color if equal or greater than this amount

    ''' <summary>
    ''' Offer
    ''' </summary>
    Private mHeatMapEdgeOfferTicksStartingLevel As Double = -1                        ' Starting range to display levels Ticks on Offer
    ''' <summary>
    ''' The offer tick pair also starts at -1 to 0; all six start levels sit below their ending
    ''' levels only by default, since no setter enforces it.
    ''' </summary>
    Private mHeatMapEdgeOfferTicksEndingLevel As Double = 0                        ' Diplays Max Tick Color if equal or greater than this amount

    ''' <summary>
    ''' A fresh Guid is generated when each instance is constructed and nothing in this class
    ''' assigns it again, so the id is fixed for the life of the instance but differs between
    ''' instances, including one rebuilt with identical settings.
    ''' </summary>
    Private mConfigId As Guid = Guid.NewGuid()

    ''' <summary>
    ''' Returns the same literal for every instance, so it names the kind of settings rather than
    ''' one object, and it differs from both the class name and the Configurable caption.
    ''' </summary>
    Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
        Get
            Return "VolatilityHeatMapConfig"
        End Get
    End Property

    ''' <summary>
    ''' Guid.ToString() with no format gives the 36-character hyphenated form, for example a value
    ''' laid out as 8-4-4-4-12 hex digits; it stays the same on every call for a given instance.
    ''' </summary>
    Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
        Get
            Return mConfigId.ToString()
        End Get
    End Property

    ''' <summary>
    ''' A constant, so every instance of these settings is reported in the same category.
    ''' </summary>
    Public ReadOnly Property Category() As String Implements IConfigurable.Category
        Get
            Return "Advanced"
        End Get
    End Property

    ''' <summary>
    ''' Filters out specific properties for this configuration group.
    ''' </summary>
    ''' <param name="propertyname">The name of the property.</param>
    ''' <returns>Property name to remove</returns>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        ' Gives False for every name, including an empty or unknown one, so no property is singled
        ' out and any property added to this class is treated the same way unless a name test is
        ' added here.
        Return False
    End Function

    ''' <summary>
    ''' Enables the property based on map mode.
    ''' </summary>
    ''' <param name="propertyname">The name of the property.</param>
    ''' <returns>Enabled or Disable</returns>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        ' Gives True for every name, so the volatility and tick levels stay enabled whichever
        ' HeatMapEdgeMethod is chosen, and the start levels stay enabled even when AllowEdgeRange
        ' is False; making a setting depend on the method or the switch needs a name check here.
        Return True
    End Function

    ''' <summary>
    ''' The help text offers four bases: volatility, volatility by side, ticks and ticks by side.
    ''' Each corresponds to one of the four groups of level properties below: the overall vol pair,
    ''' the bid and offer vol pairs, the overall tick pair, and the bid and offer tick pairs.
    ''' </summary>
    <PropertyConfig("Heat Map Edge Method", "<h4>EDGE METHOD FOR THE HEAT MAP</h4><hr> Choose the method for the heat map to be applied to this month." & _
                    "  <h5><u>Configure:</u></h5>" & _
                    "Based on:<ul><li>Volatility</li><li>Volatility by side = bid side in volatility and offer side in volatility.</li>" & _
                    "<li>Ticks</li><li>Ticks by side = bid side in ticks and offer side in ticks</li></ul> ", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(GetType(modOptions.HeatMapEdgeMethodType), "3")>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeMethod() As modOptions.HeatMapEdgeMethodType
        Get
            ' Returns the stored value as is; no other property is consulted, so reading the
            ' method says nothing about whether its matching levels were ever set.
            Return meHeatMapEdgeMethod
        End Get
        Set(value As modOptions.HeatMapEdgeMethodType)
            ' Stores the value directly with no event raised and no check that it is a defined
            ' member, since a VB enum variable can hold any value of its underlying type once
            ' converted.
            meHeatMapEdgeMethod = value
        End Set
    End Property

    ''' <summary>
    ''' Per the help text, unchecked means a single shade at one edge level and checked means
    ''' graduated shades between a start and an end level.
    ''' </summary>
    <PropertyConfig("Enable Range of Edge Levels", "<h4>ENABLE A RANGE OF EDGE LEVELS</h4><hr>" & _
                    "Enable (checked) the ability to set a range of edge levels for this month and the display for the heat map will use a" & _
                    " graduated heat map. If unchecked  = single edge level and displays a single shade of color. " & _
                    "<h5><u>Configure:</u></h5>Choose between:" & _
                    "<ul><li>Set single edge level: displays a single shade of color.</li>" & _
                    "<li>Set range of edge levels: uses graduated shades of a color for the heat map.</li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li><u>Definition</u> of graduated shades of a color for the heat map: Creates a different shade of the backgrgound " & _
                    "color based on the edge's value in the edge's range.  The lowest shade indicates the starting edge level has been violated. " & _
                    " The highest shade indicates the edge level has been violated.</li></ul> ", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(True)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property AllowEdgeRange() As Boolean
        Get
            ' Returned unchanged; the level properties keep their own values regardless of this
            ' flag.
            Return mblnAllowEdgeRange
        End Get
        Set(value As Boolean)
            ' Only the flag changes, so turning the range off leaves every start level in place
            ' and turning it back on restores them exactly as they were.
            mblnAllowEdgeRange = value
        End Set
    End Property

    ''' <summary>
    ''' The bounds, step and decimals here bind the CommitOnlyNumSpin editor, not the setter. With
    ''' displayDecimals 4, the default -0.005 shows as -0.0050, and one step down reaches -0.0055.
    ''' Per the help text, values are fractions, so 30.65% vol is entered as 0.3065.
    ''' </summary>
    <PropertyConfig("Vol Edge Start Level", "<h4>SET THE STARTING EDGE LEVEL IN VOLATILITY</h4>" & _
                        "<hr>Set the amount of volatility edge desired for this month's heat map to start displaying the lowest graduated shade of a color. " & _
                        "<h5><u>Example for Vol Edge Start Level:</u></h5> " & _
                        "<ul><li>Vol Edge Start Level = -.0050 : means if the bid or offer volatility is greater than or equal to -.0050 relative to the theoretical volatility " & _
                        "in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if the edge is" & _
                        " less than -.0050.</li></ul> " & _
                        "<h5><u>Details:</u></h5> " & _
                        "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                        "<h5><u>Also Known As:</u></h5><ul><li>Vol of 30.65% = enter as .3065</li><li>Vol = Volatility</li></ul>", _
                        minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-0.005)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeVolStartingLevel() As Double
        Get
            ' Returns the stored start level with no comparison to the ending level.
            Return mHeatMapEdgeVolStartingLevel
        End Get
        Set(value As Double)
            ' Any Double is stored, including one outside -50 to 50 when set from code, a NaN, or
            ' a start above HeatMapEdgeVolEndingLevel; the setter checks none of these.
            mHeatMapEdgeVolStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The help text's example of 0.0025 is five 0.0005 steps above the default of 0. Across the
    ''' full -50 to 50 range the editor has 200,000 such steps.
    ''' </summary>
    <PropertyConfig("Vol Edge Level", "<h4>SET THE EDGE LEVEL IN VOLATILITY</h4>" & _
                    "<hr>Set the amount of volatility edge desired for the heat map to fully display for this month.  " & _
                    " <h5><u>Example for Vol Edge Level:</u></h5> " & _
                    "<ul><li> Vol Edge Level= 0.0025 : means if the bid or offer volatility edge is greater than or equal to " & _
                    ".0025 relative to the theoretical volatility in the strike then display the heat map in the highest graduated shade of a color. </li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Vol of 30.65% = enter as .3065</li><li>Vol = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeVolEndingLevel() As Double
        Get
            ' Read independently of the start level, so a caller pairing the two reads both
            ' properties.
            Return mHeatMapEdgeVolEndingLevel
        End Get
        Set(value As Double)
            ' Stored without validation. Lowering the end below the start, for example an end of
            ' -0.01 with a start of -0.005, is accepted as is.
            mHeatMapEdgeVolEndingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' This is the bid-only counterpart of the vol start level, with the same bounds, 0.0005 step
    ''' and -0.005 default.
    ''' </summary>
    <PropertyConfig("Bid Vol Edge Start Level", "<h4>SET THE BID'S STARTING EDGE LEVEL IN VOLATILITY </h4>" & _
                       "<hr>Set the bid volatility edge amount desired for this month's heat map to start displaying the" & _
                       " lowest graduated shade of a color on the bid.  " & _
                        " <h5><u>Example for Bid Vol Edge Start Level:</u></h5> " & _
                        "<ul><li>Bid Vol Edge Start Level = -.0050 : means if the bid volatility is greater than or equal to -.0050  relative to the theoretical volatility " & _
                        "in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if the edge is" & _
                        " less than -.0050.</li></ul> " & _
                        "<h5><u>Details:</u></h5> " & _
                        "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                        "<h5><u>Also Known As:</u></h5><ul><li>Vol of 30.65% = enter as .3065</li><li>Vol = Volatility</li></ul>", _
                        minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-0.005)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeBidVolStartingLevel() As Double
        Get
            ' Returns only the bid value; it does not fall back to the overall vol start level.
            Return mHeatMapEdgeBidVolStartingLevel
        End Get
        Set(value As Double)
            ' Stored directly; the offer start level and the overall start level are left
            ' untouched.
            mHeatMapEdgeBidVolStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The bid-only end level defaults to 0. The help example of 0.0025 with a start of -0.005
    ''' gives a bid span of 0.0075, or fifteen editor steps.
    ''' </summary>
    <PropertyConfig("Bid Vol Edge Level", "<h4>SET THE BID'S EDGE LEVEL IN VOLATILITY</h4>" & _
                    "<hr>Set the bid volatility edge amount and if violated fully display the heat map on the bid for this month." & _
                    " <h5><u>Example for Bid Vol Edge Level:</u></h5> " & _
                    "<ul><li> Bid Vol Edge Level = 0.0025 : means if the bid volatility is greater than or equal to .0025  relative to the theoretical volatility " & _
                    "in the strike then display the heat map in the highest graduated shade of a color. </li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Vol of 30.65% = enter as .3065</li><li>Vol = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeBidVolEndingLevel() As Double
        Get
            ' Returns the bid end level as stored.
            Return mHeatMapEdgeBidVolEndingLevel
        End Get
        Set(value As Double)
            ' Any Double is accepted, with no check that it is at least
            ' HeatMapEdgeBidVolStartingLevel.
            mHeatMapEdgeBidVolEndingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' This is the offer-only counterpart of the vol start level, with the same -0.005 default and
    ''' 0.0005 step.
    ''' </summary>
    <PropertyConfig("Offer Vol Edge Start Level", "<h4>SET THE OFFER'S STARTING EDGE LEVEL IN VOLATILITY</h4><hr>Set the offer volatility edge amount for this month's heat map to start displaying the" & _
                        " lowest graduated shade of a color on the offer.  " & _
                        " <h5><u>Example for Offer Vol Edge Start Level:</u></h5> " & _
                        "<ul><li>Offer Vol Edge Start Level= -.0050 : means if the offer volatility is greater than or equal to -.0050 relative to the theoretical volatility " & _
                        "in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if the edge is " & _
                        "less than -.0050.</li></ul> " & _
                        "<h5><u>Details:</u></h5> " & _
                        "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                        "<h5><u>Also Known As:</u></h5><ul><li>Vol of 30.65% = enter as .3065</li><li>Vol = Volatility</li></ul>", _
                        minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-0.005)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeOfferVolStartingLevel() As Double
        Get
            ' Returns only the offer value, independent of the bid and overall levels.
            Return mHeatMapEdgeOfferVolStartingLevel
        End Get
        Set(value As Double)
            ' Stored directly with no bounds check. Editor limits of -50 to 50 apply only through
            ' the attribute.
            mHeatMapEdgeOfferVolStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The offer-only end level defaults to 0. Unlike the bid and overall vol help, this help text
    ''' has no note on entering vol as a fraction, but the same 0.0005 step and 4 decimals apply.
    ''' </summary>
    <PropertyConfig("Offer Vol Edge Level", "<h4>SET THE OFFER'S EDGE LEVEL IN VOLATILITY</h4><hr>" & _
                    "Set the offer volatility edge amount and if violated fully display the heat map on the offer for this month. " & _
                    "  <h5><u>Example for Offer Vol Edge Level:</u></h5>" & _
                    "<ul><li> Offer Vol Edge Level = 0.0025 : means if the offer volatility is greater than or equal to .0025 relative to the theoretical volatility in the strikethen " & _
                    "display the heat map in the highest graduated shade of a color. </li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Vol = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.0005, displayDecimals:=4, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeOfferVolEndingLevel() As Double
        Get
            ' Returns the offer end level as stored.
            Return mHeatMapEdgeOfferVolEndingLevel
        End Get
        Set(value As Double)
            ' Stored without comparison to HeatMapEdgeOfferVolStartingLevel.
            mHeatMapEdgeOfferVolEndingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' Tick levels use a 0.25 step and 2 decimals. The default -1 shows as -1.00, and the help
    ''' example of -2 is four steps below it. Because the type is Double, quarter ticks such as
    ''' -1.25 are valid values.
    ''' </summary>
    <PropertyConfig("Ticks Edge Start Level", "<h4>SET THE STARTING EDGE LEVEL IN NUMBER OF TICKS</h4><hr>" & _
                        "Set the number of ticks of edge desired for this month's heat map to start displaying the" & _
                        " lowest graduated shade of a color.   <h5><u>Example for Ticks Edge Start Level:</u></h5> " & _
                        "<ul><li>Ticks Edge Start Level = -2 : means if the difference between the bid or offer price" & _
                        " and theoretical price in ticks is greater than or equal to -2 in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if " & _
                        "the edge is less than -2.</li></ul> " & _
                        "<h5><u>Details:</u></h5> " & _
                        "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                        "<h5><u>Also Known As:</u></h5><ul><li>Vol = Volatility</li></ul>", _
                        minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-1R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeTicksStartingLevel() As Double
        Get
            ' Returns the stored tick start level with no rounding to whole ticks.
            Return mHeatMapEdgeTicksStartingLevel
        End Get
        Set(value As Double)
            ' Any Double is stored, so a value set from code need not fall on a 0.25 step.
            mHeatMapEdgeTicksStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The default end of 0 with the default start of -1 is a one-tick span. The help example of 1
    ''' would widen it to two ticks, or eight editor steps.
    ''' </summary>
    <PropertyConfig("Ticks Edge Level", "<h4>SET THE EDGE LEVEL IN NUMBER OF TICKS</h4><hr>" & _
                    "Set the number of ticks of edge desiredand if violated fully display the heat map for this month. " & _
                    " <h5><u>Example for Bid Ticks Edge Level:</u></h5>" & _
                    "<ul><li> Ticks Edge Level = 1 : means if the difference between the bid or offer price" & _
                    " and theoretical price in ticks is greater than or equal to 1 in the strike then " & _
                    "display the heat map in the highest graduated shade of a color. </li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Vol = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeTicksEndingLevel() As Double
        Get
            ' Returned as stored; nothing here converts between ticks and volatility.
            Return mHeatMapEdgeTicksEndingLevel
        End Get
        Set(value As Double)
            ' Stored with no check against HeatMapEdgeTicksStartingLevel.
            mHeatMapEdgeTicksEndingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' This is the bid-only tick start level: -50 to 50 in 0.25 steps, default -1.
    ''' </summary>
    <PropertyConfig("Bid Ticks Start Edge Level", "<h4>SET THE BID'S STARTING EDGE LEVEL IN NUMBER OF TICKS</h4><hr>Set the number of ticks of " & _
                        "edge on the bid desired for this month's heat map to start displaying the lowest graduated shade of a color on the bid." & _
                        " <h5><u>Example for Bid Ticks Edge Start Level:</u></h5>" & _
                        "<ul><li> Bid Ticks Edge Start Level = -2 : means if the difference between the bid" & _
                        " price and theoretical price in ticks is greater than or equal to" & _
                        " -2 in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if the edge is less than -2.</li></ul> " & _
                        "<h5><u>Details:</u></h5> " & _
                        "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                        "<h5><u>Also Known As:</u></h5><ul><li>Ticks = Volatility</li></ul>", _
                        minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-1R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeBidTicksStartingLevel() As Double
        Get
            ' Returns only the bid tick start, with no fallback to the overall tick start.
            Return mHeatMapEdgeBidTicksStartingLevel
        End Get
        Set(value As Double)
            ' Stored directly; the other tick levels are unaffected.
            mHeatMapEdgeBidTicksStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The bid-only tick end level defaults to 0. With the help example of 1 and the default start
    ''' of -1, the bid span is two ticks.
    ''' </summary>
    <PropertyConfig("Bid Ticks Edge Level", "<h4>SET THE BID'S EDGE LEVEL IN NUMBER OF TICKS</h4><hr>Set the number of ticks of edge on the bid desired and if violated fully display " & _
                    "the heat map on the bid for this month.  " & _
                    " <h5><u>Example for Bid Ticks Edge Level:</u></h5>" & _
                    "<ul><li> Bid Ticks Edge Level = 1 : means if the difference between the bid price and theoretical price in ticks is greater than or equal to 1 in the strike then display the heat map " & _
                    "in the highest graduated shade of a color.</li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Ticks = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeBidTicksEndingLevel() As Double
        Get
            ' Returns the bid tick end as stored.
            Return mHeatMapEdgeBidTicksEndingLevel
        End Get
        Set(value As Double)
            ' Any Double is accepted, including a value below the bid tick start.
            mHeatMapEdgeBidTicksEndingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' This is the offer-only tick start level, with the same bounds, step and -1 default as the
    ''' bid tick start.
    ''' </summary>
    <PropertyConfig("Offer Ticks Start Edge Level", "<h4>SET THE OFFER'S STARTING EDGE LEVEL IN NUMBER OF TICKS</h4><hr>Set the number of ticks of" & _
                    " edge on the offer desired for this month's heat map to start displaying the" & _
                    " lowest graduated shade of a color on the offer.  <h5><u>Example for Offer Ticks Edge Start Level:</u></h5> " & _
                    "<ul><li> Offer Ticks Edge Start Level = -2 : means if the difference between the offer" & _
                    " price and theoretical price in ticks is greater than or equal to -2 in the strike then display the heat map in the lowest graduated shade of a color. The heat map is not applied if the edge " & _
                    "is less than -2.</li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Ticks = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(-1R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeOfferTicksStartingLevel() As Double
        Get
            ' Returns only the offer tick start value.
            Return mHeatMapEdgeOfferTicksStartingLevel
        End Get
        Set(value As Double)
            ' Stored directly with no bounds or step check.
            mHeatMapEdgeOfferTicksStartingLevel = value
        End Set
    End Property

    ''' <summary>
    ''' The offer-only tick end level defaults to 0, one tick above the default offer start of -1.
    ''' </summary>
    <PropertyConfig("Offer Ticks Edge Level", "<h4>SET THE OFFER'S EDGE LEVEL IN NUMBER OF TICKS</h4><hr>Set the number of ticks of edge on the" & _
                    " offer desired and if violated fully display the heat map on the offer for this month." & _
                    "  <h5><u>Example for Offer Ticks Edge Level:</u></h5> " & _
                    "<ul><li> Offer Ticks Edge Level = 1 : means if the difference between the offer price and" & _
                    " theoretical price in ticks is greater than or equal to 1 in the strike" & _
                    " then display the heat map in the highest graduated shade of a color.</li></ul> " & _
                    "<h5><u>Details:</u></h5> " & _
                    "<ul><li> Formatting options  =  located on the main window's properties under option sheets: formats.</li></ul>" & _
                    "<h5><u>Also Known As:</u></h5><ul><li>Ticks = Volatility</li></ul>", _
                    minValue:=-50, maxValue:=50, valueIncrement:=0.25, displayDecimals:=2, customEditor:="CommitOnlyNumSpin", CustomGroup:="Heat Map Edge Levels")> _
    <DefaultValue(0R)>
    <SeriesChange(modOptions.SeriesChange.HeatMap)>
    Public Property HeatMapEdgeOfferTicksEndingLevel() As Double
        Get
            ' Returns the offer tick end as stored.
            Return mHeatMapEdgeOfferTicksEndingLevel
        End Get
        Set(value As Double)
            ' Stored without comparison to HeatMapEdgeOfferTicksStartingLevel; as with every
            ' setter here, consistency between the start and end levels is left to whoever sets
            ' them.
            mHeatMapEdgeOfferTicksEndingLevel = value
        End Set
    End Property

End Class
End Namespace
