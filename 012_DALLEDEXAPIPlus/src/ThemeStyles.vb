' Holds the program's configurable display styles. There is one auto-implemented property per
' visual element: bid, offer and trade cells, orders, controls, editors, notices, grids,
' scrollbars, the contract window, charts and options views. Each property starts with its own
' style object and is decorated with a DefaultValue, a PropertyConfig carrying a display name,
' HTML help text and a CustomGroup label, and two ThemeDefaultValue entries, one keyed by an empty
' theme name and one keyed by "Dark". No code in the class reads, derives or validates one style
' from another, so each property can be edited on its own. Through IConfigurable the class answers
' with a fixed category and name, a per-instance GUID as its object id, and the same filter and
' enable answer for every property name.
#Region "Namespaces"
Imports System.ComponentModel
Imports T4.Api
Imports T4.Core
Imports T4TypeConverters
Imports DALLEDEX.T4Grid.Configuration
#End Region

''' <summary>
''' The two strings passed here are the same text that ObjectName returns further down, so a rename
''' should change both places together.
''' </summary>
<Configurable("Styles", "Styles")>
Public Class ThemeStyles
    Implements IConfigurable
#Region "Variables"
    ''' <summary>
    ''' Set once, when the instance is constructed, from a freshly generated GUID, and only read
    ''' afterwards through ObjectId. Two ThemeStyles objects therefore never share an id, and the id
    ''' of a new instance in a later run differs from the one before, because nothing in this class
    ''' stores or restores it.
    ''' </summary>
    Private mConfigID As String = Guid.NewGuid().ToString()
#End Region

