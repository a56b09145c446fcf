Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid.Configuration.ConfigUtil
Imports DALLEDEX.T4Grid.ResourceManager
Imports System.ComponentModel
Imports DALLEDEX.T4Screen2.OptionSheet
Imports DALLEDEX.T4Screen2.Settings

Namespace OptionSheet.Config.Formats

    ''' <summary>
    ''' Holds every option sheet format setting. Each property's attributes supply its label, help
    ''' text, group, editor limits and per-theme defaults. SaveSettings writes the values under a
    ''' single SheetFormats element, and LoadSettings reads them back from it.
    ''' </summary>
    <ConfigurableAttribute("Format Configurations")>
    <SharedSettingsChanged(SharedSettingsChangedCategory.SheetFormats)>
    Public Class SheetFormatsConfig
        Implements IConfigurable, ISettings

        ''' <summary>
        ''' Holds the option sheet's display formats: value settings, style objects with back
        ''' colour, font and alignment parts, border colours, and three nested toolbar and header
        ''' objects. A configuration view reads each property's attributes for its label, help text,
        ''' group, editor limits and per-theme defaults. Through IConfigurable the view asks
        ''' FilterProperty which settings to hide; AllowFormatIndividualMonths decides whether the
        ''' combined theoretical styles or the per-month styles are shown. Through ISettings,
        ''' SaveSettings writes everything under one SheetFormats XML element and LoadSettings reads
        ''' back the first such element it finds. Setters raise nothing, so code that changes
        ''' formats calls RaiseFormatUpdate afterwards to tell FormatUpdate listeners.
        ''' </summary>
        Public Event FormatUpdate(ByVal sender As Object, ByVal e As System.EventArgs)

        ''' <summary>
        ''' No setter in this class raises FormatUpdate. Code that changes a format must call this
        ''' afterwards for listeners to learn of it. The sender is always this instance and the
        ''' arguments carry no data.
        ''' </summary>
        Public Sub RaiseFormatUpdate()
            ' A VB RaiseEvent with no subscribers does nothing and throws nothing. Handlers run
            ' one after another on the calling thread before this method returns, so a handler
            ' that throws stops the handlers after it and the exception reaches the caller. A new
            ' EventArgs is built for each call, although it carries no data.
            RaiseEvent FormatUpdate(Me, New System.EventArgs())
        End Sub

#Region " Format "

        ''' <summary>
        ''' Read-only with an instance created alongside this object. Callers edit the headers in
        ''' place; the reference never changes for the object's lifetime.
        ''' </summary>
        Private mOptonSheetHeaders As New PopOutHeadersConfig()
        ''' <summary>
        ''' Unlike the value settings below, this entry has no DefaultValue or ThemeDefaultValue,
        ''' because the property hands out a nested object instead of a value that can be replaced.
        ''' Any per-theme defaults for the header choices described in the help text would have to
        ''' be declared on PopOutHeadersConfig itself.
        ''' </summary>
        <PropertyConfigAttribute("Headers", "<h4>HEADERS</h4><hr>  <h5><u>Details:</u></h5>  <ul><li> Under descriptions length choose: none (hide), short, medium, or long. </li>  <li>Under Call/Put on left choose: placing a C for call or P for put on the left or right side of the description.</li><li> Under Use Call/Put Character choose use a symbol to represent the C (call) and P (put).</li></ul>  ",
        customGroup:="General")>
        Public ReadOnly Property Header As PopOutHeadersConfig
            Get
                ' Returns the same instance on every call. Edits made through one caller's
                ' reference are therefore seen by every other holder of this object.
                Return mOptonSheetHeaders
            End Get
        End Property

        ''' <summary>
        ''' The range 0.6 to 3.0 in 0.1 steps (25 values) comes only from the editor attributes; the
        ''' auto-property accepts any Double assigned from code. Values are fractions: 0.65 shows as
        ''' 65% and 1.0 as 100%. DefaultValueAttribute never assigns a value, so the initializer 1.0
        ''' and the DefaultValue 1.0 must be changed together.
        ''' </summary>
        <PropertyConfigAttribute("Zoom",
                       "<h4> ZOOM </h4><hr> <h5><u>Configure:</u></h5> <li> Press up and down arrows to adjust.</li><li> Type in the zoom rate.</li> <h5><u>Details:</u></h5>  <ul><li> The format for percentages are in decimal form.</li>  <li> example: .65 = 65%, 1 = 100% .</li>   <li> zoom minimum is .60.</li>  <li> zoom maximum is 3.00.</li></ul>",
                       customGroup:="General", DisplayDecimals:=2, maxValue:=3, minValue:=0.6, valueIncrement:=0.1,
                       customEditor:="CommitOnlyNumSpin"), DefaultValue(1.0), ThemeDefaultValue("", 1.0), ThemeDefaultValue("Dark", 1.0)> _
        Public Property OptionSheetZoom() As Double = 1.0

        ''' <summary>
        ''' The field starts at PullDown, while the DefaultValue below is the string "0", which the
        ''' enum type converter parses to the member whose value is 0. The two agree only while
        ''' PullDown is that member. Unlike most settings here, it has no per-theme default.
        ''' </summary>
        Private meMonthSelection As modOptions.MonthSelectionType = modOptions.MonthSelectionType.PullDown
        ''' <summary>
        ''' Filed under the Toolbars group with the two toolbar objects below. The DefaultValue is
        ''' given as a type plus a string, so the enum's own converter must be able to parse "0". If
        ''' that parse fails, the configuration layer has no default to compare against.
        ''' </summary>
        <PropertyConfigAttribute("Month Selection Type",
                      "<h4> MONTH SELECTION TYPE </h4><hr> <h5><u>Details:</u></h5> Choose between a pull down or a tab strip method to change the viewable month on the option sheet.",
                      customGroup:="Toolbars"),
        DefaultValue(GetType(modOptions.MonthSelectionType), "0")>
        Public Property MonthSelection() As modOptions.MonthSelectionType
            Get
                ' Returns the backing field directly. The field keeps whatever was last assigned,
                ' and its starting value is PullDown.
                Return meMonthSelection
            End Get
            Set(ByVal value As modOptions.MonthSelectionType)
                ' Stores the value without checking it. A VB enum variable accepts any value of
                ' its underlying integer type, so a number cast to MonthSelectionType that matches
                ' no named member is stored unchanged. Like every setter here, it does not raise
                ' FormatUpdate.
                meMonthSelection = value
            End Set
        End Property

        ''' <summary>
        ''' Same ownership as Header: one instance per SheetFormatsConfig, changed in place and
        ''' never replaced.
        ''' </summary>
        Private mFuturesToolStrip As New FuturesToolstripConfig
        ''' <summary>
        ''' A reference-type setting with no default attributes. Its label "Future Toolbar" differs
        ''' from the property name FuturesToolStrip, and FilterProperty works only with property
        ''' names, so changing the label does not affect filtering.
        ''' </summary>
        <PropertyConfig("Future Toolbar",
                        "<h4> FUTURES TOOLBAR </h4><hr>  Choose how to configure the the futures toolbar.",
                        customGroup:="Toolbars")>
        Public ReadOnly Property FuturesToolStrip As FuturesToolstripConfig
            Get
                ' Returns the one FuturesToolstripConfig created with this object; the reference
                ' does not change.
                Return mFuturesToolStrip
            End Get
        End Property

        ''' <summary>
        ''' Read-only like FuturesToolStrip, so the reference is fixed and only its contents change.
        ''' </summary>
        Private mOptionSheetControlsToolStrip As New ToolstripConfig
        ''' <summary>
        ''' Sits in the Toolbars group next to FuturesToolStrip but has the more general
        ''' ToolstripConfig type. It likewise carries no default attributes, so its starting state
        ''' comes only from ToolstripConfig's constructor.
        ''' </summary>
        <PropertyConfig("Options Toolbar",
                       "<h4> OPTIONS TOOLBAR </h4><hr>   Choose how to configure the options toolbar.",
                       customGroup:="Toolbars")>
        Public ReadOnly Property OptionSheetControlsToolStrip As ToolstripConfig
            Get
                ' Always returns the field set at construction, so callers can cache the reference
                ' for as long as they hold this object.
                Return mOptionSheetControlsToolStrip
            End Get
        End Property

        Private mSheetWindowsManagementToolStrip As New WindowsManagementConfig

        ''' <summary>
        ''' Carries only DefaultValue(False), with no per-theme entries. The field initializer
        ''' supplies the actual starting value.
        ''' </summary>
        Private mblnDisableTheoPrecision As Boolean = False
        ''' <summary>
        ''' The only Boolean here without ThemeDefaultValue entries, and the only property in its
        ''' group. FilterProperty never names it, so it is shown in both individual-month modes.
        ''' </summary>
        <PropertyConfig("Theoretical Value",
                        "<h4DISABLE THE PRECISION ON THE THEORETICAL VALUE</h4><hr>Disable the precision for the theoretical value on the option sheet. ",
                        customGroup:="Disable Percision")> _
        <DefaultValue(False)> _
        Public Property DisableTheoPrecision() As Boolean
            Get
                ' Plain read of the field, which starts False.
                Return mblnDisableTheoPrecision
            End Get
            Set(ByVal value As Boolean)
                ' Accepts either value with no side effects. Listeners hear of the change only
                ' when RaiseFormatUpdate is called.
                mblnDisableTheoPrecision = value
            End Set
        End Property


