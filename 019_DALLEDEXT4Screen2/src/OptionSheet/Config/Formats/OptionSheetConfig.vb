' Holds the option sheet's editable settings: toolbar visibility flags, the header description
' style, per-month price and delta colors, window-management buttons, general sheet layout and a
' predefined inventory column view. Each settings class implements IConfigurable by returning
' constant names and categories, a per-instance GUID as its id, and answers from FilterProperty
' and IsEnabled keyed by property-name strings. PropertyConfig and DefaultValue attributes on the
' properties carry each label, help text and declared default. MonthTypeConverter is bound to
' MonthConfig and builds one from comma-separated name=color text. SheetConfig's ViewID shares its
' value with SharedSettingsHost unless PinView is set, so PinView must be assigned before ViewID
' for a stored view id to land in the right place.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Settings
Imports DALLEDEX.T4Grid
Namespace OptionSheet.Config.Formats
    ''' <summary>
    ''' Plain set of flags for the futures toolstrip. Every property is a direct field read or
    ''' write; nothing validates a value or reacts when it changes.
    ''' </summary>
    <Configurable("Futures Toolstrip Configurations")> _
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)> _
    Public Class FuturesToolstripConfig
        Implements IConfigurable
        ' //
        ' // Private (Read/Write/Config) data for the Properties.
        ' //
        Private mblnShowMarketMode As Boolean = False
        ''' <summary>
        ''' The field initializers in this block give the real starting values, and each one matches
        ''' the DefaultValue attribute on its property. DefaultValue only describes a default and
        ''' never sets the field, so a changed initializer needs its attribute changed too, or a new
        ''' instance will not count as holding its default.
        ''' </summary>
        Private mblnShowMonth As Boolean = True
        Private mblnShowBidOffer As Boolean = True
        Private mblnShowSize As Boolean = False
        Private mblnShowNetChg As Boolean = False
        Private mblnShowSettle As Boolean = False
        ' //
        ' // Private data for the Config Info.
        ' //
        Private msConfigID As String = Guid.NewGuid().ToString()
        ' //
        ' // REGION = Properties.
        ' //

        <PropertyConfig("Show Market Mode", "Show market mode in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(False)> _
        Public Property ShowMarketMode As Boolean
            Get
                Return mblnShowMarketMode
            End Get
            Set(ByVal value As Boolean)
                mblnShowMarketMode = value
            End Set
        End Property
        <PropertyConfig("Show Month", "Show the underlying's month in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(True)> _
        Public Property ShowMonth As Boolean
            Get
                Return mblnShowMonth
            End Get
            Set(ByVal value As Boolean)
                mblnShowMonth = value
            End Set
        End Property
        <PropertyConfig("Show Bid / Offer", "Show bid and offer prices in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(True)> _
        Public Property ShowBidOffer As Boolean
            Get
                Return mblnShowBidOffer
            End Get
            Set(ByVal value As Boolean)
                mblnShowBidOffer = value
            End Set
        End Property
        <PropertyConfig("Show Size", "Show bid and offer size in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(False)> _
        Public Property ShowSize As Boolean
            Get
                Return mblnShowSize
            End Get
            Set(ByVal value As Boolean)
                mblnShowSize = value
            End Set
        End Property
        <PropertyConfig("Show Net Change", "Show net change in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(False)> _
        Public Property ShowNetChg As Boolean
            Get
                Return mblnShowNetChg
            End Get
            Set(ByVal value As Boolean)
                mblnShowNetChg = value
            End Set
        End Property
        <PropertyConfig("Show Settle", "Show settlement price in futures toolbar when toolbar is collpased.")> _
        <DefaultValue(False)> _
        Public Property ShowSettle As Boolean
            Get
                Return mblnShowSettle
            End Get
            Set(ByVal value As Boolean)
                mblnShowSettle = value
            End Set
        End Property


        ''' <summary>
        ''' Returns fixed prompt text instead of the type name, so anywhere the object itself is
        ''' shown as a value it reads as an invitation to edit. The text does not depend on any
        ''' setting.
        ''' </summary>
        Public Overrides Function ToString() As String

            Return "Click to edit..."

        End Function
        ' //
        ' // REGION = IConfigurable
        ' //
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' A constant category string, identical for every instance.
                Return "PopOut for Futures"
            End Get
        End Property
        ''' <summary>
        ''' Filters nothing: the answer is False for every name, including names that match no
        ''' property.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function


        ''' <summary>
        ''' Every property name, known or not, is reported as enabled.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
        ''' <summary>
        ''' The GUID string is created once per instance when the field initializes. It stays fixed
        ''' for the life of this object, but a newly constructed instance gets a different id.
        ''' </summary>
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "PopOut for Futures Toolstrip"
            End Get
        End Property


    End Class
    ''' <summary>
    ''' Header display settings: the description length and how the call/put marker appears inside a
    ''' description. Like the toolstrip classes, every property is a plain field accessor.
    ''' </summary>
    <Configurable("Header Configurations")> _
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)> _
    Public Class PopOutHeadersConfig
        Implements IConfigurable
        ' //
        ' // Private (Read/Write/Config) data for the Properties.
        ' //
        Private meDescription As modOptions.SheetHeadersDescriptionType = modOptions.SheetHeadersDescriptionType.Long
        Private mblnCallPutAfterDescription As Boolean = False
        Private mblnCallPutColorBar As Boolean = False
        Private mstrFiller1 As String
        ' //
        ' // Private data for the Config Info.
        ' //
        Private msConfigID As String = Guid.NewGuid().ToString()
        ' //
        ' // REGION = Properties.
        ' //

        <PropertyConfig("Descriptions Length", "How to display option sheet header field descriptions (none, short, medium, long).")> _
        <DefaultValue(GetType(modOptions.SheetHeadersDescriptionType), "3")> _
        Public Property Descriptions() As modOptions.SheetHeadersDescriptionType
            Get
                ' The DefaultValue attribute above gives its default as the text "3", converted to
                ' SheetHeadersDescriptionType, while the field starts at Long. Both must name the
                ' same member for a fresh instance to report its default.
                Return meDescription
            End Get
            Set(ByVal Value As modOptions.SheetHeadersDescriptionType)
                meDescription = Value
            End Set
        End Property
        ''' <summary>
        ''' When False, which is also the starting value, the call/put indicator is described as
        ''' placed before the description text.
        ''' </summary>
        <PropertyConfig("Call/Put After Description", "Whether to display Call/Put indicator on the after (checked)  or before (unchecked) within the description.")> _
         <DefaultValue(False)> _
         Public Property CallPutAfterDescription() As Boolean
            Get
                Return mblnCallPutAfterDescription
            End Get
            Set(ByVal Value As Boolean)
                mblnCallPutAfterDescription = Value
            End Set
        End Property


        ''' <summary>
        ''' Picks between a color bar and a character for the call/put marker. The starting value
        ''' matches the False in DefaultValue.
        ''' </summary>
        <PropertyConfig("Use Call/Put Color Bar", "Whether to display a  color bar (checked)  or a charactor(unchecked) for the Call/Put within the description.")> _
        <DefaultValue(False)> _
        Public Property DescriptionCallPutColorBar() As Boolean
            Get
                Return mblnCallPutColorBar
            End Get
            Set(ByVal Value As Boolean)
                mblnCallPutColorBar = Value
            End Set
        End Property



        Public Overrides Function ToString() As String

            Return "Click to edit..."

        End Function
        ' //
        ' // REGION = IConfigurable
        ' //
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "PopOut for headers config"
            End Get
        End Property
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function


        ''' <summary>
        ''' Disables exactly one name, the string "Filler1", and enables every other name. The
        ''' result is assigned through the function-name variable, which VB returns at End Function.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            If propertyname = "Filler1" Then
                IsEnabled = False
            Else
                IsEnabled = True
            End If
        End Function
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "PopOut for headers"
            End Get
        End Property

    End Class
    ''' <summary>
    ''' Four colors for the price and delta cells of one month. Unlike the other settings classes it
    ''' declares no defaults. Equality is by color value, and the TypeConverter attribute makes
    ''' TypeDescriptor.GetConverter return MonthTypeConverter, so a MonthConfig can be built from
    ''' text.
    ''' </summary>
    <Configurable("Month Configurations")> _
<SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)> _
<TypeConverter(GetType(MonthTypeConverter))> _
    Public Class MonthConfig
        Implements IConfigurable
        Implements IEquatable(Of MonthConfig)
        ' //
        ' // Private (Read/Write/Config) data for the Properties.
        ' //
        Private mcBackColorPrice As System.Drawing.Color
        ''' <summary>
        ''' None of the four color fields has an initializer, so each starts as the Color
        ''' structure's default, Color.Empty, until it is set or parsed.
        ''' </summary>
        Private mcFontColorPrice As System.Drawing.Color
        Private mcBackColorDelta As System.Drawing.Color
        Private mcFontColorDelta As System.Drawing.Color

        ' //
        ' // Private data for the Config Info.
        ' //
        Private msConfigID As String = Guid.NewGuid().ToString()
        ' //
        ' // REGION = Properties.
        ' //

        <PropertyConfig("Price: Background Colors", "Change the background color of the Price.")> _
        Public Property BackColorPrice As System.Drawing.Color
            Get
                Return mcBackColorPrice
            End Get
            Set(ByVal value As System.Drawing.Color)
                mcBackColorPrice = value
            End Set
        End Property
        <PropertyConfig("Price: Font Colors", "Change the font color of the price.")> _
        Public Property FontColorPrice As System.Drawing.Color
            Get
                Return mcFontColorPrice
            End Get
            Set(ByVal value As System.Drawing.Color)
                mcFontColorPrice = value
            End Set
        End Property

        <PropertyConfig("Delta: Background Colors", "Change the background color of the Delta.")> _
        Public Property BackColorDelta As System.Drawing.Color
            Get
                Return mcBackColorDelta
            End Get
            Set(ByVal value As System.Drawing.Color)
                mcBackColorDelta = value
            End Set
        End Property
        <PropertyConfig("Delta: Font Colors", "Change the font color of the Delta.")> _
        Public Property FontColorDelta As System.Drawing.Color
            Get
                Return mcFontColorDelta
            End Get
            Set(ByVal value As System.Drawing.Color)
                mcFontColorDelta = value
            End Set
        End Property



        Public Overrides Function ToString() As String

            Return "Click to edit..."

        End Function
        ' //
        ' // REGION = IConfigurable
        ' //
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "PopOut for Individual Months "
            End Get
        End Property
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function


        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "Individual Months"
            End Get
        End Property

        'Implements the IEquatable(Of MonthConfig) Interface
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            ' Compares the four colors by their ARGB values rather than with Color.Equals, which
            ' also weighs a color's name and known-color status. For example, Color.Red and
            ' Color.FromArgb(255, 255, 0, 0) compare equal here because both give the same ToArgb
            ' value.
            Dim otherPoint As MonthConfig = TryCast(obj, MonthConfig)
            If (otherPoint IsNot Nothing) Then
                ' All four pairs must match. AndAlso stops at the first pair that differs, so the
                ' remaining colors are not compared.
                Return otherPoint.FontColorPrice.ToArgb().Equals(Me.FontColorPrice.ToArgb()) AndAlso otherPoint.FontColorDelta.ToArgb().Equals(Me.FontColorDelta.ToArgb()) AndAlso otherPoint.BackColorPrice.ToArgb().Equals(Me.BackColorPrice.ToArgb()) AndAlso otherPoint.BackColorDelta.ToArgb().Equals(Me.BackColorDelta.ToArgb())
            End If

            ' Reached for Nothing and for any object that is not a MonthConfig, since TryCast
            ' yields Nothing in both cases.
            Return False
        End Function

        ''' <summary>
        ''' Strongly typed IEquatable entry point. CObj sends it through the Object overload, so a
        ''' Nothing argument also returns False.
        ''' </summary>
        Public Overloads Function Equals1(ByVal other As MonthConfig) As Boolean Implements IEquatable(Of MonthConfig).Equals
            Return Me.Equals(CObj(other))
        End Function

    End Class

    ''' <summary>
    ''' Builds a MonthConfig from text of the form name=color, name=color. Parsing never throws to
    ''' the caller; problems are traced and the partly filled object is still returned.
    ''' </summary>
    Public Class MonthTypeConverter
        Inherits TypeConverter
        ''' <summary>
        ''' The context and culture arguments are not used. For "BackColorPrice=Red,
        ''' FontColorPrice=White" the result has BackColorPrice Red and FontColorPrice White, while
        ''' the two delta colors stay Color.Empty.
        ''' </summary>
        Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object

            ' Created before any parsing, so a failure part way through still returns an object
            ' holding whatever colors were set before the failure.
            Dim oMonthConfig As MonthConfig = New MonthConfig

            Try

                Dim sMonthSettings() As String = Nothing

                Dim asColorNames As String()

                ' VB Split on commas. The example text above yields two entries,
                ' "BackColorPrice=Red" and " FontColorPrice=White", and the second keeps its
                ' leading space.
                sMonthSettings = Split(value.ToString, ",")
                If sMonthSettings.Length > 0 Then
                    For Each sMonthSetting As String In sMonthSettings
                        ' Each entry is split on "=" into the setting name and the color name.
                        asColorNames = Split(sMonthSetting, "=")

                        ' Only entries with exactly one "=" are used. "Red" (one part) and "A=B=C"
                        ' (three parts) are skipped without any trace.
                        If asColorNames.Length = 2 Then
                            Try

                                ' Only the key is trimmed and upper-cased, so " FontColorPrice"
                                ' and "fontcolorprice" both match. Keys that fit no case are
                                ' ignored, and the color text goes to FromName untrimmed.
                                Select Case asColorNames(0).ToUpper.Trim

                                    Case "BACKCOLORPRICE"
                                        ' Color.FromName resolves a color by name, such as "Red"
                                        ' giving Color.Red.
                                        oMonthConfig.BackColorPrice = System.Drawing.Color.FromName(asColorNames(1))

                                    Case "FONTCOLORPRICE"
                                        oMonthConfig.FontColorPrice = System.Drawing.Color.FromName(asColorNames(1))

                                    Case "BACKCOLORDELTA"
                                        oMonthConfig.BackColorDelta = System.Drawing.Color.FromName(asColorNames(1))

                                    Case "FONTCOLORDELTA"
                                        oMonthConfig.FontColorDelta = System.Drawing.Color.FromName(asColorNames(1))

                                End Select

                            Catch ex As Exception
                                ' This inner catch covers one entry only, so an error in one pair
                                ' is traced and the loop still goes on to the later pairs.
                                modTrace.TraceException(TraceLevel.Error, ex)
                            End Try

                        End If
                    Next

                End If

            Catch ex As Exception
                ' Catches errors outside a single entry. For example, a Nothing value makes
                ' value.ToString throw, and a MonthConfig with all four colors Empty is returned.
                modTrace.TraceException(TraceLevel.Error, ex)
            End Try

            ' Always returns an object, never Nothing, whether or not any entry parsed.
            Return oMonthConfig

        End Function

    End Class

    ''' <summary>
    ''' Visibility flags for the option sheet controls toolstrip. Every property is grouped under
    ''' "Show when expanded" through CustomGroup and is a plain field accessor.
    ''' </summary>
    <Configurable("Toolstrip Configurations")> _
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)> _
    Public Class ToolstripConfig
        Implements IConfigurable
        ' //
        ' // Private (Read/Write/Config) data for the Properties.
        ' //
        Private mblnShowMonthSelector As Boolean = True
        Private mblnShowViewsSelector As Boolean = False
        Private mblnShowFuturesFeedButton As Boolean = False
        Private mblnShowStaticFuturesUpDownButtons As Boolean = False
        Private mblnShowVolUpDownButtons As Boolean = False
        ''' <summary>
        ''' Each field that backs a property below starts at the same value its DefaultValue
        ''' attribute declares; keep them paired when changing either.
        ''' </summary>
        Private mblnShowDTELabel As Boolean = True
        Private mblnShowRealExpiryDateLabel As Boolean = True
        Private mblnShowStraddleButton As Boolean = False
        Private mblnShowLadderButton As Boolean = False
        Private mblnShowCenterButton As Boolean = True
        Private mblnShowShortDesription As Boolean = True

        ' //
        ' // Private data for the Config Info.
        ' //
        Private msConfigID As String = Guid.NewGuid().ToString()
        ' //
        ' // REGION = Properties.
        ' //

        <PropertyConfig("Show Static Future Up/Down Buttons", "Show static futures up and down buttons on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
        <DefaultValue(False)> _
        Public Property ShowStaticFuturesUpDownButtons As Boolean
            Get
                ' Plain accessor. Both the starting value and DefaultValue are False.
                Return mblnShowStaticFuturesUpDownButtons
            End Get
            Set(ByVal value As Boolean)
                mblnShowStaticFuturesUpDownButtons = value
            End Set
        End Property
        <PropertyConfig("Show Vol Up/Down Buttons ", "Show volatility up and down buttons on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
        <DefaultValue(False)> _
        Public Property ShowVolUpDownButtons As Boolean
            Get
                Return mblnShowVolUpDownButtons
            End Get
            Set(ByVal value As Boolean)
                mblnShowVolUpDownButtons = value
            End Set
        End Property

        <PropertyConfig("Show Futures Feed ", "Show futures feed button on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
        <DefaultValue(False)> _
        Public Property ShowFuturesFeedButton As Boolean
            Get
                Return mblnShowFuturesFeedButton
            End Get
            Set(ByVal value As Boolean)
                mblnShowFuturesFeedButton = value
            End Set
        End Property
        <PropertyConfig("Show DTE", "Show DTE (days to expiry) on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
        <DefaultValue(True)> _
        Public Property ShowDTELabel As Boolean
            Get
                ' Starts True, matching its DefaultValue.
                Return mblnShowDTELabel
            End Get
            Set(ByVal value As Boolean)
                mblnShowDTELabel = value
            End Set
        End Property

        ''' <summary>
        ''' The only property in this class whose help text does not mention the collapsed toolbar.
        ''' </summary>
        <PropertyConfig("Show Expiry Date", "Show the expiry date.", CustomGroup:="Show when expanded")> _
        <DefaultValue(True)> _
        Public Property ShowRealExpiryDateLabel As Boolean
            Get
                Return mblnShowRealExpiryDateLabel
            End Get
            Set(ByVal value As Boolean)
                mblnShowRealExpiryDateLabel = value
            End Set
        End Property
        <PropertyConfig("Show Straddle", "Show straddle price button on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
       <DefaultValue(False)> _
        Public Property ShowStraddleButton As Boolean
            Get
                Return mblnShowStraddleButton
            End Get
            Set(ByVal value As Boolean)
                mblnShowStraddleButton = value
            End Set
        End Property

        <PropertyConfig("Show Ladder Button", "Show ladder button on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
       <DefaultValue(False)> _
        Public Property ShowLadderButton As Boolean
            Get
                Return mblnShowLadderButton
            End Get
            Set(ByVal value As Boolean)
                mblnShowLadderButton = value
            End Set
        End Property

        <PropertyConfig("Show Center Button", "Show center sheet to at the money strike button on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
        <DefaultValue(True)> _
       Public Property ShowCenterButton As Boolean
            Get
                ' Starts True, matching its DefaultValue.
                Return mblnShowCenterButton
            End Get
            Set(ByVal value As Boolean)
                mblnShowCenterButton = value
            End Set
        End Property

        <PropertyConfig("Show Short Description", "Show the short description on the toolbar when collapsed.", CustomGroup:="Show when expanded")> _
       <DefaultValue(True)> _
       Public Property ShowShortDesription As Boolean
            Get
                Return mblnShowShortDesription
            End Get
            Set(ByVal value As Boolean)
                mblnShowShortDesription = value
            End Set
        End Property

        Public Overrides Function ToString() As String

            Return "Click to edit..."

        End Function
        ' //
        ' // REGION = IConfigurable
        ' //
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "PopOut for Option Sheet Controls"
            End Get
        End Property
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function


        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "PopOut for Option Sheet Controls Toolstrip"
            End Get
        End Property


    End Class
    ''' <summary>
    ''' Two flags for the sheet window-management toolbar. Neither property has a DefaultValue
    ''' attribute, and both fields start True.
    ''' </summary>
    <Configurable("Window Management Toolbar")> _
   <SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)> _
    Public Class WindowsManagementConfig
        Implements IConfigurable
        ' //
        ' // Private (Read/Write/Config) data for the Properties.
        ' //
        Private mblnShowSheetWindowsManagementToolbar As Boolean = True
        ''' <summary>
        ''' Plain flag with no dependency on ShowSheetWindowsManagementToolbar in this class; both
        ''' can be set independently.
        ''' </summary>
        Private mblnShowAllOnTopButton As Boolean = True

        ' //
        ' // Private data for the Config Info.
        ' //
        Private msConfigID As String = Guid.NewGuid().ToString()
        ' //
        ' // REGION = Properties.
        ' //

        <PropertyConfig("Show Sheet Management", "Whether to display option sheets windows management toolbar.")> _
        Public Property ShowSheetWindowsManagementToolbar As Boolean
            Get
                Return mblnShowSheetWindowsManagementToolbar
            End Get
            Set(ByVal value As Boolean)
                mblnShowSheetWindowsManagementToolbar = value
            End Set
        End Property

        <PropertyConfig("Show All On Top Button ", "Whether to display Show All On Top Button.")> _
        Public Property ShowAllOnTopButton As Boolean
            Get
                Return mblnShowAllOnTopButton
            End Get
            Set(ByVal value As Boolean)
                mblnShowAllOnTopButton = value
            End Set
        End Property


        Public Overrides Function ToString() As String

            Return "Click to edit..."

        End Function
        ' //
        ' // REGION = IConfigurable
        ' //
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "PopOut for Sheet Windows Management "
            End Get
        End Property
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function


        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                Return msConfigID
            End Get
        End Property
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                Return "Sheet Windows Management Toolstrip"
            End Get
        End Property


    End Class
End Namespace
Namespace OptionSheet.Config
    ''' <summary>
    ''' General per-window sheet settings. It is the only class here whose ViewID property routes
    ''' through shared settings instead of its own field.
    ''' </summary>
    <Configurable("General Sheet Configurations")> _
    Public Class SheetConfig
        Implements IConfigurable

        ''' <summary>
        ''' A new sheet starts with the Horizontal layout.
        ''' </summary>
        Private meOptSheetLayout As modOptions.OptionSheetLayoutType = modOptions.OptionSheetLayoutType.Horizontal

        ''' <summary>
        ''' Starts empty and is stored upper-cased by its setter.
        ''' </summary>
        Private mstrModelSeriesID As String = ""
        ''' <summary>
        ''' Holds a view id only while PinView is True. The ViewID setter blanks it whenever it runs
        ''' unpinned.
        ''' </summary>
        Private mstrViewID As String = ""
        Private mblnPinView As Boolean = False
        Private mblnPinSeries As Boolean = False

        Private mblnExpandAllToolStrips As Boolean = False

        Private mblnUseContractWindowEntry As Boolean = False
        ''' <summary>
        ''' Kept as a Guid and converted to a string on each ObjectId read. The conversion gives the
        ''' same text every time for this instance.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid()
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Sheet Orientation", "Choose between a Horizontal layout or Vertical layout.", CustomGroup:="Layout")> _
        Public Property Layout As modOptions.OptionSheetLayoutType
            Get
                Return meOptSheetLayout
            End Get
            Set(ByVal value As modOptions.OptionSheetLayoutType)
                meOptSheetLayout = value
            End Set
        End Property

        ''' <summary>
        ''' Decides where ViewID reads and writes. Changing it moves no value: after switching from
        ''' False to True, ViewID returns the local field, which is empty if the last ViewID write
        ''' happened while unpinned.
        ''' </summary>
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Pin View", "Force an option sheet to a specific view.")> _
        Public Property PinView As Boolean
            Get
                Return mblnPinView
            End Get
            Set(ByVal value As Boolean)
                mblnPinView = value
            End Set
        End Property
        ''' <summary>
        ''' Plain flag. Unlike PinView, it changes how no other property in this class behaves.
        ''' </summary>
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Pin Series", "Force an option sheet to a specific series.")> _
        Public Property PinSeries As Boolean
            Get
                Return mblnPinSeries
            End Get
            Set(ByVal value As Boolean)
                mblnPinSeries = value
            End Set
        End Property
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Model Series ID", "Model Series ID")> _
        <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.")> _
        Public Property ModelSeriesID As String
            Get
                Return mstrModelSeriesID
            End Get
            Set(ByVal Value As String)
                ' The stored id is upper-cased, so setting "es" reads back as "ES".
                mstrModelSeriesID = Value.ToUpper
            End Set
        End Property
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("ViewID", "The unique id of the view being used for the options sheet.")> _
        Public Property ViewID As String
            Get
                ' Starts as an empty string, so the getter returns "" if reading the shared
                ' setting throws.
                Dim sValue As String = ""
                Try
                    ' Pinned sheets report their own id. Unpinned sheets report the id held by the
                    ' shared SheetViews settings, so every unpinned SheetConfig that reads here
                    ' sees the same value.
                    If PinView Then
                        sValue = mstrViewID
                    Else
                        sValue = DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.SheetViews.ViewID
                    End If
                Catch ex As Exception
                    ' The failure is traced and swallowed, and the getter returns "".
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try
                Return sValue
            End Get
            Set(ByVal Value As String)
                Try
                    ' With PinView True, setting "A" keeps "A" locally. With PinView False, the
                    ' local copy becomes "" and "A" goes to shared SheetViews.ViewID, so loading
                    ' code must set PinView first or a pinned id ends up in shared settings.
                    If PinView Then
                        mstrViewID = Value
                    Else
                        ' Cleared so that a later switch to pinned does not bring back an old
                        ' local id.
                        mstrViewID = ""
                        DALLEDEX.T4Screen2.Settings.SharedSettingsHost.Instance.SheetViews.ViewID = Value
                    End If
                Catch ex As Exception
                    ' A failure writing the shared setting is traced and not rethrown, so the
                    ' caller cannot tell that the write failed.
                    modTrace.TraceException(TraceLevel.Error, ex)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' The help text contains HTML tags. The field starts False, matching DefaultValue.
        ''' </summary>
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Expand Toolbars", "<h4> Expand all toolstrips. </h4><hr>", CustomGroup:="Layout")> _
        <ComponentModel.DefaultValue(False)> _
        Public Property ExpandAllToolStrips As Boolean
            Get
                Return mblnExpandAllToolStrips
            End Get
            Set(ByVal value As Boolean)
                mblnExpandAllToolStrips = value
            End Set
        End Property

        ''' <summary>
        ''' Help text is HTML, and the starting value matches the False in DefaultValue.
        ''' </summary>
        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Use Contract Window Entry", "<h4> Use the contract window as the order entry method as opposed to the price prompt. </h4><hr>")> _
        <ComponentModel.DefaultValue(False)> _
        Public Property UseContractWindowEntry As Boolean
            Get
                Return mblnUseContractWindowEntry
            End Get
            Set(ByVal value As Boolean)
                mblnUseContractWindowEntry = value
            End Set
        End Property

        ''' <summary>
        ''' A constant name shared by every instance. ObjectId is what tells instances apart.
        ''' </summary>
        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Option Sheet Window"
            End Get
        End Property

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General"
            End Get
        End Property

        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' Returns True for exactly three of the seven properties here: ViewID,
            ' ExpandAllToolStrips and ModelSeriesID.
            Select Case propertyname

                Case "ViewID", "ExpandAllToolStrips", "ModelSeriesID"
                    Return True

                ' Every other name, including unknown ones, leaves the Select and reaches the
                ' False below.
                Case Else
            End Select

            Return False

        End Function

        ''' <summary>
        ''' All names are enabled, including the filtered ones.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled

            Return True

        End Function

    End Class

    ''' <summary>
    ''' A reduced sheet configuration that repeats ExpandAllToolStrips, UseContractWindowEntry and
    ''' the layout (here named SheetLayout) from SheetConfig, plus the obsolete MultiSheets flag.
    ''' Nothing ties its fields to a SheetConfig instance.
    ''' </summary>
    <DALLEDEX.T4Grid.Configuration.Configurable("Minimum Sheet Configurations")> _
    Public Class SheetMinimumConfig
        Implements IConfigurable
        ''' <summary>
        ''' All four fields start False or Horizontal, the same starting values SheetConfig uses for
        ''' the fields they share.
        ''' </summary>
        Private mbMultiSheets As Boolean = False
        Private mblnExpandAllToolStrips As Boolean = False
        Private mblnUseContractWindowEntry As Boolean = False
        Private meOptSheetLayout As modOptions.OptionSheetLayoutType = modOptions.OptionSheetLayoutType.Horizontal
        Private mConfigId As Guid = Guid.NewGuid()

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Multi-Sheets", "Whether this window can display multiple expiries or contracts.", CustomGroup:="Layout")> _
        <Obsolete("This only exists for backward compatability.  Once Users have been on version 4.3.66 or later, saved and are stable these can go.  Removing will break backward compatability to earlier verisons.  Search this message to locate all that can go.")> _
        Public Property MultiSheets As Boolean
            Get
                Return mbMultiSheets
            End Get
            Set(ByVal value As Boolean)
                ' The assignment happens only when the value differs. No event or other side
                ' effect follows either way, so the result matches a plain assignment.
                If (mbMultiSheets <> value) Then
                    mbMultiSheets = value
                End If
            End Set
        End Property

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Expand Toolbars", "Expand and collpase all the toolbars in the window.")> _
        Public Property ExpandAllToolStrips As Boolean
            Get
                Return mblnExpandAllToolStrips
            End Get
            Set(ByVal value As Boolean)
                ' Same compare-then-assign pattern as MultiSheets.
                If (mblnExpandAllToolStrips <> value) Then
                    mblnExpandAllToolStrips = value
                End If
            End Set
        End Property

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Use Contract Window", "Use contract window as entry method.")> _
        Public Property UseContractWindowEntry As Boolean
            Get
                Return mblnUseContractWindowEntry
            End Get
            Set(ByVal value As Boolean)
                If (mblnUseContractWindowEntry <> value) Then
                    mblnUseContractWindowEntry = value
                End If
            End Set
        End Property

        <DALLEDEX.T4Grid.Configuration.PropertyConfig("Sheet Orientation", "Choose between a horizontal layout or vertical layout.", CustomGroup:="Layout")> _
        Public Property SheetLayout As modOptions.OptionSheetLayoutType
            Get
                Return meOptSheetLayout
            End Get
            Set(ByVal value As modOptions.OptionSheetLayoutType)
                ' Enum values are compared with <>, so assigning the current layout leaves the
                ' field as it was.
                If (meOptSheetLayout <> value) Then
                    meOptSheetLayout = value
                End If
            End Set
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Option Sheet Minimum Configs"
            End Get
        End Property

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "General"
            End Get
        End Property

        ''' <summary>
        ''' Returns True for three of the four properties. SheetLayout is the only one that gets
        ''' False, along with any unknown name.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Dim bFiltered As Boolean = False
            Select Case propertyname
                Case "ExpandAllToolStrips", "UseContractWindowEntry", "MultiSheets"
                    bFiltered = True

                Case Else
            End Select

            Return bFiltered
        End Function

        ''' <summary>
        ''' Every name is reported as enabled, whether or not it is filtered.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A built-in view named "Inventory". It fixes which ViewConfig columns are shown, and its id
    ''' is its view name.
    ''' </summary>
    <Configurable("Views")> _
   <SharedSettingsChanged(SharedSettingsChangedCategory.SheetViews)> _
    Public Class ViewConfigInventory
        Inherits ViewConfig

        Public Sub New()
            ' The base class is given a placeholder name, which the next line replaces at once.
            MyBase.New("(view name)")

            ' Set before the flags. The id and ObjectId members below return this name, so
            ' "Inventory" is this view's identity.
            ViewName = "Inventory"

            ' Fixes every column flag for this view: strike, inventory, theo, delta, working
            ' orders, bid/offer price and the strike distance and deviation columns are on, and
            ' the rest are off.
            ShowSeparator1 = False
            ShowStrikeTwo = True
            ShowInventoryCP = True
            ShowInventoryNet = True
            ShowCPTheo = True
            ShowCPDelta = True
            ShowStraddle = False
            ShowWorkingOrders = True
            ShowBidOfferPrice = True
            ShowBidOfferVolatility = False
            ShowBidAskVolume = False
            ShowEdge = False
            ShowVolatility = False
            ShowVega = False
            ShowOEV = False
            ShowOEG = False
            ShowOET = False
            ShowGamma = False
            ShowTheta = False
            ShowVegaCash = False
            ShowThetaCash = False
            ShowSlopePremium = False
            ShowStrikeDistancePercentage = True
            ShowStrikeStDevDTE = True
            ShowStrikeStDev = True
            ShowStrikeRent = True
            ShowLastTrade = False
            ShowTheoAtFutSettle = False
            ShowSettlesLessTheoPriceAtFutSettleOverUnder = False
            ShowTheoVolAtFutSettle = False
            ShowSettleVol = False
            ShowSettleVolLessVolAtSettle = False
            ShowSettles = False
            ShowSettlesLessTheo = False
            ShowNetChange = False
            ShowLastTradeVolume = False
            ShowTTV = False
            ShowOI = False
            ShowOINetChg = False
            ShowLastTradePriceOverUnderTheoPrice = False
            ShowLastTradeDiffOverUnderTheoPrice = False

            ' Runs after every Show flag above is assigned, so it works with this view's final
            ' flag values. Moving it higher would let later assignments change flags after it has
            ' run.
            CreateSortOrder()

        End Sub

        ''' <summary>
        ''' Always reports this as a default view, whatever its flags or name.
        ''' </summary>
        Public Overrides Function IsDefaultView() As Boolean
            Return True
        End Function
        ''' <summary>
        ''' Goes through id, so ObjectId equals ViewName ("Inventory" after construction) rather
        ''' than a GUID.
        ''' </summary>
        Public Overrides ReadOnly Property ObjectId As String
            Get
                Return id
            End Get
        End Property
        ''' <summary>
        ''' The setter discards the value, so assigning id has no effect. The id changes only when
        ''' ViewName changes.
        ''' </summary>
        Public Overrides Property id() As String
            Get
                Return ViewName
            End Get
            Set(ByVal value As String)
            End Set
        End Property

    End Class

End Namespace