#Region "Bid Styles"
    ''' <summary>
    ''' Pattern for every style property below: DefaultValue uses the Type-and-String form of
    ''' System.ComponentModel's attribute, which turns the text into a style object through the type
    ''' converter registered for that type. The text must therefore be in the KEY=value form that
    ''' converter accepts. The auto-property initializer runs per ThemeStyles instance, so each
    ''' instance owns its own style object. ColorTranslator.FromHtml("#6060ff") yields R=96, G=96,
    ''' B=255, the value used here for both the alternate background and the plot colour.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFcPc), "BackColor=LightBlue, AlternateBackColor=#6060ff, FontColor=#202020, PlotColor =#6060ff"), PropertyConfig("Bid", "<h4>FORM</h4><hr><p>The primary Bid style used throughout the system.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFcPc), "BackColor=LightBlue, AlternateBackColor=#6060ff, FontColor=#202020, PlotColor=#6060ff")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFcPc), "BackColor=#6680a0, AlternateBackColor=#366092, FontColor=#d8d8d8, PlotColor=#366092")>
    Public Property BidDisplay As New StyleBgAltBgFcPc(Color.LightBlue, ColorTranslator.FromHtml("#6060ff"), ColorTranslator.FromHtml("#202020"), ColorTranslator.FromHtml("#6060ff"))

    ''' <summary>
    ''' Two-part style of back colour and font colour, used for price cells. The empty-named theme
    ''' gives it the same values as BidVolumeDisplay, but the two are separate objects, so editing
    ''' one leaves the other unchanged. The Dark background #366092 repeats the Dark alternate and
    ''' plot colour of BidDisplay as an independent literal.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LightBlue, FontColor=#202020"), PropertyConfig("Bid Price", "<h4>BID PRICE</h4><hr><p>The Bid style used throughout the system where prices ARE present.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightBlue, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#366092, FontColor=#d8d8d8")>
    Public Property BidPriceDisplay As New StyleBgFc(Color.LightBlue, ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' Same shape and same empty-theme colours as BidPriceDisplay. Only the Dark background
    ''' differs, #244061 here against #366092 there, which keeps volume and price cells apart in the
    ''' dark scheme.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LightBlue, FontColor=#202020"), PropertyConfig("Bid Volume", "<h4>BID VOLUME</h4><hr><p>The Bid style used throughout the system where volumes ARE present.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightBlue, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#244061, FontColor=#d8d8d8")>
    Public Property BidVolumeDisplay As New StyleBgFc(Color.LightBlue, ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' Carries the back, alternate back and font colours of BidDisplay without a plot colour. That
    ''' is why the text has three keys and the constructor three arguments in the same order.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFc), "BackColor=LightBlue, AlternateBackColor=#6060ff, FontColor=#202020"), PropertyConfig("Bid Count", "<h4>BID COUNT</h4><hr><p>The style used in the display of the bid count.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFc), "BackColor=LightBlue, AlternateBackColor=#6060ff, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFc), "BackColor=#6680a0, AlternateBackColor=#366092, FontColor=#d8d8d8")>
    Public Property BidCountDisplay As New StyleBgAltBgFc(Color.LightBlue, ColorTranslator.FromHtml("#6060ff"), ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' A plain Boolean, so this DefaultValue uses the Boolean overload and needs no converter. Both
    ''' theme entries are False, so switching theme leaves this setting as it was.
    ''' </summary>
    <DefaultValue(False), PropertyConfig("Bid / Offer Price Axis", "<h4>BID / OFFER PRICE AXIS</h4><hr><p>If set to true display contract window price column background in bid / offer styles.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", False)>
    <ThemeDefaultValue("Dark", False)>
    Public Property ContractAxisUseBidOffer As Boolean = False

    ''' <summary>
    ''' Font colour only. The empty-theme value #202020 is the same font colour used by the bid and
    ''' offer styles, and the Dark value #d8d8d8 is likewise theirs, so shared fields read like bid
    ''' or offer text.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#202020"), PropertyConfig("Bid / Offer Shared", "<h4>BID / OFFER SHARED</h4><hr><p>The style used throughout the system for Bid / Offer fields when Bid or Offer can not be determined, is not specified, or shared Bid / Offer colors are desired.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#d8d8d8")>
    Public Property SharedBidOfferDisplay As New StyleFc(ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' Boolean flag that is True in the initializer, in DefaultValue and in both theme entries, so
    ''' no theme switch changes it.
    ''' </summary>
    <DefaultValue(True), PropertyConfig("Bid / Offer Applied To Order Tickets", "<h4>BID / OFFER APPLIED TO ORDER TICKETS</h4><hr><p>Whether or not order entry tickets use bid / offer styles.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", True)>
    <ThemeDefaultValue("Dark", True)>
    Public Property TicketsUseBidOffer As Boolean = True

    ''' <summary>
    ''' The text names FontColor before BackColor, but the constructor arguments follow the order
    ''' used by every other StyleBgFc initializer in this class. LightBlue comes first as BackColor
    ''' and Blue second as FontColor, which matches the key=value pairs.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "FontColor=Blue, BackColor=LightBlue"), PropertyConfig("Buy Ticket", "<h4>BUY TICKET</h4><hr><p>The style of buy order ticket.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "FontColor=Blue, BackColor=LightBlue")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "FontColor=#d8d8d8, BackColor=#6680a0")>
    Public Property BuyOrderTicketDisplay As New StyleBgFc(Color.LightBlue, Color.Blue)

    ''' <summary>
    ''' Same argument order as the buy ticket: LightPink is the back colour and DarkRed the font
    ''' colour, even though the text lists FontColor first.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "FontColor=DarkRed, BackColor=LightPink"), PropertyConfig("Sell Ticket", "<h4>SELL TICKET</h4><hr><p>The style of sell order ticket.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "FontColor=DarkRed, BackColor=LightPink")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "FontColor=#d8d8d8, BackColor=#b58180")>
    Public Property SellOrderTicketDisplay As New StyleBgFc(Color.LightPink, Color.DarkRed)
#End Region

#Region "Offer Styles"
    ''' <summary>
    ''' Mirrors BidDisplay's four-colour shape in pink and red. In both themes the alternate back
    ''' colour and the plot colour are equal, #ff6060 and #953734, so a change meant to keep them
    ''' matched has to touch both arguments.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFcPc), "BackColor=LightPink, AlternateBackColor=#ff6060, FontColor=#202020, PlotColor=#ff6060"), PropertyConfig("Offer", "<h4>FORM</h4><hr><p>The primary Offer style used throughout the system.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFcPc), "BackColor=LightPink, AlternateBackColor=#ff6060, FontColor=#202020, PlotColor=#ff6060")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFcPc), "BackColor=#b58180, AlternateBackColor=#953734, FontColor=#d8d8d8, PlotColor=#953734")>
    Public Property OfferDisplay As New StyleBgAltBgFcPc(Color.LightPink, ColorTranslator.FromHtml("#ff6060"), ColorTranslator.FromHtml("#202020"), ColorTranslator.FromHtml("#ff6060"))

    ''' <summary>
    ''' Offer counterpart of BidPriceDisplay. The Dark background #953734 repeats the Dark alternate
    ''' colour of OfferDisplay as a separate literal.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LightPink, FontColor=#202020"), PropertyConfig("Offer Price", "<h4>OFFER PRICE</h4><hr><p>The Offer style used throughout the system where prices ARE present.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightPink, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#953734, FontColor=#d8d8d8")>
    Public Property OfferPriceDisplay As New StyleBgFc(Color.LightPink, ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' Offer counterpart of BidVolumeDisplay. Only the Dark background, #632423, separates it from
    ''' OfferPriceDisplay.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LightPink, FontColor=#202020"), PropertyConfig("Offer Volume", "<h4>OFFER VOLUME</h4><hr><p>The Offer style used throughout the system where volumes ARE present.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightPink, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#632423, FontColor=#d8d8d8")>
    Public Property OfferVolumeDisplay As New StyleBgFc(Color.LightPink, ColorTranslator.FromHtml("#202020"))

    ''' <summary>
    ''' Offer counterpart of BidCountDisplay: OfferDisplay's back, alternate back and font colours
    ''' without the plot colour.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFc), "BackColor=LightPink, AlternateBackColor=#ff6060, FontColor=#202020"), PropertyConfig("Offer Count", "<h4>OFFER COUNT</h4><hr><p>The style used in the display of the offer count.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFc), "BackColor=LightPink, AlternateBackColor=#ff6060, FontColor=#202020")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFc), "BackColor=#b58180, AlternateBackColor=#953734, FontColor=#d8d8d8")>
    Public Property OfferCountDisplay As New StyleBgAltBgFc(Color.LightPink, ColorTranslator.FromHtml("#ff6060"), ColorTranslator.FromHtml("#202020"))
#End Region

#Region "Trade Styles"
    ''' <summary>
    ''' Unlike the bid and offer styles, the plot colour (#008000) differs from the alternate
    ''' background (#608060). The alternate background keeps #608060 in the Dark theme as well,
    ''' while the other three colours change.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFcPc), "BackColor=DarkSeaGreen, AlternateBackColor=#608060, FontColor=#202020, PlotColor=#008000"), PropertyConfig("Trade", "<h4>LAST TRADE</h4><hr><p>Last trade style.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFcPc), "BackColor=DarkSeaGreen, AlternateBackColor=#608060, FontColor=#202020, PlotColor=#008000")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFcPc), "BackColor=#4f6128, AlternateBackColor=#608060, FontColor=#d8d8d8, PlotColor=#195016")>
    Public Property TradeDisplay As New StyleBgAltBgFcPc(Color.DarkSeaGreen, ColorTranslator.FromHtml("#608060"), ColorTranslator.FromHtml("#202020"), ColorTranslator.FromHtml("#008000"))

    ''' <summary>
    ''' Holds a plot colour only, so it affects drawn series and not cell backgrounds or text.
    ''' </summary>
    <DefaultValue(GetType(StylePc), "PlotColor=#0000BF"), PropertyConfig("Trade Volume", "<h4>TRADE VOLUME</h4><hr><p>Trade volume style.</p>", CustomGroup:="Bid, Offer and Trade Styles")>
    <ThemeDefaultValue("", GetType(StylePc), "PlotColor=#0000BF")>
    <ThemeDefaultValue("Dark", GetType(StylePc), "PlotColor=#103C5A")>
    Public Property TradeVolumeDisplay As New StylePc(ColorTranslator.FromHtml("#0000BF"))
#End Region

#Region "Positive / Negative Styles"
    ''' <summary>
    ''' Font colour only. The empty theme uses the named colour Red, while Dark uses #953734, the
    ''' same value as the Dark OfferDisplay alternate colour.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Red"), PropertyConfig("Negative Value", "<h4>NEGATIVE VALUE</h4><hr><p>The negative value style.</p>", CustomGroup:="Positive and Negative Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Red")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#953734")>
    Public Property NegativeDisplay As New StyleFc(Color.Red)

    ''' <summary>
    ''' Font colour only. The empty theme uses Blue, while Dark uses #366092, the same value as the
    ''' Dark BidPriceDisplay background.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Blue"), PropertyConfig("Positive Value", "<h4>POSITIVE VALUE</h4><hr><p>The positive value style.</p>", CustomGroup:="Positive and Negative Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Blue")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#366092")>
    Public Property PositiveDisplay As New StyleFc(Color.Blue)
#End Region

#Region "High / Low / Settlement Styles"
    ''' <summary>
    ''' The background switches from White to #000000 between the two themes, and the font colour
    ''' moves to a lighter blue so it stays readable on black.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=White, FontColor=Blue"), PropertyConfig("High", "<h4>HIGH</h4><hr><p>High price style.</p>", CustomGroup:="High, Low and Settlment Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=White, FontColor=Blue")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#000000, FontColor=#548dd4")>
    Public Property HighDisplay As New StyleBgFc(Color.White, Color.Blue)

    ''' <summary>
    ''' Paired with HighDisplay. Same background switch between themes, with a red font in the empty
    ''' theme and a pale red (#d99694) in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=White, FontColor=Red"), PropertyConfig("Low", "<h4>LOW</h4><hr><p>Low price style.</p>", CustomGroup:="High, Low and Settlment Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=White, FontColor=Red")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#000000, FontColor=#d99694")>
    Public Property LowDisplay As New StyleBgFc(Color.White, Color.Red)

    ''' <summary>
    ''' Three-part style whose constructor arguments follow the text order: Yellow back, Black font,
    ''' and a plot colour of #BFBF00 (R=191, G=191, B=0).
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcPc), "BackColor=Yellow, FontColor=Black, PlotColor=#BFBF00"), PropertyConfig("Settlement", "<h4>SETTLEMENT</h4><hr><p>Settlement price style.</p>", CustomGroup:="High, Low and Settlment Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcPc), "BackColor=Yellow, FontColor=Black, PlotColor=#BFBF00")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcPc), "BackColor=#938953, FontColor=#d8d8d8, PlotColor=#735601")>
    Public Property SettlementDisplay As New StyleBgFcPc(Color.Yellow, Color.Black, ColorTranslator.FromHtml("#BFBF00"))
#End Region

#Region "Order Styles"
    ''' <summary>
    ''' Font colour only, for live buy orders. The Dark value #0080ff is brighter than the empty
    ''' theme's Blue.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Blue"), PropertyConfig("Buy", "<h4>BUY ORDERS</h4><hr><p>The style of buy orders.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Blue")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#0080ff")>
    Public Property BuyOrderDisplay As New StyleFc(Color.Blue)

    ''' <summary>
    ''' Lighter blue than BuyOrderDisplay in the empty theme, which sets historical buy orders apart
    ''' from live ones.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#6060ff"), PropertyConfig("Buy History", "<h4>BUY ORDER HISTORY</h4><hr><p>The style of buy order history.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#6060ff")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#366092")>
    Public Property BuyOrderHistoryDisplay As New StyleFc(ColorTranslator.FromHtml("#6060ff"))

    ''' <summary>
    ''' Background only. Both theme entries hold #a4a4a4, so finished-order shading looks the same
    ''' whichever theme is chosen.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#a4a4a4"), PropertyConfig("Finished", "<h4>FINISHED ORDERS</h4><hr><p>The style of finished orders.  Shade Finished orders must be enabled.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#a4a4a4")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#a4a4a4")>
    Public Property FinishedOrdersDisplay As New StyleBg(ColorTranslator.FromHtml("#a4a4a4"))

    ''' <summary>
    ''' Font colour only, for live sell orders: DarkRed in the empty theme and #e44c4e in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=DarkRed"), PropertyConfig("Sell", "<h4>SELL ORDERS</h4><hr><p>The style of sell orders.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=DarkRed")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#e44c4e")>
    Public Property SellOrderDisplay As New StyleFc(Color.DarkRed)

    ''' <summary>
    ''' Sell counterpart of BuyOrderHistoryDisplay. The empty theme uses #ff6060, the same red as
    ''' OfferDisplay's alternate colour.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#ff6060"), PropertyConfig("Sell History", "<h4>SELL ORDER HISTORY</h4><hr><p>The style of sell orders.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#ff6060")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#953734")>
    Public Property SellOrderHistoryDisplay As New StyleFc(ColorTranslator.FromHtml("#ff6060"))

    ''' <summary>
    ''' Two backgrounds and no font colour: a pale and a deeper tan in the empty theme, #333333 and
    ''' #202020 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBg), "BackColor=#f3e7c5, AlternateBackColor=#e1c56f"), PropertyConfig("Time Activation", "<h4>TIME ACTIVATION</h4><hr><p>The time activation style.</p>", CustomGroup:="Order Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBg), "BackColor=#f3e7c5, AlternateBackColor=#e1c56f")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBg), "BackColor=#333333, AlternateBackColor=#202020")>
    Public Property TimeActDisplay As New StyleBgAltBg(ColorTranslator.FromHtml("#f3e7c5"), ColorTranslator.FromHtml("#e1c56f"))
#End Region

#Region "Tab, Button and Form Styles"
    ''' <summary>
    ''' Back and font colour for the checked state. The Dark values swap to a mid-grey background
    ''' with a darker grey font.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#ddddf8, FontColor=Black"), PropertyConfig("Checked", "<h4>CHECKED</h4><hr><p>The style that applies to most controls throughout the system when the control is checked.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#ddddf8, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#a9a9a9, FontColor=#535353")>
    Public Property FlatStyleCheckedDisplay As New StyleBgFc(ColorTranslator.FromHtml("#ddddf8"), Color.Black)

    ''' <summary>
    ''' Shares the checked background with FlatStyleCheckedDisplay in both themes and differs only
    ''' in its orange font colour, which marks important items.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#ddddf8, FontColor=#ff5400"), PropertyConfig("Checked Important", "<h4>CHECKED IMPORTANT</h4><hr><p>The style that applies to most controls throughout the system when the control is checked and concidered an important feature.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#ddddf8, FontColor=#ff5400")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#a9a9a9, FontColor=#ca5100")>
    Public Property FlatStyleCheckedImportantDisplay As New StyleBgFc(ColorTranslator.FromHtml("#ddddf8"), ColorTranslator.FromHtml("#ff5400"))

    ''' <summary>
    ''' SystemColors.Control is read from the Windows colour scheme, so in the empty theme the
    ''' default background varies with the machine's settings, unlike the fixed hex colours used
    ''' elsewhere.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Control, FontColor=Gray"), PropertyConfig("Disabled", "<h4>DISABLED</h4><hr><p>The disabled style that applies to most controls throughout the system.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Control, FontColor=Gray")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#202020, FontColor=#3e3e3e")>
    Public Property FlatStyleDisabledDisplay As New StyleBgFc(SystemColors.Control, Color.Gray)

    ''' <summary>
    ''' Pressed state of the flat controls. The Dark background #141414 is darker than the normal
    ''' Dark background #202020, so a press shows as a darkening.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#8592b5, FontColor=Black"), PropertyConfig("Down", "<h4>TAB AND BUTTON DOWN</h4><hr><p>The mouse down style that applies to most controls throughout the system.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#8592b5, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#141414, FontColor=#808080")>
    Public Property FlatStyleDownDisplay As New StyleBgFc(ColorTranslator.FromHtml("#8592b5"), Color.Black)

    ''' <summary>
    ''' The base flat-control style, and the only one of this family that carries a border colour.
    ''' The text's three keys map in order to the three constructor arguments.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcBrdr), "BackColor=Control, FontColor=Black, BorderColor=#808080"), PropertyConfig("Normal", "<h4>TAB AND BUTTON</h4><hr><p>The style that applies to most controls throughout the system.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcBrdr), "BackColor=Control, FontColor=Black, BorderColor=#808080")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcBrdr), "BackColor=#202020, FontColor=#808080, BorderColor=#535353")>
    Public Property FlatStyleDisplay As New StyleBgFcBrdr(SystemColors.Control, Color.Black, ColorTranslator.FromHtml("#808080"))

    ''' <summary>
    ''' Hover state, between the normal and pressed shades: #b6bdd2 sits between Control and the
    ''' #8592b5 used when pressed, and Dark uses #333333, lighter than normal #202020.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#b6bdd2, FontColor=Black"), PropertyConfig("Over", "<h4>TAB AND BUTTON OVER</h4><hr><p>The mouse over style that applies to most controls throughout the system.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#b6bdd2, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#333333, FontColor=#808080")>
    Public Property FlatStyleOverDisplay As New StyleBgFc(ColorTranslator.FromHtml("#b6bdd2"), Color.Black)

    ''' <summary>
    ''' Font colour only, for secondary text inside controls. DimGray in the empty theme, #5A5A5A in
    ''' Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=DimGray"), PropertyConfig("Detail Sub Text", "<h4>DETAIL SUB TEXT</h4><hr><p>The style that applies to most controls throughout the system when the control is displaying sub text.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=DimGray")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#5A5A5A")>
    Public Property FlatStyleSubTextDisplay As New StyleFc(Color.DimGray)

    ''' <summary>
    ''' Form background and border. The empty theme uses the system Control colour, so it follows
    ''' the Windows scheme like FlatStyleDisplay.
    ''' </summary>
    <DefaultValue(GetType(StyleBgBrdr), "BackColor=Control, BorderColor=#666666"), PropertyConfig("Form", "<h4>FORM</h4><hr><p>The default style for a form.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBgBrdr), "BackColor=Control, BorderColor=#666666")>
    <ThemeDefaultValue("Dark", GetType(StyleBgBrdr), "BackColor=#202020, BorderColor=#545454")>
    Public Property FormDisplay As New StyleBgBrdr(SystemColors.Control, ColorTranslator.FromHtml("#666666"))

    ''' <summary>
    ''' Border colour only. In the empty theme it equals FormDisplay's border #666666, so active and
    ''' inactive forms look alike there. Dark uses #fa6400, the ImportantDisplay background, as a
    ''' highlight.
    ''' </summary>
    <DefaultValue(GetType(StyleBrdr), "BorderColor=#666666"), PropertyConfig("Form Active", "<h4>FORM ACTIVE</h4><hr><p>The default style for the active form.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBrdr), "BorderColor=#666666")>
    <ThemeDefaultValue("Dark", GetType(StyleBrdr), "BorderColor=#fa6400")>
    Public Property FormActiveDisplay As New StyleBrdr(ColorTranslator.FromHtml("#666666"))

    ''' <summary>
    ''' Font size 10 and FontStyle.Regular with no colours, so both theme entries are identical and
    ''' switching theme leaves tabs unchanged.
    ''' </summary>
    <DefaultValue(GetType(StyleFszFsty), "FontSize=10, FontStyle=Regular"), PropertyConfig("Tabs", "<h4>TABS</h4><hr><p>The default style to apply to tabs.</p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=10, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=10, FontStyle=Regular")>
    Public Property TabDisplay As New StyleFszFsty(10, FontStyle.Regular)

    ''' <summary>
    ''' Background only: a warm light grey in the empty theme, #333333 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#e4e2de"), PropertyConfig("Splitter", "<h4>SPLITTER</h4><hr><p></p>", CustomGroup:="Tab, Button and Form Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#e4e2de")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#333333")>
    Public Property SplitterDisplay As New StyleBg(ColorTranslator.FromHtml("#e4e2de"))
#End Region

#Region "Editor Styles"
    ''' <summary>
    ''' Back and font colour pair for editors in the disabled state. The Dark entry keeps a white
    ''' background and darkens only the font to #808080.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=DarkGray, FontColor=LightGray"), PropertyConfig("Disabled", "<h4>EDITOR DISABLED</h4><hr><p>The default disabled text color for editors.</p>", CustomGroup:="Editor Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#ffffff, FontColor=LightGray")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#ffffff, FontColor=#808080")>
    Public Property EditorDisabledDisplay As New StyleBgFc(Color.DarkGray, Color.LightGray)

    ''' <summary>
    ''' Three-part style with a border. The Dark border #ca5100 repeats the Dark font colour of
    ''' FlatStyleCheckedImportantDisplay.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcBrdr), "BackColor=LightYellow, FontColor=Black, BorderColor=#808080"), PropertyConfig("Highlight", "<h4>EDITOR HIGHLIGHT</h4><hr><p>The default text color for highlighted editors.</p>", CustomGroup:="Editor Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcBrdr), "BackColor=LightYellow, FontColor=Black, BorderColor=#808080")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcBrdr), "BackColor=#a9a9a9, FontColor=#000000, BorderColor=#ca5100")>
    Public Property EditorHighlightDisplay As New StyleBgFcBrdr(Color.LightYellow, Color.Black, ColorTranslator.FromHtml("#808080"))

    ''' <summary>
    ''' The base editor style. Dark gives editors a mid-grey #a9a9a9 background with black text
    ''' rather than a dark background.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=White, FontColor=Black"), PropertyConfig("Normal", "<h4>EDITOR</h4><hr><p>The default text color for editors.</p>", CustomGroup:="Editor Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=White, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#a9a9a9, FontColor=#000000")>
    Public Property EditorDisplay As New StyleBgFc(Color.White, Color.Black)
#End Region

#Region "Notice Styles"
    ''' <summary>
    ''' The background #fa6400 is the same in both themes. Black and #000000 name the same colour,
    ''' so this style looks the same under either theme.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#fa6400, FontColor=Black"), PropertyConfig("Important", "<h4>IMPORTANT</h4><hr><p>The default text color for important notices and alerts.</p>", CustomGroup:="Notice Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#fa6400, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#fa6400, FontColor=#000000")>
    Public Property ImportantDisplay As New StyleBgFc(ColorTranslator.FromHtml("#fa6400"), Color.Black)

    ''' <summary>
    ''' The empty theme uses #ffffe1, the same pale yellow as SlideReportCenterColumn. Dark switches
    ''' to #a9a9a9 with black text.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#ffffe1, FontColor=Black"), PropertyConfig("Notice", "<h4>NOTICE</h4><hr><p>The default text color for important notices and alerts.</p>", CustomGroup:="Notice Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#ffffe1, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#a9a9a9, FontColor=#000000")>
    Public Property NoticeDisplay As New StyleBgFc(ColorTranslator.FromHtml("#ffffe1"), Color.Black)

    ''' <summary>
    ''' Font colour only: Blue in the empty theme, #00A2E8 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Blue"), PropertyConfig("URL", "<h4>URL</h4><hr><p>URL text.</p>", CustomGroup:="Notice Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Blue")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#00A2E8")>
    Public Property URLDisplay As New StyleFc(Color.Blue)
#End Region

#Region "Grid Styles"
    ''' <summary>
    ''' Nine values in constructor order: back, font, font size, font style, border, then margins
    ''' top, right, bottom, left. So 2, 5, 2, 5 gives 2 above and below and 5 on each side. The two
    ''' themes differ only in colours; size, style and margins match.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=White, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#dedede, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5"), PropertyConfig("Grid", "<h4>GRID</h4><hr><p>The default style to apply to grids.  Not all grids will make use of all aspects of this style.  For example many grids will ignore font size and font style.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=White, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#dedede, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=#000000, FontColor=#808080, FontSize=10, FontStyle=Regular, BorderColor=#353535, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    Public Property GridDisplay As New StyleBgFcFszFstyBrdrMgn(Color.White, Color.Black, 10, FontStyle.Regular, ColorTranslator.FromHtml("#dedede"), 2, 5, 2, 5)

    ''' <summary>
    ''' Background only. The Dark value #d4d4d4 is light, unlike most Dark backgrounds in this
    ''' class.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#fafafa"), PropertyConfig("Grid Column Highlight", "<h4>GRID HIGHLIGHT COLUMN</h4><hr><p>The default style to apply to grid higlighted columns.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#fafafa")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#d4d4d4")>
    Public Property GridColumnHighlightDisplay As New StyleBg(ColorTranslator.FromHtml("#fafafa"))

    ''' <summary>
    ''' Four values (back, font, size, style) without border or margins. The two themes share size
    ''' 10 and Regular and differ in greys only.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcFszFsty), "BackColor=LightGray, FontColor=Gray, FontSize=10, FontStyle=Regular"), PropertyConfig("Grid Disabled", "<h4>GRID DISABLED</h4><hr><p>The default style to apply to grids.  Not all grids will make use of all aspects of this style.  For example many grids will ignore font size and font style.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcFszFsty), "BackColor=LightGray, FontColor=Gray, FontSize=10, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFsty), "BackColor=#3C3C3C, FontColor=#787878, FontSize=10, FontStyle=Regular")>
    Public Property GridDisabledDisplay As New StyleBgFcFszFsty(Color.LightGray, Color.Gray, 10, FontStyle.Regular)

    ''' <summary>
    ''' Same nine-value shape as GridDisplay. The border #a0a0a0 and the margins are identical in
    ''' both themes, and only the back and font colours switch.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=Control, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5"), PropertyConfig("Grid Header", "<h4>GRID HEADER</h4><hr><p>The default style to apply to grid headers.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=Control, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFcFszFstyBrdrMgn), "BackColor=#202020, FontColor=#808080, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    Public Property GridHeaderDisplay As New StyleBgFcFszFstyBrdrMgn(SystemColors.Control, Color.Black, 10, FontStyle.Regular, ColorTranslator.FromHtml("#a0a0a0"), 2, 5, 2, 5)

    ''' <summary>
    ''' Font size 8 against the size 10 used by the other grid styles, which makes sub-header text
    ''' smaller than the header text above it.
    ''' </summary>
    <DefaultValue(GetType(StyleFcFszFsty), "FontColor=Gray, FontSize=8, FontStyle=Regular"), PropertyConfig("Grid Header Sub Text", "<h4>GRID SUB HEADER</h4><hr><p>The default style to apply to grid sub headers.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFcFszFsty), "FontColor=Gray, FontSize=8, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleFcFszFsty), "FontColor=#5A5A5A, FontSize=8, FontStyle=Regular")>
    Public Property GridSubHeaderDisplay As New StyleFcFszFsty(Color.Gray, 8, FontStyle.Regular)

    ''' <summary>
    ''' Ten values: GridHeaderDisplay's layout plus an alternate back colour inserted as the second
    ''' argument. That alternate colour is DimGray in both themes.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBgFcFszFstyBrdrMgn), "BackColor=Control, AlternateBackColor=DimGray, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5"), PropertyConfig("Grid Group Row", "<h4>GRID GROUP ROW</h4><hr><p>The default style to apply to grid group rows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBgFcFszFstyBrdrMgn), "BackColor=Control, AlternateBackColor=DimGray, FontColor=Black, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBgFcFszFstyBrdrMgn), "BackColor=#202020, AlternateBackColor=DimGray, FontColor=#808080, FontSize=10, FontStyle=Regular, BorderColor=#a0a0a0, MarginTop=2, MarginRight=5, MarginBottom=2, MarginLeft=5")>
    Public Property GridGroupRowDisplay As New StyleBgAltBgFcFszFstyBrdrMgn(SystemColors.Control, Color.DimGray, Color.Black, 10, FontStyle.Regular, ColorTranslator.FromHtml("#a0a0a0"), 2, 5, 2, 5)

    ''' <summary>
    ''' The property name says AlternateGroupRow while the display name says Sub Group Row. Code
    ''' refers to it by the property name. DimGray on White is used for both themes, matching
    ''' GridGroupRowDisplay's alternate colour.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=DimGray, FontColor=White"), PropertyConfig("Grid Sub Group Row", "<h4>GRID SUB GROUP ROW</h4><hr><p>The default style to apply to grid sub group rows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=DimGray, FontColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=DimGray, FontColor=White")>
    Public Property GridAlternateGroupRowDisplay As New StyleBgFc(Color.DimGray, Color.White)

    ''' <summary>
    ''' Background only: LightBlue in the empty theme, and the same #d4d4d4 as
    ''' GridColumnHighlightDisplay in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=LightBlue"), PropertyConfig("Grid Row Highlight", "<h4>GRID HIGHLIGHT ROW</h4><hr><p>The default style to apply to grid higlighted rows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=LightBlue")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#d4d4d4")>
    Public Property GridRowHighlightDisplay As New StyleBg(Color.LightBlue)

    ''' <summary>
    ''' The font stays White in both themes, and only the background changes, from LightGray to
    ''' #3b3b3b.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LightGray, FontColor=White"), PropertyConfig("Grid Row Selected", "<h4>GRID SELECTED ROW</h4><hr><p>The default style to apply to grid selected rows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LightGray, FontColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#3b3b3b, FontColor=White")>
    Public Property GridRowSelectedDisplay As New StyleBgFc(Color.LightGray, Color.White)

    ''' <summary>
    ''' SystemColors.AppWorkspace follows the Windows colour scheme in the empty theme. Dark
    ''' replaces it with plain black.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=AppWorkspace"), PropertyConfig("Grid Workspace Background", "<h4>Inactive Grid Background</h4><hr><p>The background color used in the inactive area of the grid.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=AppWorkspace")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#000000")>
    Public Property GridAppWorkspace As New StyleBg(SystemColors.AppWorkspace)

    ''' <summary>
    ''' First of four font-only inline-button states: normal, over, down and disabled. The normal
    ''' state is Gray in both themes.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Gray"), PropertyConfig("Inline Button", "<h4>INLINE BUTTON</h4><hr><p>The style to apply to inline buttons in the grid.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Gray")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=Gray")>
    Public Property GridInlineButtonFace As New StyleFc(Color.Gray)

    ''' <summary>
    ''' Hover colour for inline buttons: a bright blue in the empty theme, White in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#007aff"), PropertyConfig("Inline Button Over", "<h4>INLINE BUTTON</h4><hr><p>The style to apply to inline buttons with mouse over.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#007aff")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=White")>
    Public Property GridInlineButtonFaceOver As New StyleFc(ColorTranslator.FromHtml("#007aff"))

    ''' <summary>
    ''' Pressed colour for inline buttons. The empty theme uses a lighter blue than the hover
    ''' colour.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#5ac7fa"), PropertyConfig("Inline Button Down", "<h4>INLINE BUTTON</h4><hr><p>The style to apply to inline buttons with mouse down.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#5ac7fa")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#FFC0C0C0")>
    Public Property GridInlineButtonFaceDown As New StyleFc(ColorTranslator.FromHtml("#5ac7fa"))

    ''' <summary>
    ''' Disabled colour for inline buttons: LightGray in the empty theme.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=LightGray"), PropertyConfig("Inline Button Disabled", "<h4>INLINE BUTTON</h4><hr><p>The style to apply to inline buttons disabled.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=LightGray")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#FF404040")>
    Public Property GridInlineButtonFaceDisabled As New StyleFc(Color.LightGray)

    ''' <summary>
    ''' Font colour only, which colours the scroll arrow glyph while pressed: White in the empty
    ''' theme and #c3c2c2 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=White"), PropertyConfig("Arrow Down", "<h4>SCROLL ARROW DOWN</h4><hr><p>The mouse down style that applies to scrollbar arrows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#c3c2c2")>
    Public Property ScrollArrowDownDisplay As New StyleFc(Color.White)

    ''' <summary>
    ''' The only scroll-arrow style with a background. In both themes that background equals
    ''' ScrollChannelDisplay's, so the arrows blend into the channel.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#f0f0f0, FontColor=#606060"), PropertyConfig("Arrow Normal", "<h4>SCROLL ARROW</h4><hr><p>The style that applies to scrollbar arrows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#f0f0f0, FontColor=#606060")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#202020, FontColor=#727272")>
    Public Property ScrollArrowDisplay As New StyleBgFc(ColorTranslator.FromHtml("#f0f0f0"), ColorTranslator.FromHtml("#606060"))

    ''' <summary>
    ''' Hover colour for the arrow glyph: Black in the empty theme, #a4a4a4 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Black"), PropertyConfig("Arrow Over", "<h4>SCROLL ARROW OVER</h4><hr><p>The mouse over style that applies to scrollbar arrows.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#a4a4a4")>
    Public Property ScrollArrowOverDisplay As New StyleFc(Color.Black)

    ''' <summary>
    ''' Channel background, kept in step by value with ScrollArrowDisplay's background (#f0f0f0 /
    ''' #202020). The two are separate objects, though, so they must be edited together.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#f0f0f0"), PropertyConfig("Channel", "<h4>CHANNEL</h4><hr><p>The default style to apply to the scrollbar channel.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#f0f0f0")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#202020")>
    Public Property ScrollChannelDisplay As New StyleBg(ColorTranslator.FromHtml("#f0f0f0"))

    ''' <summary>
    ''' Pressed thumb colour. In the empty theme it is the darkest of the three thumb states, while
    ''' in Dark it is the lightest (#c3c2c2).
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#606060"), PropertyConfig("Thumb Down", "<h4>SCROLL THUMB DOWN</h4><hr><p>The mouse down style that applies to scrollbar thumbs.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#606060")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#c3c2c2")>
    Public Property ScrollThumbDownDisplay As New StyleBg(ColorTranslator.FromHtml("#606060"))

    ''' <summary>
    ''' Resting thumb colour: #cdcdcd in the empty theme, #727272 in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#cdcdcd"), PropertyConfig("Thumb Normal", "<h4>SCROLL THUMB</h4><hr><p>The style that applies to scrollbar thumbs.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#cdcdcd")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#727272")>
    Public Property ScrollThumbDisplay As New StyleBg(ColorTranslator.FromHtml("#cdcdcd"))

    ''' <summary>
    ''' Hover thumb colour. Dark uses #a4a4a4, the same value as Dark ScrollArrowOverDisplay.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=#a6a6a6"), PropertyConfig("Thumb Over", "<h4>SCROLL THUMB OVER</h4><hr><p>The mouse over style that applies to scrollbar thumbs.</p>", CustomGroup:="Grid Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=#a6a6a6")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#a4a4a4")>
    Public Property ScrollThumbOverDisplay As New StyleBg(ColorTranslator.FromHtml("#a6a6a6"))
#End Region

#Region "Contract Window Styles"
    ''' <summary>
    ''' One back-and-border style shared by the four corner cells named in the display text.
    ''' </summary>
    <DefaultValue(GetType(StyleBgBrdr), "BackColor=White, BorderColor=#808080"), PropertyConfig("High, Low, Mode & TTV", "<h4>CORNERS</h4><hr><p>High, Low, Mode & TTV</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBgBrdr), "BackColor=White, BorderColor=#808080")>
    <ThemeDefaultValue("Dark", GetType(StyleBgBrdr), "BackColor=#000000, BorderColor=#535353")>
    Public Property CornersDisplay As New StyleBgBrdr(Color.White, ColorTranslator.FromHtml("#808080"))

    ''' <summary>
    ''' The four inactive-column styles that follow hold identical values: White in the empty theme
    ''' and #000000 in Dark. They are separate properties so that any one can be changed without
    ''' affecting the others.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=White"), PropertyConfig("Inactive Bid", "<h4>INACTIVE BID</h4><hr><p>The style of the inactive area of the Bid column.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#000000")>
    Public Property InactiveBidDisplay As New StyleBg(Color.White)

    ''' <summary>
    ''' Same values as InactiveBidDisplay, for the column showing the user's own bids.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=White"), PropertyConfig("Inactive My Bid", "<h4>INACTIVE MY BID</h4><hr><p>The style of the inactive area of the My Bid column.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#000000")>
    Public Property InactiveMyBidDisplay As New StyleBg(Color.White)

    ''' <summary>
    ''' Same values as InactiveBidDisplay, for the column showing the user's own offers.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=White"), PropertyConfig("Inactive My Offer", "<h4>INACTIVE MY OFFER</h4><hr><p>The style of the inactive area of the My Offer column.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#000000")>
    Public Property InactiveMyOfferDisplay As New StyleBg(Color.White)

    ''' <summary>
    ''' Same values as InactiveBidDisplay, for the offer column.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=White"), PropertyConfig("Inactive Offer", "<h4>INACTIVE OFFER</h4><hr><p>The style of the inactive area of the Offer column.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=White")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=#000000")>
    Public Property InactiveOfferDisplay As New StyleBg(Color.White)

    ''' <summary>
    ''' The theme entries are identical, so pit-mode bid columns stay LightBlue even under Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=LightBlue"), PropertyConfig("Pit Mode Bid", "<h4>PIT MODE BID</h4><hr><p>The bid column style to display when the ladder is in pit mode.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=LightBlue")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=LightBlue")>
    Public Property PitBidDisplay As New StyleBg(Color.LightBlue)

    ''' <summary>
    ''' Like PitBidDisplay, LightPink under both themes.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=LightPink"), PropertyConfig("Pit Mode Offer", "<h4>PIT MODE OFFER</h4><hr><p>The offer column style to display when the ladder is in pit mode.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=LightPink")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=LightPink")>
    Public Property PitOfferDisplay As New StyleBg(Color.LightPink)

    ''' <summary>
    ''' In the empty theme both backgrounds are the system Control colour, so alternating rows look
    ''' identical there. Dark gives two distinct shades, #000000 and #202020.
    ''' </summary>
    <DefaultValue(GetType(StyleBgAltBg), "BackColor=Control, AlternateBackColor=Control"), PropertyConfig("Price", "<h4>PRICE</h4><hr><p>The price style used throughout the system.</p>", CustomGroup:="Contract Window Styles")>
    <ThemeDefaultValue("", GetType(StyleBgAltBg), "BackColor=Control, AlternateBackColor=Control")>
    <ThemeDefaultValue("Dark", GetType(StyleBgAltBg), "BackColor=#000000, AlternateBackColor=#202020")>
    Public Property PriceDisplay As New StyleBgAltBg(SystemColors.Control, SystemColors.Control)