#End Region

#Region " Inventory Format "

        ''' <summary>
        ''' Whole numbers from 1 to 10, with the range enforced only by the editor. The initializer
        ''' 2 must track DefaultValue(2) by hand, because the attribute does not set the property.
        ''' </summary>
        <PropertyConfigAttribute("Margins", "<h4>Margins</h4><hr><p>The space between cell text and the border.</p>",
            customGroup:="General",
            customEditor:="CommitOnlyNumSpin",
            minValue:=1, maxValue:=10,
            valueIncrement:=1, displayDecimals:=0), DefaultValue(2), ThemeDefaultValue("", 2), ThemeDefaultValue("Dark", 2)>
        Public Property AllMargins As Integer = 2


        ''' <summary>
        ''' The initializer only guarantees a non-Nothing style object, whose starting values come
        ''' from its own constructor. The attribute strings are defaults for the configuration
        ''' layer; DefaultValueAttribute does not apply them to the property. The empty-string theme
        ''' key is the default (light) theme and "Dark" is the dark one.
        ''' </summary>
        <PropertyConfigAttribute("Call & Put",
                       "<h4>FORMAT CALL AND PUT NET INVENTORY </h4><hr> Formatting options for the call and put inventory.",
                       customGroup:="Inventory"), _
       DefaultValue(GetType(StyleBgFcFszFstyAlgn), "BackColor=GhostWhite, FontColor=Black, FontSize=6, FontStyle=Regular, AlignmentStyle=CenterMiddle"), _
       ThemeDefaultValue("", GetType(StyleBgFcFszFstyAlgn), "BackColor=GhostWhite, FontColor=Black, FontSize=6, FontStyle=Regular, AlignmentStyle=CenterMiddle"), _
       ThemeDefaultValue("Dark", GetType(StyleBgFcFszFstyAlgn), "BackColor=#202020, FontColor=#808080, FontSize=6, FontStyle=Regular, AlignmentStyle=CenterMiddle")> _
        Public Property InventoryCPFormat() As StyleBgFcFszFstyAlgn = New StyleBgFcFszFstyAlgn

        ''' <summary>
        ''' The light-theme defaults set no FontColor, while the Dark entry sets #808080.
        ''' </summary>
        <PropertyConfigAttribute("Strike Net",
                       "<h4>FORMAT STRIKE NET INVENTORY </h4><hr> Formatting options for the strike net inventory.",
                       customGroup:="Inventory"),
       DefaultValue(GetType(StyleBgFcFszFstyAlgn), "BackColor=GhostWhite, FontSize=6, FontStyle=Bold, AlignmentStyle=CenterMiddle"), _
       ThemeDefaultValue("", GetType(StyleBgFcFszFstyAlgn), "BackColor=GhostWhite, FontSize=6, FontStyle=Bold, AlignmentStyle=CenterMiddle"), _
       ThemeDefaultValue("Dark", GetType(StyleBgFcFszFstyAlgn), "BackColor=#202020,FontColor=#808080, FontSize=6, FontStyle=Bold, AlignmentStyle=CenterMiddle")> _
        Public Property InventoryNetFormat() As StyleBgFcFszFstyAlgn = New StyleBgFcFszFstyAlgn

#End Region

#Region " At the Money Formats "

        ''' <summary>
        ''' The default strings set only BackColor and FontColor. In the Dark theme the back colour
        ''' is #9c9c9c with #d8d8d8 text.
        ''' </summary>
        <PropertyConfigAttribute("At The Money",
                       "<h4>FORMAT AT THE MONEY</h4><hr> Formatting options for at the money.",
                       customGroup:="At The Money"), _
        DefaultValue(GetType(StyleBgFc), "BackColor=White, FontColor=Black"), _
        ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=White, FontColor=Black"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#9c9c9c, FontColor=#d8d8d8")> _
        Public Property ATMFormat() As StyleBgFc = New StyleBgFc

        ''' <summary>
        ''' Dark-theme defaults use #686868 behind #d8d8d8, darker than the plain at-the-money back
        ''' colour of #9c9c9c.
        ''' </summary>
        <PropertyConfigAttribute("Greek At The Money",
                       "<h4>FORMAT GREEK AT THE MONEY</h4><hr> Formatting options for at the money.",
                       customGroup:="At The Money"), _
        DefaultValue(GetType(StyleBgFc), "BackColor=LightGray, FontColor=Black"), _
        ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightGray, FontColor=Black"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#686868, FontColor=#d8d8d8")> _
        Public Property GreekATMFormat() As StyleBgFc = New StyleBgFc

#End Region

#Region " Individual Month Formats "

        ''' <summary>
        ''' Chooses which theoretical-value settings FilterProperty offers. Off, the default in both
        ''' themes, keeps the combined price, straddle and delta styles. On swaps them for the
        ''' font-only styles plus one colour set per month.
        ''' </summary>
        <PropertyConfigAttribute("Format Individual Months",
                        "<h4>FORMAT INDIVIDUAL MONTHS </h4><hr> <h5><u>Details:</u></h5>  <ul><li> CHECKED BOX:   this allows each month to be formatted individually.</li> <h6></h6>  <li> UNCHECKED BOX:   this allows all months to be formatted the same. </li></ul> ",
                        customGroup:="Theoreticals"), _
        DefaultValue(False), _
        ThemeDefaultValue("", False), _
        ThemeDefaultValue("Dark", False)> _
        Public Property AllowFormatIndividualMonths As Boolean = False

        ''' <summary>
        ''' Offered only while AllowFormatIndividualMonths is False. Its defaults are the same in
        ''' both themes.
        ''' </summary>
        <PropertyConfigAttribute("Price",
                       "<h4>FORMAT THEORETICAL PRICE </h4><hr> Formatting options for theoretical price.    ",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=8, FontStyle=Bold"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=8, FontStyle=Bold"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=8, FontStyle=Bold")> _
        Public Property TheoPriceFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Offered only while AllowFormatIndividualMonths is False; in per-month mode
        ''' TheoStraddlePriceFormatIndividualMonths takes its place. Its defaults differ from
        ''' TheoPriceFormat only in font size, 7 against 8, and are the same in both themes, so
        ''' switching theme keeps OliveDrab with White text.
        ''' </summary>
        <PropertyConfigAttribute("Straddle",
                       "<h4>FORMAT THEORETICAL STRADDLE PRICE </h4><hr> Formatting options for theoretical straddle price.    ",
                       customGroup:="Theoreticals"), _
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=7, FontStyle=Bold"), _
            ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=7, FontStyle=Bold"), _
            ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=OliveDrab, FontColor=White, FontSize=7, FontStyle=Bold")> _
        Public Property TheoStraddlePriceFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' The only combined theoretical style that also carries alignment
        ''' (AlignmentStyle=RightMiddle). FilterProperty hides it in per-month mode, where
        ''' DeltaFormatIndividualMonths keeps the font and alignment and each month's MonthConfig
        ''' supplies the colours. Its DarkSlateGray text on OliveDrab is the same in both themes.
        ''' </summary>
        <PropertyConfigAttribute("Delta",
                       "<h4>FORMAT THEORETICAL DELTA </h4><hr> Formatting options for theoretical delta.   <h5><u>Details:</u></h5><ul></ul> ",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(StyleBgFcFszFstyAlgn), "BackColor=OliveDrab, FontColor=DarkSlateGray, FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFstyAlgn), "BackColor=OliveDrab, FontColor=DarkSlateGray, FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFstyAlgn), "BackColor=OliveDrab, FontColor=DarkSlateGray, FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle")> _
        Public Property DeltaFormat() As StyleBgFcFszFstyAlgn = New StyleBgFcFszFstyAlgn


        ''' <summary>
        ''' Offered only in per-month mode, next to FormatJan through FormatDec. Its defaults (size
        ''' 8, Bold) equal the font part of TheoPriceFormat.
        ''' </summary>
        <PropertyConfigAttribute("Price: Fonts",
                       "<h4>FORMAT THEORETICAL PRICE FONTS</h4><hr> General font formatting options. <h5><u>Details:</u></h5><ul></ul>  <h5><u>Details:</u></h5> <ul><li> font size </li><li> font style </li></ul>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(StyleFszFsty), "FontSize=8, FontStyle=Bold"), _
        ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=8, FontStyle=Bold"), _
        ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=8, FontStyle=Bold")> _
        Public Property TheoPriceFormatIndividualMonths() As StyleFszFsty = New StyleFszFsty

        ''' <summary>
        ''' Per-month counterpart of TheoStraddlePriceFormat; the default size 7 and Bold match that
        ''' style's font.
        ''' </summary>
        <PropertyConfigAttribute("Straddle: Fonts",
                       "<h4>FORMAT THEORETICAL STRADDLE PRICE FONTS </h4><hr> General font formatting options. <h5><u>Details:</u></h5><ul></ul>  <h5><u>Details:</u></h5> <ul><li> font size </li><li> font style </li></ul>",
                       customGroup:="Theoreticals"), _
       DefaultValue(GetType(StyleFszFsty), "FontSize=7, FontStyle=Bold"), _
       ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=7, FontStyle=Bold"), _
       ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=7, FontStyle=Bold")> _
        Public Property TheoStraddlePriceFormatIndividualMonths() As StyleFszFsty = New StyleFszFsty

        ''' <summary>
        ''' Per-month counterpart of DeltaFormat; size 8, Regular and RightMiddle match that style's
        ''' defaults.
        ''' </summary>
        <PropertyConfigAttribute("Delta: Fonts",
                       "<h4>FORMAT THEORETICAL DELTA FONTS</h4><hr> General Delta formatting options. <h5><u>Details:</u></h5><ul></ul>  <h5><u>Details:</u></h5> <ul><li> font size </li><li> font style </li><li> alignment </li><li> decimal places </li></ul>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(StyleFszFstyAlgn), "FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle"), _
        ThemeDefaultValue("", GetType(StyleFszFstyAlgn), "FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle"), _
        ThemeDefaultValue("Dark", GetType(StyleFszFstyAlgn), "FontSize=8, FontStyle=Regular, AlignmentStyle=RightMiddle")> _
        Public Property DeltaFormatIndividualMonths() As StyleFszFstyAlgn = New StyleFszFstyAlgn


        ''' <summary>
        ''' Each month gives price and delta the same back colour; only the font colours differ.
        ''' January, for example, is Black text on IndianRed for price and DimGray on IndianRed for
        ''' delta. All twelve months have identical light and dark defaults and are offered only in
        ''' per-month mode.
        ''' </summary>
        <PropertyConfigAttribute("Jan Colors",
                       "<h4>FORMAT COLORS FOR JANUARY </h4><hr> Color formatting options for January. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=IndianRed, FontColorPrice=Black, BackColorDelta=IndianRed, FontColorDelta=DimGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=IndianRed, FontColorPrice=Black, BackColorDelta=IndianRed, FontColorDelta=DimGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=IndianRed, FontColorPrice=Black, BackColorDelta=IndianRed, FontColorDelta=DimGray")> _
        Public Property FormatJan As MonthConfig = New MonthConfig

        ''' <summary>
        ''' February keeps the January pattern: one back colour, LightSalmon, for price and delta,
        ''' Black price text and DimGray delta text, the same in both themes. The property name
        ''' FormatFeb is listed literally in FilterProperty, so renaming it means changing that list
        ''' too.
        ''' </summary>
        <PropertyConfigAttribute("Feb Colors",
                       "<h4>FORMAT COLORS FOR FEBRUARY </h4><hr>Color formatting options for February. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=LightSalmon, FontColorPrice=Black, BackColorDelta=LightSalmon, FontColorDelta=DimGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=LightSalmon, FontColorPrice=Black, BackColorDelta=LightSalmon, FontColorDelta=DimGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=LightSalmon, FontColorPrice=Black, BackColorDelta=LightSalmon, FontColorDelta=DimGray")> _
        Public Property FormatFeb As MonthConfig = New MonthConfig

        ''' <summary>
        ''' March uses Coral behind both price and delta, with Black price text and DimGray delta
        ''' text, the same in light and Dark.
        ''' </summary>
        <PropertyConfigAttribute("Mar Colors",
                       "<h4>FORMAT COLORS FOR MARCH </h4><hr> Color formatting options for March. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=Coral, FontColorPrice=Black, BackColorDelta=Coral, FontColorDelta=DimGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=Coral, FontColorPrice=Black, BackColorDelta=Coral, FontColorDelta=DimGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=Coral, FontColorPrice=Black, BackColorDelta=Coral, FontColorDelta=DimGray")> _
        Public Property FormatMar As MonthConfig = New MonthConfig

        ''' <summary>
        ''' April uses GreenYellow for both back colours. Like every month, it is hidden by
        ''' FilterProperty while AllowFormatIndividualMonths is False.
        ''' </summary>
        <PropertyConfigAttribute("Apr Colors",
                       "<h4>FORMAT COLORS FOR APRIL </h4><hr> Color formatting options for April. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=GreenYellow, FontColorPrice=Black, BackColorDelta=GreenYellow, FontColorDelta=DimGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=GreenYellow, FontColorPrice=Black, BackColorDelta=GreenYellow, FontColorDelta=DimGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=GreenYellow, FontColorPrice=Black, BackColorDelta=GreenYellow, FontColorDelta=DimGray")> _
        Public Property FormatApr As MonthConfig = New MonthConfig

        ''' <summary>
        ''' May is the first month with a darker back colour and inverts the text: White price text
        ''' and DarkGray delta text on Green. Sep, Oct, Nov and Dec also use White price text.
        ''' </summary>
        <PropertyConfigAttribute("May Colors",
                       "<h4>FORMAT COLORS FOR MAY </h4><hr> Color formatting options for May. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=Green, FontColorPrice=White, BackColorDelta=Green, FontColorDelta=DarkGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=Green, FontColorPrice=White, BackColorDelta=Green, FontColorDelta=DarkGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=Green, FontColorPrice=White, BackColorDelta=Green, FontColorDelta=DarkGray")> _
        Public Property FormatMay As MonthConfig = New MonthConfig

        ''' <summary>
        ''' June uses LightSteelBlue with Black price and DimGray delta text. Its attribute lines
        ''' are indented differently from the other months, which has no effect on the values.
        ''' </summary>
        <PropertyConfigAttribute("Jun Colors",
                               "<h4>FORMAT COLORS FOR JUNE </h4><hr> Color formatting options for June. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                               customGroup:="Theoreticals"), _
                DefaultValue(GetType(MonthConfig), "BackColorPrice=LightSteelBlue, FontColorPrice=Black, BackColorDelta=LightSteelBlue, FontColorDelta=DimGray"), _
                ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=LightSteelBlue, FontColorPrice=Black, BackColorDelta=LightSteelBlue, FontColorDelta=DimGray"), _
                ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=LightSteelBlue, FontColorPrice=Black, BackColorDelta=LightSteelBlue, FontColorDelta=DimGray")> _
        Public Property FormatJun As MonthConfig = New MonthConfig

        ''' <summary>
        ''' July uses Khaki behind both price and delta, with Black and DimGray text. Khaki is also
        ''' the light-theme back colour of the settlement-difference styles further down.
        ''' </summary>
        <PropertyConfigAttribute("Jul Colors",
                       "<h4>FORMAT COLORS FOR JULY </h4><hr> Color formatting options for July. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
        DefaultValue(GetType(MonthConfig), "BackColorPrice=Khaki, FontColorPrice=Black, BackColorDelta=Khaki, FontColorDelta=DimGray"), _
        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=Khaki, FontColorPrice=Black, BackColorDelta=Khaki, FontColorDelta=DimGray"), _
        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=Khaki, FontColorPrice=Black, BackColorDelta=Khaki, FontColorDelta=DimGray")> _
        Public Property FormatJul As MonthConfig = New MonthConfig

        ''' <summary>
        ''' August uses SandyBrown for both cells, with the usual Black price and DimGray delta text
        ''' in both themes.
        ''' </summary>
        <PropertyConfigAttribute("Aug Colors",
                      "<h4>FORMAT COLORS FOR AUGUST </h4><hr> Color formatting options for August. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                      customGroup:="Theoreticals"), _
               DefaultValue(GetType(MonthConfig), "BackColorPrice=SandyBrown, FontColorPrice=Black, BackColorDelta=SandyBrown, FontColorDelta=DimGray"), _
               ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=SandyBrown, FontColorPrice=Black, BackColorDelta=SandyBrown, FontColorDelta=DimGray"), _
               ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=SandyBrown, FontColorPrice=Black, BackColorDelta=SandyBrown, FontColorDelta=DimGray")> _
        Public Property FormatAug As MonthConfig = New MonthConfig

        ''' <summary>
        ''' September uses Sienna with White price text and DarkGray delta text, the same pairing as
        ''' May.
        ''' </summary>
        <PropertyConfigAttribute("Sep Colors",
                                     "<h4>FORMAT COLORS FOR SEPTEMBER </h4><hr> Color formatting options for September. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                                     customGroup:="Theoreticals"), _
                              DefaultValue(GetType(MonthConfig), "BackColorPrice=Sienna, FontColorPrice=White, BackColorDelta=Sienna, FontColorDelta=DarkGray"), _
                              ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=Sienna, FontColorPrice=White, BackColorDelta=Sienna, FontColorDelta=DarkGray"), _
                              ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=Sienna, FontColorPrice=White, BackColorDelta=Sienna, FontColorDelta=DarkGray")> _
        Public Property FormatSep As MonthConfig = New MonthConfig

        ''' <summary>
        ''' October uses Olive with White price text. Unlike the other months its delta text is
        ''' Black, which gives a darker delta text than the price text on the same back colour.
        ''' </summary>
        <PropertyConfigAttribute("Oct Colors",
                      "<h4>FORMAT COLORS FOR OCTOBER </h4><hr> Color formatting options for October. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                      customGroup:="Theoreticals"), _
                      DefaultValue(GetType(MonthConfig), "BackColorPrice=Olive, FontColorPrice=White, BackColorDelta=Olive, FontColorDelta=Black"), _
                      ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=Olive, FontColorPrice=White, BackColorDelta=Olive, FontColorDelta=Black"), _
                      ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=Olive, FontColorPrice=White, BackColorDelta=Olive, FontColorDelta=Black")> _
        Public Property FormatOct As MonthConfig = New MonthConfig

        ''' <summary>
        ''' November uses MediumPurple with White price text and Black delta text, the same text
        ''' pairing as October.
        ''' </summary>
        <PropertyConfigAttribute("Nov Colors",
                        "<h4>FORMAT COLORS FOR NOVEMBER </h4><hr> Color formatting options for November. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                        customGroup:="Theoreticals"), _
                        DefaultValue(GetType(MonthConfig), "BackColorPrice=MediumPurple, FontColorPrice=White, BackColorDelta=MediumPurple, FontColorDelta=Black"), _
                        ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=MediumPurple, FontColorPrice=White, BackColorDelta=MediumPurple, FontColorDelta=Black"), _
                        ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=MediumPurple, FontColorPrice=White, BackColorDelta=MediumPurple, FontColorDelta=Black")> _
        Public Property FormatNov As MonthConfig = New MonthConfig

        ''' <summary>
        ''' December uses CornflowerBlue with White price text and returns to DimGray delta text. It
        ''' is the last name in FilterProperty's per-month list.
        ''' </summary>
        <PropertyConfigAttribute("Dec Colors",
                       "<h4>FORMAT COLORS FOR DECEMBER </h4><hr> Color formatting options for December. <h5><u>Details:</u></h5> <ul><li> Price:  background color </li><li> Price:  font color </li><li> Delta:  background color </li><li> Delta:  font color </li>",
                       customGroup:="Theoreticals"), _
         DefaultValue(GetType(MonthConfig), "BackColorPrice=CornflowerBlue, FontColorPrice=White, BackColorDelta=CornflowerBlue, FontColorDelta=DimGray"), _
         ThemeDefaultValue("", GetType(MonthConfig), "BackColorPrice=CornflowerBlue, FontColorPrice=White, BackColorDelta=CornflowerBlue, FontColorDelta=DimGray"), _
         ThemeDefaultValue("Dark", GetType(MonthConfig), "BackColorPrice=CornflowerBlue, FontColorPrice=White, BackColorDelta=CornflowerBlue, FontColorDelta=DimGray")> _
        Public Property FormatDec As MonthConfig = New MonthConfig

#End Region

#Region " Electronic Format "

        ''' <summary>
        ''' The default font colour equals the back colour in both themes: GhostWhite on GhostWhite,
        ''' and #202020 on #202020 in Dark. The text therefore does not stand out from its cell
        ''' until either colour is changed.
        ''' </summary>
        <PropertyConfigAttribute("Working Orders",
                         "<h4>FORMAT WORKING ORDERS</h4><hr> Formatting options for working orders. <h5><u>Details:</u></h5><ul></ul>",
                         customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#202020, FontSize=6, FontStyle=Regular")> _
        Public Property EOWorkingOrdersFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Dark-theme defaults give this column #434343, a lighter back colour than the #202020
        ''' used by the neighbouring electronic columns.
        ''' </summary>
        <PropertyConfigAttribute("Price",
                         "<h4>FORMAT BID AND OFFER PRICE</h4><hr> Formatting options for bid and offer price. <h5><u>Details:</u></h5><ul></ul>",
                         customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Gainsboro, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Gainsboro, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#434343, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property EOPriceFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Shares the label "Volatility" with VolatilityFormat in the Analytics group; the two are
        ''' told apart only by customGroup and property name. Its defaults match SizeFormat exactly
        ''' in both themes.
        ''' </summary>
        <PropertyConfigAttribute("Volatility",
                         "<h4>FORMAT BID AND OFFER VOLATILITY</h4><hr> Formatting options for bid and offer volatility. <h5><u>Details:</u></h5><ul></ul>",
                         customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property EOVolatilityFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty


        ''' <summary>
        ''' Identical defaults to EOVolatilityFormat: GhostWhite with Black 8-point Regular in
        ''' light, #202020 with #808080 in Dark. Changing one does not change the other, since each
        ''' property holds its own style object.
        ''' </summary>
        <PropertyConfigAttribute("Size",
                         "<h4>FORMAT BID AND OFFER SIZE</h4><hr> Formatting options for bid and offer size . <h5><u>Details:</u></h5><ul></ul>",
                         customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property SizeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Light-theme text is DimGray rather than the Black used by the neighbouring bid and offer
        ''' styles. The help text describes positive and negative edge, while whether negative edge
        ''' is shown at all is the separate ShowNegativeEdge flag below.
        ''' </summary>
        <PropertyConfigAttribute("Edge",
                         "<h4>FORMAT EDGE</h4><hr> Formatting options for edge.   <h5><u>Details:</u></h5>  <ul> <li><u>Definition</u> of Negative Edge = is when the bid difference or offer difference is less than the configured Edge Level (relative to the theoretical price).</li> <li><u>Definition</u> of Positive Edge = is when the bid difference or offer difference is greater than the Edge Level (relative to the theoretical price).</li> <li><u>Definition</u> of Edge for Bid = is the difference between the configured Edge Level (relative to the theoretical price) and bid price.</li><li> <u>Definition</u> of Edge for Offer =  is the difference between the configured Edge Level (relative to the theoretical price) and offer price.</li> <li>To set the edge levels  = Press the Series button , in the Volatlity tab, in the Heap Map Edge Level group.  </li> </ul>",
                         customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DimGray, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DimGray, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property EdgeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Off in both themes by default.
        ''' </summary>
        <PropertyConfigAttribute("Show Negative Edge",
                         "<h4>SHOW NEGATIVE EDGE</h4><hr> Show the negative edge on the sheet.  <h5><u>Details:</u></h5> <ul><li> CHECKED BOX = shows both negative and positive edge.</li> <li> UNCHECKED BOX = shows only positive edge. </li> <li><u>Definition</u> of Negative Edge = is when the bid difference or offer difference is less than the configured Edge Level (relative to the theoretical price).</li> <li><u>Definition</u> of Positive Edge = is when the bid difference or offer difference is greater than the Edge Level (relative to the theoretical price).</li> <li><u>Definition</u> of Edge for Bid = is the difference between the configured Edge Level (relative to the theoretical price) and bid price.</li><li> <u>Definition</u> of Edge for Offer =  is the difference between the configured Edge Level (relative to the theoretical price) and offer price.</li> ",
                         customGroup:="Electronic Options"), _
        DefaultValue(False), _
        ThemeDefaultValue("", False), _
        ThemeDefaultValue("Dark", False)> _
        Public Property ShowNegativeEdge As Boolean = False

        ''' <summary>
        ''' The light default BurlyWood sets last trade apart from the GhostWhite of its neighbours.
        ''' In Dark it falls back to the shared #202020 with #808080 text, so that contrast does not
        ''' carry over to the dark theme.
        ''' </summary>
        <PropertyConfigAttribute("Last Trade",
                              "<h4>FORMAT LAST TRADE</h4><hr> Formatting options for last trade. ",
                              customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=BurlyWood, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=BurlyWood, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property LastTradeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' As with working orders, text and back colour default to the same value in both themes.
        ''' </summary>
        <PropertyConfigAttribute("Price Over or Under Theo",
                              "<h4>FORMAT LAST TRADE OVER OR UNDER THEORETICAL PRICE</h4><hr> Formatting options for last trade price and placed over or under the theoretical price. <h5><u>Details:</u></h5> <ul> <li> if the last trade is GREATER THAN the theoretical price = places last trade OVER the theoretical</li><li> if the last trade is LESS THAN the theoretical price = places last trade UNDER the theoretical</li></ul>",
                              customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#202020, FontSize=8, FontStyle=Regular")> _
        Public Property LastTradePriceOverUnderFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Same defaults as LastTradePriceOverUnderFormat, with text matching the background in
        ''' both themes.
        ''' </summary>
        <PropertyConfigAttribute("Diff Over Under Theo",
                              "<h4>FORMAT LAST TRADE DIFFERENCE OVER OR UNDER THEORETICAL PRICE</h4><hr>Formatting options for the difference of last trade price from the theoretical price and placed over or under the theoretical price. <h5><u>Details:</u></h5> <ul> <li> if the last trade is GREATER THAN the theoretical price = the difference between the last trade price and theoretical price is placed OVER the theoretical</li><li> if the last trade is LESS THAN the theoretical price = the difference between the last trade price and theoretical price is placed UNDER the theoretical</li></ul>",
                              customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=GhostWhite, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#202020, FontSize=8, FontStyle=Regular")> _
        Public Property LastTradeDiffOverUnderFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty


        ''' <summary>
        ''' Defaults match the bid and offer size style in both themes: GhostWhite with Black
        ''' 8-point Regular text, and #202020 with #808080 in Dark.
        ''' </summary>
        <PropertyConfigAttribute("Last Trade Volume",
                              "<h4>FORMAT LAST TRADE VOLUME</h4><hr>  Formatting options for last trade's volume. ",
                              customGroup:="Electronic Options"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property LastTradeVolumeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty


#End Region

#Region " Analytics "

        ''' <summary>
        ''' Opens the Analytics group. Each Greek and option-equivalence style here uses
        ''' DarkSlateBlue text on GhostWhite in light and #808080 on #202020 in Dark. This is the
        ''' second property labelled "Volatility"; customGroup keeps it apart from
        ''' EOVolatilityFormat.
        ''' </summary>
        <PropertyConfigAttribute("Volatility",
                               "<h4> VOLATILITY FORMATS </h4><hr> Formatting options for Volatility.  <ul></ul>  <h5><u>Details:</u></h5> <ul><li> <u>Definition</u> of Volatility = The measure of future's movement for 1 standard deviation. </li><li> To show on the sheet  = On the properties in the Views tab. </li></ul> Formating Options: <ul><li> back color </li>  <li> font color </li><li> font size </li><li> font style </li><li> decimal places </li></ul> ",
                               customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property VolatilityFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Defaults equal VolatilityFormat's in both themes, including the 7-point size.
        ''' </summary>
        <PropertyConfigAttribute("Vega",
                       "<h4> VEGA FORMATS </h4><hr>  Formatting options for Vega. <h5><u>Details:</u></h5> <ul><li> <u>Definition</u> of Vega = The change to the options extrinsic value. (time premium) given a 1% change to volatility </li><li> To show on the sheet  = On the properties in the Views tab. </li></ul> Formating Options: <ul><li> back color </li><li> font color </li><li> font size </li><li> font style </li></ul>",
                       customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property VegaFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' The plain DefaultValue sets FontSize=6, while both ThemeDefaultValue entries set 7. The
        ''' other values in the three strings agree.
        ''' </summary>
        <PropertyConfigAttribute("OEV",
                               " <h4>OEV FORMATS</h4><hr>   Formatting options for OEV. <h5><u>Definition:</u></h5>   <ul> <li>OEV = Vega based option equivalence.</li> <li>Equivalent number of ATM (at the money) options based on Vega.</li> <li>This expresses vega in terms of number of ATM options.</li> </ul>  <h5><u>Example:</u></h5>  If your OEV is equal to -5.8 means it is equivalent to being short 5.8 at the money options in terms of vega.  Buying 5.8 atm options would flatten the vega risk. <h5><u>Details:</u></h5> <ul><li> To show on the sheet  = On the main properties in the Views . </li></ul>  Formating Options: <ul><li> back color </li><li> font color </li><li> font size </li>  <li> font style </li> <li>decimal places</li></ul>",
                               customGroup:="Analytics"), _
                               DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=6, FontStyle=Regular"), _
                               ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
                               ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property OEVFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Same defaults as Vega and Volatility: 7-point Regular in both themes, with the
        ''' DefaultValue and theme entries agreeing.
        ''' </summary>
        <PropertyConfigAttribute("Gamma",
                       "<h4> GAMMA FORMATS </h4><hr> Formatting options for Gamma.  </u></h5>  <h5><u>Details:</u></h5> <ul><li> <u>Definition</u> of Gamma = The change to the delta given a change to the future's price. </li><li> To show on the sheet  = On the properties in the Views tab. </li></ul>  Formating Options: <ul><li> back color </li><li> font color </li><li> font size </li><li> font style </li>  <li> decimal places </li></ul>",
                       customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property GammaFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Like OEV, DefaultValue gives FontSize 6 and both theme entries give 7. The back and font
        ''' colours agree across the three strings.
        ''' </summary>
        <PropertyConfigAttribute("OEG",
                               " <h4>OEV FORMATS</h4><hr>   Formatting options for OEG. <h5><u>Definition:</u></h5>   <ul> <li>OEG = Gamma based option equivalence.</li> <li>Equivalent number of ATM (at the money) options based on Gamma.</li> <li>This expresses gamma in terms of number of ATM options.</li> </ul>  <h5><u>Details:</u></h5> <ul><li> To show on the sheet  = On the main properties in the Views . </li></ul>  Formating Options: <ul><li> back color </li><li> font color </li><li> font size </li>  <li> font style </li> <li>decimal places</li></ul>",
                               customGroup:="Analytics"), _
            DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=6, FontStyle=Regular"), _
            ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
            ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property OEGFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Its defaults match Gamma and Vega exactly, with 7-point text in every string.
        ''' </summary>
        <PropertyConfigAttribute("Theta",
                              "<h4> THETA FORMATS </h4><hr> Formatting options for Theta.  <h5><u>Details:</u></h5> <ul><li><u>Definition</u> of Theta = The change to the options extrinsic value (time premium) given a 1 day change to days to expiry.</li><li> To show on the sheet  = On the properties in the Views tab. </li></ul>  Formating Options:<ul><li> back color </li><li> font color </li><li> font size </li><li> font style </li></ul>",
                              customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property ThetaFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Follows the OEV and OEG pattern: FontSize 6 in the plain DefaultValue, 7 in both theme
        ''' entries.
        ''' </summary>
        <PropertyConfigAttribute("OET",
                           " <h4>OET FORMATS</h4><hr>   Formatting options for OET. <h5><u>Definition:</u></h5>   <ul> <li>OET = Theta based option equivalence.</li> <li>Equivalent number of ATM (at the money) options based on Theta.</li> <li>This expresses Theta in terms of number of ATM options.</li> </ul>  <h5><u>Details:</u></h5> <ul><li> To show on the sheet  = On the main properties in the Views . </li></ul>  Formating Options: <ul><li> back color </li><li> font color </li><li> font size </li>  <li> font style </li> <li>decimal places</li></ul>",
                           customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property OETFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' The plain DefaultValue uses DarkSlateGray text, while the light-theme entry uses
        ''' DarkSlateBlue like the rest of the Analytics group. The Dark entry keeps the group's
        ''' #808080 on #202020.
        ''' </summary>
        <PropertyConfigAttribute("Slope Premium",
                               "<h4> SLOPE PREMIUM FORMATS </h4><hr>  Formatting options for Slope Premium.  <h5><u>Example:</u></h5> If slope premium is 15 means: if you added 15 ticks to the theoretical price it would be on a flat slope. <h5><u>Details:</u></h5><ul><li> <u>Definition</u> of Slope Premium = The number of ticks that the price of the option would need to change by in order to get to a flat slope. </li> </ul>Slope premium formatting options. <ul><li> back color </li><li> font color </li><li> font size </li>  <li> font style </li></ul>",
                               customGroup:="Analytics"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateGray, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property SlopePremiumFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

#End Region

#Region " Settlement "

        ''' <summary>
        ''' Opens the settlement group. DarkSalmon with Black 8-point text in light is the only
        ''' salmon back colour in that group; in Dark it shares #202020 with #808080 like most Dark
        ''' entries here.
        ''' </summary>
        <PropertyConfigAttribute("Theo at Fut Settle",
                               "<h4>FORMAT THEORETICAL PRICE AT FUTURE'S SETTLEMENT</h4><hr> Formatting options for theoretical at future's settlement.  ",
                               customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=DarkSalmon, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=DarkSalmon, FontColor=Black, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property TheoAtSettleFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Uses the Analytics-style defaults, DarkSlateBlue 7-point on GhostWhite, with the usual
        ''' #808080 on #202020 in Dark.
        ''' </summary>
        <PropertyConfigAttribute("Theo Vol at Fut Settle",
                              "<h4>FORMAT THEORETICAL VOLATILITY AT FUTURE'S SETTLEMENT</h4><hr> Formatting options for theoretical volatility at future's settlement.  <h5><u>Details:</u></h5> <ul><li>Theoretical volatility at future's settle = (Vol at Fut Settle) Your volatility for the option given the futures settlement. </li></ul>",
                              customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property TheoVolAtSettleFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Defaults are identical to TheoVolAtSettleFormat in both themes. The two volatilities it
        ''' is compared against share one look until the user changes either.
        ''' </summary>
        <PropertyConfigAttribute("Settle's Vol",
                              "<h4>FORMAT SETTLEMENT'S VOLATILITY</h4><hr> Formatting options for Settlement's Volatility.  <h5><u>Details:</u></h5> <ul><li> Settlement's volatility = (Settle's Vol) The implied volatility given the option's settlement. </li></ul>",
                              customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkSlateBlue, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property SettleVolFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Differs from the two volatility styles above only in its Black light-theme text; the
        ''' size stays 7 and the Dark entry is the shared #808080 on #202020.
        ''' </summary>
        <PropertyConfigAttribute("Settle's Vol-Theo Vol At Fut Settle",
                              "<h4>FORMAT SETTLEMENT VOLATILITY LESS THEORETICAL VOLATILITY AT FUTURE'S SETTLEMENT DIFFERENCE</h4><hr> Formatting options for settlement volatility difference from volatility at future's settlement.  <h5><u>Details:</u></h5> <ul><li> Settlement's volatility = (Settle's Vol) The implied volatility given the option's settlement.  </li><li> Volatility at settle = (Vol at Fut Settle) Your volatility for the option given the futures settlement.</li></ul>",
                              customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property SettleVolLessVolAtSettleFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Khaki with Red 8-point text in light. Despite the "Over" and "Under" labels, this and
        ''' the next property start with identical defaults, so over and under look the same until
        ''' one is changed.
        ''' </summary>
        <PropertyConfigAttribute("Settle - Theo At Fut Settle Over ",
                               "<h4>FORMAT SETTLEMENT MINUS THEORETICAL AT FUTURE'S SETTLE OVER</h4><hr> Formatting options for settlement over theoretical price at future's settlement.  ",
                               customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property SettleLessTheoAtSettleOverFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Same defaults as SettleLessTheoAtSettleOverFormat in both themes: Red on Khaki in light,
        ''' #808080 on #202020 in Dark.
        ''' </summary>
        <PropertyConfigAttribute("Settle - Theo At Fut Settle Under ",
                               "<h4>FORMAT SETTLEMENT MINUS THEORETICAL AT FUTURE'S SETTLE UNDER</h4><hr> Formatting options for settlement under theoretical price at future's settlement.  ",
                               customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property SettleLessTheoAtSettleUnderFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Over-theo uses Blue text on Khaki while under-theo below uses Red, so the two directions
        ''' differ by text colour in the light theme. In Dark both fall to #808080 on #202020 and
        ''' look the same.
        ''' </summary>
        <PropertyConfigAttribute("Settle - Theo Over Theo",
                              "<h4>FORMAT SETTLEMENT OVER THEORETICAL PRICE</h4><hr> Formatting options for settlement less theoretical price and is greater than the theoretical price . <h5><u>Details:</u></h5><ul></ul>",
                              customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Blue, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Blue, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property SettleLessTheoOverTheo() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Red text on Khaki in light; the Dark entry matches SettleLessTheoOverTheo, so the
        ''' direction is not shown by colour in the Dark theme by default.
        ''' </summary>
        <PropertyConfigAttribute("Settle - Theo Under Theo",
                              "<h4>FORMAT SETTLEMENT UNDER THEORETICAL PRICE</h4><hr>  Formatting options for settlement less theoretical price and is less then the theoretical price . <h5><u>Details:</u></h5><ul></ul>",
                              customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Khaki, FontColor=Red, FontSize=8, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=8, FontStyle=Regular")> _
        Public Property SettleLessTheoUnderTheo() As StyleBgFcFszFsty = New StyleBgFcFszFsty


        ''' <summary>
        ''' The plain DefaultValue sets FontSize 6 while both theme entries set 7, the same split as
        ''' in the OEV, OEG and OET styles.
        ''' </summary>
        <PropertyConfigAttribute("Settlement",
                               "<h4>FORMAT SETTLEMENT</h4><hr> Formatting options for settlement.  ",
                               customGroup:="Settlement Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=7, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=7, FontStyle=Regular")> _
        Public Property SettlementFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

#End Region

#Region " Market Information "

        ''' <summary>
        ''' Opens the market information group. All four styles in it use 6-point Regular text in
        ''' every default string, and in Dark the shared #808080 on #202020.
        ''' </summary>
        <PropertyConfigAttribute("Net Change",
                              "<h4>FORMAT NET CHANGE</h4><hr> Formatting options for net change.  ",
                              customGroup:="Market Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=6, FontStyle=Regular")> _
        Public Property NetChangeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Same defaults as NetChangeFormat: DarkGray 6-point on GhostWhite in light.
        ''' </summary>
        <PropertyConfigAttribute("Total Trade",
                               "<h4>FORMAT TOTAL TRADED VOLUME </h4><hr> Formatting options for total traded volume for the day . ",
                               customGroup:="Market Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=6, FontStyle=Regular")> _
        Public Property TotalTradeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Identical to the two styles above in both themes, so net change, total traded volume and
        ''' open interest start out the same.
        ''' </summary>
        <PropertyConfigAttribute("Open Interest",
                              "<h4>FORMAT OPEN INTEREST</h4><hr> Formatting options for open interest.  ",
                              customGroup:="Market Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=DarkGray, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=6, FontStyle=Regular")> _
        Public Property OpenInterestFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' The only market information style with Black rather than DarkGray light-theme text; its
        ''' size and Dark colours match the rest of the group.
        ''' </summary>
        <PropertyConfigAttribute("Open Interest Net Change",
                              "<h4>FORMAT OPEN INTEREST NET CHANGE</h4><hr> Formatting options for open interest's net change .  ",
                              customGroup:="Market Information"), _
        DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=GhostWhite, FontColor=Black, FontSize=6, FontStyle=Regular"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#202020, FontColor=#808080, FontSize=6, FontStyle=Regular")> _
        Public Property OINetChangeFormat() As StyleBgFcFszFsty = New StyleBgFcFszFsty

#End Region

#Region "Miscellaneous"

        ''' <summary>
        ''' Strike, second strike and separator share these defaults: black with white 8-point
        ''' Regular text, the same in both themes.
        ''' </summary>
        <PropertyConfigAttribute("Strike ",
                            "<h4>FORMAT STRIKE</h4> <hr> Chooses formats for the strikes and Separator for the options.   <h5><u>Also Known As of Strike Price:</u></h5> <ul><li>Exercise price</li><li>Strike</li></ul>",
                            customGroup:="Miscellaneous"), _
             DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
             ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
             ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular")> _
        Public Property StrikesPriceDisplay() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Defaults equal StrikesPriceDisplay's, Black with White 8-point Regular text in both
        ''' themes. The label ends with a trailing space, as "Strike " and "Seperator " do.
        ''' </summary>
        <PropertyConfigAttribute("Second Strike ",
                          "<h4>FORMAT THE SECOND STRIKE</h4> <hr> Chooses formats for the second set of strikes for the options.   <h5><u>Also Known As of Strike Price:</u></h5> <ul><li>Exercise price</li><li>Strike</li></ul>",
                          customGroup:="Miscellaneous"), _
               DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
               ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
               ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular")> _
        Public Property StrikesPrice2Display() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' Black with Gray text, unchanged between themes.
        ''' </summary>
        <PropertyConfigAttribute("Labels",
                              "<h4>FORMAT LABELS</h4><hr> Formatting options for labels.",
                              customGroup:="Miscellaneous"), _
        DefaultValue(GetType(StyleBgFc), "BackColor=Black, FontColor=Gray"), _
        ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Black, FontColor=Gray"), _
        ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=Black, FontColor=Gray")> _
        Public Property LabelFormat() As StyleBgFc = New StyleBgFc

        ''' <summary>
        ''' Same defaults as the two strike styles. Its help text repeats the strike synonyms list;
        ''' the defaults are what the code relies on.
        ''' </summary>
        <PropertyConfigAttribute("Seperator ",
                            "<h4>FORMAT SEPERATOR</h4> <hr> Chooses formats for the separator for the options. <h5><u>Details:</u></h5> <ul><li>The seperator is a blank line than can be used to seperate parts of the sheet. </li></ul> <h5><u>Also Known As of Strike Price:</u></h5> <ul><li>Exercise price</li><li>Strike</li></ul>",
                            customGroup:="Miscellaneous"), _
             DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
             ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular"), _
             ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=Black, FontColor=White, FontSize=8, FontStyle=Regular")> _
        Public Property SeperatorDisplay() As StyleBgFcFszFsty = New StyleBgFcFszFsty

        ''' <summary>
        ''' The Color type converter reads these default strings and accepts both named colours and
        ''' #RRGGBB. The initializer Color.DarkGray matches only the light default; the Dark default
        ''' #515151 is not reflected by it.
        ''' </summary>
        <PropertyConfigAttribute(
                "Light Border Color",
                "<h4>LIGHT BORDER COLOR</h4><hr><p>The light border color.</p>",
                customGroup:="Miscellaneous"), DefaultValue(GetType(Color), "DarkGray"), ThemeDefaultValue("", GetType(Color), "DarkGray"), ThemeDefaultValue("Dark", GetType(Color), "#515151")> _
        Public Property LightBorderColor As Color = Color.DarkGray

        ''' <summary>
        ''' Black in both themes, and the initializer matches.
        ''' </summary>
        <PropertyConfigAttribute(
                "Dark Border Color",
                "<h4>DARK BORDER COLOR</h4><hr><p>The light border color.</p>",
               customGroup:="Miscellaneous"), DefaultValue(GetType(Color), "Black"), ThemeDefaultValue("", GetType(Color), "Black"), ThemeDefaultValue("Dark", GetType(Color), "Black")> _
        Public Property DarkBorderColor As Color = Color.Black


        ''' <summary>
        ''' In the Dark theme the default is #515151, the same as the light border there, so the two
        ''' borders start out identical in that theme.
        ''' </summary>
        <PropertyConfigAttribute(
          "Accent Border Color",
          "<h4>ACCENT BORDER COLOR</h4><hr><p>The accent border color.</p>", customGroup:="Miscellaneous"),
        DefaultValue(GetType(Color), "Orange"), ThemeDefaultValue("", GetType(Color), "Orange"), ThemeDefaultValue("Dark", GetType(Color), "#515151")> _
        Public Property AccentBorderColor As Color = Color.Orange


#End Region

#Region "INotifyPropertyChanged"

        ''' <summary>
        ''' A fresh GUID for every instance. ObjectId is unique per object and changes each time one
        ''' is created, so it cannot identify the same settings across runs.
        ''' </summary>
        Private msConfigID As String = Guid.NewGuid.ToString

        ''' <summary>
        ''' Returns the resource text for "click to edit" looked up by this type. It reflects no
        ''' setting value and is the same for every instance.
        ''' </summary>
        Public Overrides Function ToString() As String
            ' Any string conversion of this object, such as concatenation or interpolation, yields
            ' this prompt rather than any format value.
            Return GetResourceString(Me.GetType, "click to edit")
        End Function

        ''' <summary>
        ''' A fixed dotted path, identical for every instance.
        ''' </summary>
        Public ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                ' Every instance reports the same category, so two SheetFormatsConfig objects fall
                ' under one place in any category tree.
                Return "Options.Option Sheets.Formats"
            End Get
        End Property

        ''' <summary>
        ''' Returns True for each property this object filters out of the configuration view and
        ''' False for the rest. The result depends on AllowFormatIndividualMonths at call time, so
        ''' the filtered set flips as soon as that flag changes.
        ''' </summary>
        Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            ' VB's Or evaluates every comparison, with no short-circuit, so each call makes all
            ' fifteen comparisons. Example: with the flag False, "FormatJan" returns True here;
            ' "TheoPriceFormat" matches nothing, falls through to the ShowControlsButtons check
            ' and returns False, so it stays visible.
            If AllowFormatIndividualMonths = False Then
                ' With individual months off, the fifteen per-month settings are filtered: three
                ' font-only styles plus the twelve month colour sets. That leaves the combined
                ' TheoPriceFormat, TheoStraddlePriceFormat and DeltaFormat in view. Names are
                ' compared as literal strings, so renaming one of these properties, or adding
                ' another per-month setting, needs the same change here or it stops being
                ' filtered.
                If propertyname = "TheoPriceFormatIndividualMonths" Or _
                     propertyname = "TheoStraddlePriceFormatIndividualMonths" Or _
                     propertyname = "DeltaFormatIndividualMonths" Or _
                     propertyname = "FormatJan" Or _
                     propertyname = "FormatFeb" Or _
                     propertyname = "FormatMar" Or _
                     propertyname = "FormatApr" Or _
                     propertyname = "FormatMay" Or _
                     propertyname = "FormatJun" Or _
                     propertyname = "FormatJul" Or _
                     propertyname = "FormatAug" Or _
                     propertyname = "FormatSep" Or _
                     propertyname = "FormatOct" Or _
                     propertyname = "FormatNov" Or _
                     propertyname = "FormatDec" Then
                    ' Early return for any of the fifteen per-month names while per-month mode is
                    ' off.
                    Return True
                End If
            Else
                ' With individual months on, only the three combined styles are filtered. At any
                ' moment exactly one of the two sets is offered, never both.
                If propertyname = "TheoPriceFormat" Or _
                   propertyname = "TheoStraddlePriceFormat" Or _
                   propertyname = "DeltaFormat" Then
                    ' Early return for the three combined theoretical styles while per-month mode
                    ' is on. Example: with the flag True, "DeltaFormat" returns True here, while
                    ' "DeltaFormatIndividualMonths" falls through and ends up False.
                    Return True
                End If
            End If
            ' Filtered in both modes regardless of the month toggle. Every name not listed above
            ' returns False.
            If propertyname = "ShowControlsButtons" Then
                ' No property named ShowControlsButtons is declared in this class, so this branch
                ' matters only if a caller passes that name.
                Return True
            Else
                ' Every other name, including unknown ones and any not declared here, is reported
                ' as not filtered.
                Return False
            End If
        End Function

        ''' <summary>
        ''' Every property reports enabled. Unlike filtering, enabling does not follow
        ''' AllowFormatIndividualMonths.
        ''' </summary>
        Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Returns the same value for every name, including names that are not properties of
            ' this class.
            Return True
        End Function

        ''' <summary>
        ''' Reads the GUID string made when the field was initialised. The shown code never
        ''' reassigns it, so the value stays the same for the whole life of the object.
        ''' </summary>
        Public ReadOnly Property ObjectId() As String Implements IConfigurable.ObjectId
            Get
                ' Returns the cached string; no new GUID is generated per call.
                Return msConfigID
            End Get
        End Property

        ''' <summary>
        ''' The constant "MAIN" for every instance; only ObjectId tells instances apart.
        ''' </summary>
        Public ReadOnly Property ObjectName() As String Implements IConfigurable.ObjectName
            Get
                ' Because every instance reports the same name, code that tells SheetFormatsConfig
                ' objects apart must use ObjectId.
                Return "MAIN"
            End Get
        End Property


#End Region

#Region " Load "

        ''' <summary>
        ''' The element name searched here must stay identical to the one SaveSettings creates, or
        ''' saved formats stop loading.
        ''' </summary>
        Public Sub LoadSettings(Optional ByVal poNode As System.Xml.XmlNode = Nothing) Implements APIPlus.ISettings.LoadSettings
            ' The whole body is guarded, so even an XPath failure inside SelectSingleNode ends in
            ' the catch below rather than reaching the caller.
            Try

                ' With no node, or a tree holding no SheetFormats element, nothing is restored.
                ' Properties keep their current values and are not reset to defaults.
                If poNode IsNot Nothing Then
                    ' Holds the first SheetFormats match at or below poNode, or Nothing when there
                    ' is none.
                    Dim loChild As System.Xml.XmlNode
                    ' descendant-or-self lets poNode be the SheetFormats element itself or any
                    ' ancestor of it. Only the first match in document order is restored; later
                    ' ones are ignored.
                    loChild = poNode.SelectSingleNode("descendant-or-self::SheetFormats")
                    ' RestoreConfigSettings runs only when a match exists. With no match the
                    ' method returns quietly, and nothing is logged.
                    If loChild IsNot Nothing Then
                        ' Restores with ConfigContext.Default, the same context SaveSettings
                        ' writes with.
                        RestoreConfigSettings(Me, loChild, False, ConfigContext.Default)
                    End If
                End If
            Catch oEx As Exception
                ' Errors are logged at Error level and not rethrown, so callers get no signal of a
                ' failed load. Nothing here rolls back values already assigned before the failure.
                TraceException(TraceLevel.Error, oEx, "", "")
            End Try
        End Sub

#End Region

#Region " Save "

        ''' <summary>
        ''' Writes this object's settings under poNode. Either poNode is itself a SheetFormats
        ''' element, which is cleared and reused, or a fresh SheetFormats child is built and
        ''' appended. Any previous SheetFormats below poNode is removed first in both cases, so
        ''' after a successful save poNode holds at most one such element.
        ''' </summary>
        Public Sub SaveSettings(ByVal poNode As System.Xml.XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements APIPlus.ISettings.SaveSettings
            ' Every failure below, including a Nothing OwnerDocument or an exception from
            ' SaveConfigSettings, ends in the catch at the bottom; nothing propagates to the
            ' caller.
            Try
                ' With poNode Nothing nothing is written and nothing is logged, so the call is a
                ' silent no-op.
                If poNode IsNot Nothing Then
                    ' Collects every SheetFormats match so that all old copies can be removed
                    ' before writing.
                    Dim loChildren As System.Xml.XmlNodeList
                    ' Reused: first as the loop variable over the matches, then for the new
                    ' element created below.
                    Dim loChild As System.Xml.XmlNode

                    ' The XPath matches poNode itself and SheetFormats elements at any depth. Deeper
                    ' matches are removed from their own parent; poNode itself is saved into in place.
                    loChildren = poNode.SelectNodes("descendant-or-self::SheetFormats")

                    ' Removing every earlier SheetFormats first keeps repeated saves from stacking
                    ' copies. LoadSettings restores only the first match in document order, so an
                    ' old copy left ahead of the appended one would be the one read back.
                    For Each loChild In loChildren
                        ' Compares references, so poNode itself is skipped even when it is named
                        ' SheetFormats. When a removed element held another SheetFormats, that
                        ' inner one is removed from its detached parent, which leaves the document
                        ' unchanged.
                        If loChild IsNot poNode Then loChild.ParentNode.RemoveChild(loChild)
                    Next
                    ' XmlNode.Name includes any namespace prefix, so only an element named exactly
                    ' SheetFormats with no prefix takes this in-place path.
                    If poNode.Name = "SheetFormats" Then
                        ' XmlElement.RemoveAll clears both child nodes and attributes, so values
                        ' from an earlier save cannot mix with the ones written next.
                        poNode.RemoveAll()
                        ' Writes straight into poNode. Unlike the append path below, there is no
                        ' IsEmptyXMLElement check here, so an empty SheetFormats element can
                        ' remain.
                        SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)
                        ' Returns here so that a second SheetFormats is not created and appended
                        ' under the one just written.
                        Return
                    End If

                    ' OwnerDocument is Nothing when poNode is the XmlDocument itself. poNode must
                    ' therefore be a node inside a document; passing the document throws here and
                    ' the catch abandons the save.
                    loChild = poNode.OwnerDocument.CreateElement("SheetFormats")
                    ' The new element is filled while still detached. If this call throws, the
                    ' earlier SheetFormats elements are already removed and nothing replaces them.
                    SaveConfigSettings(Me, loChild, False, False, ConfigContext.Default, True)

                    ' An element left empty is not appended. Since the old element was removed
                    ' above, poNode then holds no SheetFormats at all, and a later LoadSettings
                    ' leaves every property at whatever value it holds.
                    If (Not IsEmptyXMLElement(loChild)) Then
                        ' AppendChild puts the new element after poNode's existing children. Since
                        ' all older SheetFormats were removed above, it is the only match
                        ' LoadSettings can find.
                        poNode.AppendChild(loChild)
                    End If
                End If
            Catch oEx As Exception
                ' As in LoadSettings, the exception is logged and swallowed, so a failed save
                ' looks the same to the caller as a successful one.
                TraceException(TraceLevel.Error, oEx, "", "")
            End Try
        End Sub

#End Region
    End Class

End Namespace