#End Region

#Region "Chart Styles"
    ''' <summary>
    ''' Font size and style only, both 8 and Regular, the same in both themes. The same holds for
    ''' the two chart scale styles below.
    ''' </summary>
    <DefaultValue(GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular"), PropertyConfig("Chart Content", "<h4>CHART CONTENT STYLE</h4><hr><p>The default style to apply to content on drawn on the chart.</p>", CustomGroup:="Chart Styles")>
    <ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    Public Property ChartContentStyle As New StyleFszFsty(8, FontStyle.Regular)

    ''' <summary>
    ''' Separate from ChartContentStyle despite equal defaults, so the price scale font can be
    ''' resized on its own.
    ''' </summary>
    <DefaultValue(GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular"), PropertyConfig("Chart Price Scale", "<h4>CHART PRICE SCALE STYLE</h4><hr><p>The default style to apply to the chart price scale.</p>", CustomGroup:="Chart Styles")>
    <ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    Public Property ChartPriceScaleStyle As New StyleFszFsty(8, FontStyle.Regular)

    ''' <summary>
    ''' Separate from ChartPriceScaleStyle despite equal defaults, so the time scale font can be
    ''' resized on its own.
    ''' </summary>
    <DefaultValue(GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular"), PropertyConfig("Chart Time Scale", "<h4>CHART TIME SCALE STYLE</h4><hr><p>The default style to apply to the chart time scale.</p>", CustomGroup:="Chart Styles")>
    <ThemeDefaultValue("", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    <ThemeDefaultValue("Dark", GetType(StyleFszFsty), "FontSize=8, FontStyle=Regular")>
    Public Property ChartTimeScaleStyle As New StyleFszFsty(8, FontStyle.Regular)
#End Region

#Region "Options Pro Styles"
    ''' <summary>
    ''' Font colour only, Gray in both themes. Like several properties in this group, both theme
    ''' entries are the same.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Gray"), PropertyConfig("Base Skew Price", "<h4>BASE SKEW PRICE</h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Gray")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=Gray")>
    Public Property BaseSkewPriceDisplay As New StyleFc(Color.Gray)

    ''' <summary>
    ''' Wheat background with Black text in the empty theme. Dark only swaps the background to
    ''' #cccccc and keeps Black text.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Wheat, FontColor=Black"), PropertyConfig("Crux", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Wheat, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#cccccc, FontColor=Black")>
    Public Property CruxDisplayStyle As New StyleBgFc(Color.Wheat, Color.Black)

    ''' <summary>
    ''' Shares #ffffe1 with NoticeDisplay in the empty theme. Dark changes the font to White on
    ''' #a9a9a9.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=#ffffe1, FontColor=Black"), PropertyConfig("Slide Report Center Column", "<h4>SLIDE REPORT CENTER COLUMN</h4><hr><p>Slide report center column.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=#ffffe1, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#a9a9a9, FontColor=White")>
    Public Property SlideReportCenterColumn As New StyleBgFc(ColorTranslator.FromHtml("#ffffe1"), Color.Black)

    ''' <summary>
    ''' Identical in both themes, so it does not follow the Dark scheme.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Wheat, FontColor=Green"), PropertyConfig("Current Volatility Points", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Wheat, FontColor=Green")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=Wheat, FontColor=Green")>
    Public Property CurrentVolPoints As New StyleBgFc(Color.Wheat, Color.Green)

    ''' <summary>
    ''' Black in the empty theme and #808080 in Dark, the same pair used by OriginalTheoVolPoints,
    ''' StdDev and TheoVolPoints. The four are independent objects.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Black"), PropertyConfig("Floated Reference Price", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#808080")>
    Public Property FloatedRefPrice As New StyleFc(Color.Black)

    ''' <summary>
    ''' Same colour pair as FloatedRefPrice.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Black"), PropertyConfig("Original Theo Volatility Points", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#808080")>
    Public Property OriginalTheoVolPoints As New StyleFc(Color.Black)

    ''' <summary>
    ''' Purple in both themes, so switching theme leaves it unchanged.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Purple"), PropertyConfig("Pivit Point", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Purple")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=Purple")>
    Public Property PivitPoint As New StyleFc(Color.Purple)

    ''' <summary>
    ''' Chocolate in both themes, so switching theme leaves it unchanged.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Chocolate"), PropertyConfig("Settlement Volatility Points", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Chocolate")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=Chocolate")>
    Public Property SettleVolPoints As New StyleFc(Color.Chocolate)

    ''' <summary>
    ''' Same colour pair as FloatedRefPrice.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Black"), PropertyConfig("Standard Deviation", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#808080")>
    Public Property StdDev As New StyleFc(Color.Black)

    ''' <summary>
    ''' #ff3399 in both themes, so switching theme leaves it unchanged.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=#ff3399"), PropertyConfig("Strike Selected", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=#ff3399")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#ff3399")>
    Public Property StrikeSelected As New StyleFc(ColorTranslator.FromHtml("#ff3399"))

    ''' <summary>
    ''' Same colour pair as FloatedRefPrice.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Black"), PropertyConfig("Theo Volatility Points", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#808080")>
    Public Property TheoVolPoints As New StyleFc(Color.Black)

    ''' <summary>
    ''' Higher and lower adjustments are told apart by colour: DarkBlue here against Maroon in the
    ''' next property, and #3366cc against #f4506e in Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=DarkBlue"), PropertyConfig("Volatility Adjustment Higher", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=DarkBlue")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#3366cc")>
    Public Property VolatilityAdjustmentHigher As New StyleFc(Color.DarkBlue)

    ''' <summary>
    ''' Counterpart of VolatilityAdjustmentHigher, on the red side.
    ''' </summary>
    <DefaultValue(GetType(StyleFc), "FontColor=Maroon"), PropertyConfig("Volatility Adjustment Lower", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleFc), "FontColor=Maroon")>
    <ThemeDefaultValue("Dark", GetType(StyleFc), "FontColor=#f4506e")>
    Public Property VolatilityAdjustmentLower As New StyleFc(Color.Maroon)

    ''' <summary>
    ''' Background only, Blue in both themes, and paired with VolHistogramBelow's Red.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=Blue"), PropertyConfig("Volatility Histogram Above", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=Blue")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=Blue")>
    Public Property VolHistogramAbove As New StyleBg(Color.Blue)

    ''' <summary>
    ''' Counterpart of VolHistogramAbove: Red in both themes.
    ''' </summary>
    <DefaultValue(GetType(StyleBg), "BackColor=Red"), PropertyConfig("Volatility Histogram Below", "<h4></h4><hr><p></p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBg), "BackColor=Red")>
    <ThemeDefaultValue("Dark", GetType(StyleBg), "BackColor=Red")>
    Public Property VolHistogramBelow As New StyleBg(Color.Red)

    ''' <summary>
    ''' Cornsilk with Black text in the empty theme. Dark switches to #434343 with grey text.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Cornsilk, FontColor=Black"), PropertyConfig("Bid, Offer and Edge", "<h4>Bid, Offer and Edge</h4><hr><p>The style used throughout the system for options Bid, Offer and Edge.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Cornsilk, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=#434343, FontColor=#808080")>
    Public Property BidOfferEdgeDisplay As New StyleBgFc(Color.Cornsilk, Color.Black)

    ''' <summary>
    ''' The position-equity styles from here to PositionEquityShockImpact each have identical theme
    ''' entries, so they keep the same light background and black text under Dark.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Plum, FontColor=Black"), PropertyConfig("Position Equity", "<h4>Position Equity</h4><hr><p>The style used to display position equity.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Plum, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=Plum, FontColor=Black")>
    Public Property PositionEquity As New StyleBgFc(Color.Plum, Color.Black)

    ''' <summary>
    ''' Orchid background, a deeper purple than PositionEquity's Plum.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=Orchid, FontColor=Black"), PropertyConfig("Position Equity Shock", "<h4>Position Equity Shock</h4><hr><p>The style used to display position equity shock.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=Orchid, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=Orchid, FontColor=Black")>
    Public Property PositionEquityShock As New StyleBgFc(Color.Orchid, Color.Black)

    ''' <summary>
    ''' PaleGreen background, the lightest of the three green change styles.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=PaleGreen, FontColor=Black"), PropertyConfig("Position Equity Change", "<h4>Position Equity Change</h4><hr><p>The style used to display position equity change.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=PaleGreen, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=PaleGreen, FontColor=Black")>
    Public Property PositionEquityChange As New StyleBgFc(Color.PaleGreen, Color.Black)

    ''' <summary>
    ''' MediumSpringGreen background, between the pale and lime greens used for the neighbouring
    ''' change styles.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=MediumSpringGreen, FontColor=Black"), PropertyConfig("Position Equity Shock Change", "<h4>Position Equity Shock Change</h4><hr><p>The style used to display position equity shock change.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=MediumSpringGreen, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=MediumSpringGreen, FontColor=Black")>
    Public Property PositionEquityShockChange As New StyleBgFc(Color.MediumSpringGreen, Color.Black)

    ''' <summary>
    ''' LimeGreen background, the strongest of the three greens.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=LimeGreen, FontColor=Black"), PropertyConfig("Position Equity Slide And Shock Change", "<h4>Position Equity Slide And Shock Change</h4><hr><p>The style used to display position equity slide and shock change.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=LimeGreen, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=LimeGreen, FontColor=Black")>
    Public Property PositionEquitySlideAndShockChange As New StyleBgFc(Color.LimeGreen, Color.Black)

    ''' <summary>
    ''' NavajoWhite background, set apart from the purple equity styles and the green change styles.
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=NavajoWhite, FontColor=Black"), PropertyConfig("Position Equity Shock Impact", "<h4>Position Equity Shock Impact</h4><hr><p>The style used to display position equity shock impact.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=NavajoWhite, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=NavajoWhite, FontColor=Black")>
    Public Property PositionEquityShockImpact As New StyleBgFc(Color.NavajoWhite, Color.Black)

    ''' <summary>
    ''' PowderBlue with Black text in both themes. The property is named PositionMargin, while the
    ''' display name is just "Margin".
    ''' </summary>
    <DefaultValue(GetType(StyleBgFc), "BackColor=PowderBlue, FontColor=Black"), PropertyConfig("Margin", "<h4>Margin</h4><hr><p>The style used to display margin.</p>", CustomGroup:="Options Pro")>
    <ThemeDefaultValue("", GetType(StyleBgFc), "BackColor=PowderBlue, FontColor=Black")>
    <ThemeDefaultValue("Dark", GetType(StyleBgFc), "BackColor=PowderBlue, FontColor=Black")>
    Public Property PositionMargin As New StyleBgFc(Color.PowderBlue, Color.Black)
#End Region

#Region "IConfigurable Interface"
    ''' <summary>
    ''' Returns a fixed string, so every ThemeStyles instance reports the same category.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display"
        End Get
    End Property

    ''' <summary>
    ''' The argument is never read, so the answer is False for any name, including Nothing. A
    ''' property that needs a different answer requires a name check here.
    ''' </summary>
    Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return False
    End Function

    ''' <summary>
    ''' Like FilterProperty, ignores its argument and gives the same answer, True, for every name.
    ''' </summary>
    Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Returns the GUID text fixed at construction, which stays stable for the life of the instance
    ''' and differs between instances.
    ''' </summary>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property

    ''' <summary>
    ''' Must stay in step with the name given to the Configurable attribute on the class, which is
    ''' also "Styles".
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Styles"
        End Get
    End Property
#End Region

End Class
