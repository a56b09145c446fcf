' Holds color and font settings in an older saved layout and converts them to and from a
' ThemeStyles object. LoadObsoleteSettings first fills the properties from an XML node through
' ConfigUtil. It then copies each value that differs from its property's initializer into the
' matching display entry of the styles. SaveObsoleteSettings runs the same mapping in reverse and
' then writes the properties back to the node. Short-named and long-named properties often feed
' the same style member, so the order of the copy steps decides which value ends up in the styles.
' The properties are the only state the two methods share.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration

''' <summary>
''' The class is handed to ConfigUtil as the object whose properties are restored and saved. The
''' PropertyConfig, DefaultValue and ThemeDefaultValue attributes on each property give its label,
''' group and defaults.
''' </summary>
<System.Obsolete("Support for previous saved settings.  Use APIPlus.ThemeColors.")>
<ConfigurableAttribute("Colors", "Colors")>
Public Class DisplaySettingsObsolete
    Implements IConfigurable

    Public Sub New()
        Dim props As System.Reflection.PropertyInfo() = Me.GetType().GetProperties()
    End Sub

    ''' <summary>
    ''' The identifier reported through IConfigurable comes from mConfigID. It stays the same for
    ''' the life of one instance and differs between instances.
    ''' </summary>
    Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
        Get
            Return mConfigID
        End Get
    End Property
    ''' <summary>
    ''' A fresh GUID string is made when the instance is created, and nothing in the class assigns
    ''' it again, so ObjectId stays stable across Load and Save calls on the same object.
    ''' </summary>
    Dim mConfigID As String = Guid.NewGuid.ToString()
    ''' <summary>
    ''' This fixed name matches the "Colors" given in the class-level ConfigurableAttribute.
    ''' </summary>
    Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
        Get
            Return "Colors"
        End Get
    End Property

    ''' <summary>
    ''' Always reports the "Display" category, whatever the instance holds.
    ''' </summary>
    Public ReadOnly Property Category As String Implements IConfigurable.Category
        Get
            Return "Display"
        End Get
    End Property

    ''' <summary>
    ''' Short-named property from the earliest layout. Its DefaultValue attribute and its
    ''' initializer both give Blue, and LoadObsoleteSettings compares against that same Blue to
    ''' decide whether a saved value is a customization.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PositiveValColor.")>
    <PropertyConfig("Positive Value - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "Blue")>
    Public Property Pos() As Color = Color.Blue

    ''' <summary>
    ''' Neg feeds NegativeDisplay.FontColor, and so does NegativeValColor further down. When both
    ''' hold non-default values, NegativeValColor wins in Load because it is applied later.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use NegativeValColor.")>
    <PropertyConfig("Negative Value", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "Red")>
    Public Property Neg() As Color = Color.Red

    ''' <summary>
    ''' The initializer FromArgb(164, 164, 164) is the same gray as the "#a4a4a4" DefaultValue,
    ''' since hex a4 is 164 for each channel.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use FinishedOrders.")>
    <PropertyConfig("Finished Orders - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "#a4a4a4")>
    Public Property FO() As Color = Color.FromArgb(164, 164, 164)

    ''' <summary>
    ''' Maps to BuyOrderDisplay.FontColor, a target shared with BuyOrderText. Save writes the same
    ''' style value into both properties.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BuyOrderText.")>
    <PropertyConfig("Buy Order Text - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "Blue")>
    Public Property BOT() As Color = Color.Blue

    ''' <summary>
    ''' Short form of InactiveMyBid. Both map to InactiveMyBidDisplay.BackColor, and White counts as
    ''' unchanged.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveMyBid.")>
    <PropertyConfig("Inactive My Bid - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "White")>
    Public Property IMB() As Color = Color.White

    ''' <summary>
    ''' Short form of InactiveMyOffer. Both map to InactiveMyOfferDisplay.BackColor, with White as
    ''' the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveMyOffer.")>
    <PropertyConfig("Inactive My Offer - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "White")>
    Public Property IMO() As Color = Color.White

    ''' <summary>
    ''' Short form of InactiveBid. Both map to InactiveBidDisplay.BackColor, with White as the
    ''' unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveBid.")>
    <PropertyConfig("Inactive Bid - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "White")>
    Public Property IB() As Color = Color.White

    ''' <summary>
    ''' Short form of InactiveOffer. Both map to InactiveOfferDisplay.BackColor, with White as the
    ''' unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveOffer.")>
    <PropertyConfig("Inactive Offer - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "White")>
    Public Property IO() As Color = Color.White

    ''' <summary>
    ''' Maps to SellOrderDisplay.FontColor together with SellOrderText. DarkRed is the value treated
    ''' as unchanged in both directions.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use SellOrderText.")>
    <PropertyConfig("Sell Order Text - Obsolete", "DarkRed", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "DarkRed")>
    Public Property SOT() As Color = Color.DarkRed

    ''' <summary>
    ''' Shares PitOfferDisplay.BackColor with PitOfferBackground, and LightPink is the untouched
    ''' value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PitOfferBackground.")>
    <PropertyConfig("Pit Mode Offer Background - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightPink")>
    Public Property PitOfferBkg() As Color = Color.LightPink

    ''' <summary>
    ''' The default is the system Control color rather than a fixed ARGB value, so the unchanged
    ''' value is whatever SystemColors.Control reports at run time. Only a different color is copied
    ''' to GridDisplay.BorderColor.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use GridCellBorder.")>
    <PropertyConfig("Grid Cell Border - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "Control")>
    Public Property GCB() As Color = SystemColors.Control

    ''' <summary>
    ''' Shares PitBidDisplay.BackColor with PitBidBackground, and LightBlue is the untouched value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PitBidBackground.")>
    <PropertyConfig("Pit Mode Bid Background - Obsolete", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property PitBidBkg() As Color = Color.LightBlue

    ''' <summary>
    ''' This feeds the alternate back color of BidDisplay, not its back color. "#6060ff" is
    ''' FromArgb(96, 96, 255), because hex 60 is 96 and ff is 255.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Bid.")>
    <PropertyConfig("Bid", "<h4>Bid</h4><hr><p>The primary Bid color used throughout the system.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "#6060ff")>
    Public Property Bid() As Color = Color.FromArgb(96, 96, 255)

    ''' <summary>
    ''' Feeds BidDisplay.BackColor, while Bid above goes to AlternateBackColor of the same style, so
    ''' the two never overwrite each other.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Bid.")>
    <PropertyConfig("Bid Background", "<h4>Bid Background</h4><hr><p>The Bid color used in the background throughout the system where prices are NOT present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property BidBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Feeds BidPriceDisplay.BackColor, with LightBlue as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Bid Price.")>
    <PropertyConfig("Bid Price Background", "<h4>Bid Price Background</h4><hr><p>The Bid color used in the background throughout the system where prices ARE present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property BidPriceBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Feeds BidVolumeDisplay.BackColor, with LightBlue as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Bid Volume.")>
    <PropertyConfig("Bid Volume Background", "<h4>Bid Volume Background</h4><hr><p>The Bid volume color used in the background throughout the system where prices ARE present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property BidVolumeBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Feeds OfferDisplay.AlternateBackColor. "#ff6060" is FromArgb(255, 96, 96).
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Offer.")>
    <PropertyConfig("Offer", "<h4>Offer</h4><hr><p>The primary Offer color used throughout the system.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "#ff6060")>
    Public Property Offer() As Color = Color.FromArgb(255, 96, 96)

    ''' <summary>
    ''' Feeds OfferDisplay.BackColor, alongside the alternate back color set from Offer.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Offer.")>
    <PropertyConfig("Offer Background", "<h4>Offer Background</h4><hr><p>The Offer color used in the background throughout the system where prices are NOT present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightPink")>
    Public Property OfferBackground() As Color = Color.LightPink

    ''' <summary>
    ''' Feeds OfferPriceDisplay.BackColor, with LightPink as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Offer Price.")>
    <PropertyConfig("Offer Price Background", "<h4>Offer Price Background</h4><hr><p>The Offer color used in the background throughout the system where prices ARE present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightPink")>
    Public Property OfferPriceBackground() As Color = Color.LightPink

    ''' <summary>
    ''' Feeds OfferVolumeDisplay.BackColor, with LightPink as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use Offer Volume.")>
    <PropertyConfig("Offer Volume Background", "<h4>Offer Volume Background</h4><hr><p>The Offer volume color used in the background throughout the system where prices ARE present.</p>", CustomGroup:="Obsolete"), DefaultValue(GetType(Color), "LightPink")>
    Public Property OfferVolumeBackground() As Color = Color.LightPink

    ''' <summary>
    ''' Carries ThemeDefaultValue entries for the "" theme and the "Dark" theme besides the plain
    ''' DefaultValue. Load and Save compare only against the initializer FromArgb(32, 32, 32), which
    ''' is "#202020". One value drives the font color of both BidDisplay and OfferDisplay.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BidDisplay and OfferDisplay.")>
    <PropertyConfig("Bid/Offer Text", "<h4>Bid/Offer Text</h4><hr><p>The color of bid/offer related text.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#202020"), ThemeDefaultValue("Dark", GetType(Color), "#d8d8d8"), DefaultValue(GetType(Color), "#202020")>
    Public Property BidOfferText() As Color = Color.FromArgb(32, 32, 32)

    ''' <summary>
    ''' Long-named counterpart of Pos. Its Load step comes after Pos's, so a non-default value here
    ''' replaces a non-default Pos in PositiveDisplay.FontColor. For example, Pos saved as Green and
    ''' PositiveValColor saved as Navy leave the font Navy.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PositiveDisplay.")>
    <PropertyConfig("Positive Value", "<h4>Positive Value</h4><hr><p>The color of positive values.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Blue"), ThemeDefaultValue("Dark", GetType(Color), "#366092"), DefaultValue(GetType(Color), "Blue")>
    Public Property PositiveValColor() As Color = Color.Blue

    ''' <summary>
    ''' Counterpart of Neg for NegativeDisplay.FontColor, applied after Neg in Load.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use NegativeDisplay.")>
    <PropertyConfig("Negative Value", "<h4>Negative Value</h4><hr><p>The color of negative values.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Red"), ThemeDefaultValue("Dark", GetType(Color), "#953734"), DefaultValue(GetType(Color), "Red")>
    Public Property NegativeValColor() As Color = Color.Red

    ''' <summary>
    ''' Feeds TradeDisplay.AlternateBackColor. "#608060" is FromArgb(96, 128, 96), because hex 80 is
    ''' 128.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TradeDisplay.")>
    <PropertyConfig("Last Trade", "<h4>Last Trade</h4><hr><p>Last trade color.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#608060"), ThemeDefaultValue("Dark", GetType(Color), "#608060"), DefaultValue(GetType(Color), "#608060")>
    Public Property Trade() As Color = Color.FromArgb(96, 128, 96)

    ''' <summary>
    ''' Feeds TradeDisplay.BackColor, with DarkSeaGreen as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TradeDisplay.")>
    <PropertyConfig("Last Trade Background", "<h4>Last Trade Background</h4><hr><p>Last trade background color.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "DarkSeaGreen"), ThemeDefaultValue("Dark", GetType(Color), "#4f6128"), DefaultValue(GetType(Color), "DarkSeaGreen")>
    Public Property TradeBackground() As Color = Color.DarkSeaGreen

    ''' <summary>
    ''' Feeds SettlementDisplay.BackColor, with Yellow as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use SettlementDisplay.")>
    <PropertyConfig("Settlement", "<h4>Settlement</h4><hr><p>Settlement price color.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Yellow"), ThemeDefaultValue("Dark", GetType(Color), "#938953"), DefaultValue(GetType(Color), "Yellow")>
    Public Property Settlement() As Color = Color.Yellow

    ''' <summary>
    ''' Load and Save treat the Black initializer as the unchanged value for
    ''' SettlementDisplay.FontColor.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use SettlementDisplay.")>
    <PropertyConfig("Settlement Text", "<h4>Settlement Text</h4><hr><p>The color of settlement related text.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Black"), ThemeDefaultValue("Dark", GetType(Color), "#d8d8d8"), DefaultValue(GetType(Color), "#202020")>
    Public Property SettlementText() As Color = Color.Black

    ''' <summary>
    ''' Feeds HighDisplay.FontColor, with Blue as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use HighDisplay.")>
    <PropertyConfig("High", "<h4>High</h4><hr><p>High price color.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Blue"), ThemeDefaultValue("Dark", GetType(Color), "#548dd4"), DefaultValue(GetType(Color), "Blue")>
    Public Property High() As Color = Color.Blue

    ''' <summary>
    ''' Feeds LowDisplay.FontColor, with Red as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use LowDisplay.")>
    <PropertyConfig("Low", "<h4>Low</h4><hr><p>Low price color.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Red"), ThemeDefaultValue("Dark", GetType(Color), "#d99694"), DefaultValue(GetType(Color), "Red")>
    Public Property Low() As Color = Color.Red

    ''' <summary>
    ''' One value serves two styles. Load writes it to the back color of both HighDisplay and
    ''' LowDisplay, while Save reads it back from HighDisplay only.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use HighDisplay and LowDisplay.")>
    <PropertyConfig("High/Low Background", "<h4>High/Low Background</h4><hr><p>The background color used behind the high and low price.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "White"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "White")>
    Public Property HighLowBackground() As Color = Color.White

    ''' <summary>
    ''' Long-named counterpart of FO. It is applied after FO in Load, so it wins when both differ
    ''' from the gray 164, 164, 164.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use FinishedOrderDisplay.")>
    <PropertyConfig("Finished Orders", "<h4>Finished Orders</h4><hr><p>The background color of finished orders.  Shade Finished orders must be enabled.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#a4a4a4"), ThemeDefaultValue("Dark", GetType(Color), "#a4a4a4"), DefaultValue(GetType(Color), "#a4a4a4")>
    Public Property FinishedOrders() As Color = Color.FromArgb(164, 164, 164)

    ''' <summary>
    ''' Counterpart of BOT for BuyOrderDisplay.FontColor, applied after BOT in Load.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BuyOrderDisplay.")>
    <PropertyConfig("Buy Order Text", "<h4>Buy Order Text</h4><hr><p>The color of buy orders in the Order Book.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Blue"), ThemeDefaultValue("Dark", GetType(Color), "#0080ff"), DefaultValue(GetType(Color), "Blue")>
    Public Property BuyOrderText() As Color = Color.Blue

    ''' <summary>
    ''' Counterpart of SOT for SellOrderDisplay.FontColor, applied after SOT in Load.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use SellOrderDisplay.")>
    <PropertyConfig("Sell Order Text", "<h4>Sell Order Text</h4><hr><p>The color of sell orders in the Order Book.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "DarkRed"), ThemeDefaultValue("Dark", GetType(Color), "#e44c4e"), DefaultValue(GetType(Color), "DarkRed")>
    Public Property SellOrderText() As Color = Color.DarkRed

    ''' <summary>
    ''' Feeds TimeActDisplay.BackColor. "#f3e7c5" is FromArgb(243, 231, 197).
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TimeActDisplay.")>
    <PropertyConfig("Time Activation", "<h4>Time Activation</h4><hr><p>Background color in the time activation grid.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#f3e7c5"), ThemeDefaultValue("Dark", GetType(Color), "#333333"), DefaultValue(GetType(Color), "#f3e7c5")>
    Public Property TimeAct() As Color = Color.FromArgb(243, 231, 197)

    ''' <summary>
    ''' Feeds TimeActDisplay.AlternateBackColor. "#e1c56f" is FromArgb(225, 197, 111).
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TimeActDisplay.")>
    <PropertyConfig("Time Activation Alternate", "<h4>Time Activation Alternate</h4><hr><p>Alternate background color in the time activation grid.</p>.", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#e1c56f"), ThemeDefaultValue("Dark", GetType(Color), "#202020"), DefaultValue(GetType(Color), "#e1c56f")>
    Public Property TimeActAlt() As Color = Color.FromArgb(225, 197, 111)

    ''' <summary>
    ''' Feeds TradeDisplay.FontColor, with FromArgb(32, 32, 32) as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TradeDisplay.")>
    <PropertyConfig("Last Trade Text", "<h4>Last Trade Text</h4><hr><p>The color of last trade related text.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#202020"), ThemeDefaultValue("Dark", GetType(Color), "#d8d8d8"), DefaultValue(GetType(Color), "#202020")>
    Public Property TradeText() As Color = Color.FromArgb(32, 32, 32)

    ''' <summary>
    ''' Feeds PriceDisplay.BackColor, and the code treats the LightBlue initializer as the unchanged
    ''' value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BidCountDisplay.")>
    <PropertyConfig("Price Background", "<h4>Price Background</h4><hr><p>The price color used throughout the system.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "Control"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "Control")>
    Public Property PriceBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Starts from the same 96, 96, 255 as Bid but targets BidCountDisplay.AlternateBackColor, so
    ''' the two never collide.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BidCountDisplay.")>
    <PropertyConfig("Bid Count", "<h4>Bid Count</h4><hr><p>The color used in the display of the bid count.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#6060ff"), ThemeDefaultValue("Dark", GetType(Color), "#366092"), DefaultValue(GetType(Color), "#6060ff")>
    Public Property BidCount() As Color = Color.FromArgb(96, 96, 255)

    ''' <summary>
    ''' Feeds BidCountDisplay.BackColor, with LightBlue as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use BidCountDisplay.")>
    <PropertyConfig("Bid Count Background", "<h4>Bid Count Background</h4><hr><p>The color used in the display of the bid count background.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "LightBlue"), ThemeDefaultValue("Dark", GetType(Color), "#7f7f7f"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property BidCountBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Feeds OfferCountDisplay.AlternateBackColor, starting from the same 255, 96, 96 as Offer.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use OfferCountDisplay.")>
    <PropertyConfig("Offer Count", "<h4>Offer Count</h4><hr><p>The color used in the display of the offer count.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#ff6060"), ThemeDefaultValue("Dark", GetType(Color), "#953734"), DefaultValue(GetType(Color), "#ff6060")>
    Public Property OfferCount() As Color = Color.FromArgb(255, 96, 96)

    ''' <summary>
    ''' Feeds OfferCountDisplay.BackColor, with LightPink as the unchanged value.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use OfferCountDisplay.")>
    <PropertyConfig("Offer Count Background", "<h4>Offer Count Background</h4><hr><p>The color used in the display of the offer count background.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "LightPink"), ThemeDefaultValue("Dark", GetType(Color), "#7f7f7f"), DefaultValue(GetType(Color), "LightPink")>
    Public Property OfferCountBackground() As Color = Color.LightPink

    ''' <summary>
    ''' Applied after IMB in Load, so it takes precedence when both are customized.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveMyBidDisplay.")>
    <PropertyConfig("Inactive My Bid", "<h4>Inactive My Bid</h4><hr><p>The background color of the inactive area of the My Bid column.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "White"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "White")>
    Public Property InactiveMyBid() As Color = Color.White

    ''' <summary>
    ''' Applied after IMO in Load, so it takes precedence when both are customized.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveMyOfferDisplay.")>
    <PropertyConfig("Inactive My Offer", "<h4>Inactive My Offer</h4><hr><p>The background color of the inactive area of the My Offer column.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "White"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "White")>
    Public Property InactiveMyOffer() As Color = Color.White

    ''' <summary>
    ''' Applied after IB in Load, so it takes precedence when both are customized.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveBidDisplay.")>
    <PropertyConfig("Inactive Bid", "<h4>Inactive Bid</h4><hr><p>The background color of the inactive area of the Bid column.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "White"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "White")>
    Public Property InactiveBid() As Color = Color.White

    ''' <summary>
    ''' Applied after IO in Load, so it takes precedence when both are customized.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use InactiveOfferDisplay.")>
    <PropertyConfig("Inactive Offer", "<h4>Inactive Offer</h4><hr><p>The background color of the inactive area of the Offer column.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "White"), ThemeDefaultValue("Dark", GetType(Color), "#000000"), DefaultValue(GetType(Color), "White")>
    Public Property InactiveOffer() As Color = Color.White

    ''' <summary>
    ''' Applied after PitBidBkg in Load, so it takes precedence for PitBidDisplay.BackColor.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PitBidDisplay.")>
    <PropertyConfig("Pit Mode Bid Background", "<h4>Pit Mode Bid Background</h4><hr><p>The bid column background color to display when the ladder is in pit mode.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "LightBlue"), ThemeDefaultValue("Dark", GetType(Color), "LightBlue"), DefaultValue(GetType(Color), "LightBlue")>
    Public Property PitBidBackground() As Color = Color.LightBlue

    ''' <summary>
    ''' Applied after PitOfferBkg in Load, so it takes precedence for PitOfferDisplay.BackColor.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use PitOfferDisplay.")>
    <PropertyConfig("Pit Mode Offer Background", "<h4>Pit Mode Offer Background</h4><hr><p>The offer column background color to display when the ladder is in pit mode.</p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "LightPink"), ThemeDefaultValue("Dark", GetType(Color), "LightPink"), DefaultValue(GetType(Color), "LightPink")>
    Public Property PitOfferBackground() As Color = Color.LightPink

    ''' <summary>
    ''' Feeds SplitterDisplay.BackColor. "#e4e2de" is FromArgb(228, 226, 222).
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use SplitterDisplay.")>
    <PropertyConfig("Splitter", "<h4>Splitter Background</h4><hr><p></p>", CustomGroup:="Obsolete"), ThemeDefaultValue("", GetType(Color), "#e4e2de"), ThemeDefaultValue("Dark", GetType(Color), "#333333"), DefaultValue(GetType(Color), "#e4e2de")>
    Public Property FlatStyleSplitterBackcolor() As Color = Color.FromArgb(228, 226, 222)

    ''' <summary>
    ''' Edited through the "CommitOnlyNumSpin" editor in whole steps of 1 between 6 and 20. Unlike
    ''' the other properties it has no DefaultValue attribute, and 10 is the size Load and Save
    ''' treat as unchanged.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  TabDisplay.")>
    <PropertyConfig("Tab Font Size", "<h4>Tab Font Size</h4><hr><p>The font size of window tab strips.</p>", CustomEditor:="CommitOnlyNumSpin", DisplayDecimals:=0, MaxValue:=20, MinValue:=6, CustomGroup:="General", ValueIncrement:=1)>
    Public Property TabFont() As Integer = 10

    ''' <summary>
    ''' Size 10 counts as unchanged. Any other value, such as 12, becomes GridDisplay.FontSize on
    ''' Load.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use GridDisplay.")>
    <PropertyConfig("Grid Font Size - Obsolete", CustomGroup:="General"), DefaultValue(10)>
    Public Property GridFont() As Integer = 10

    ''' <summary>
    ''' Only True carries meaning. Load makes the tab font bold when it is True and leaves the
    ''' style's font style alone when it is False.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use TabDisplay.")>
    <PropertyConfig("Tab Font Bold - Obsolete", CustomGroup:="General"), DefaultValue(False)>
    Public Property TFB() As Boolean = False

    ''' <summary>
    ''' Only True carries meaning. Load makes the grid font bold when it is True and leaves the
    ''' style alone when it is False.
    ''' </summary>
    <Obsolete("Support for previous saved settings.  Use GridDisplay.")>
    <PropertyConfig("Grid Font Bold - Obsolete", CustomGroup:="General"), DefaultValue(False)>
    Public Property GFB() As Boolean = False

    ''' <summary>
    ''' Answers True for every property name, including the obsolete ones, and does not look at the
    ''' argument.
    ''' </summary>
    Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
        Return True
    End Function
    ''' <summary>
    ''' Likewise answers True for any name passed in.
    ''' </summary>
    Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
        Return True
    End Function

    ''' <summary>
    ''' Restores the properties from poNode, then overlays each customized value onto styles. A
    ''' value equal to its initializer is skipped, so the style keeps whatever it already held.
    ''' Steps run top to bottom, and where two properties target the same style member the later,
    ''' long-named one wins. Nothing in styles is reset: a False flag or a default color never
    ''' clears an existing value.
    ''' </summary>
    Public Sub LoadObsoleteSettings(poNode As Xml.XmlNode, styles As ThemeStyles)

        ' This must run first, because every comparison below reads the values restored here. A
        ' property this call does not set keeps its initializer and is then skipped as unchanged.
        ConfigUtil.RestoreConfigSettings(Me, poNode, False, ConfigContext.Default)

        ' The font settings touch only GridDisplay and TabDisplay, which no color step below
        ' writes.
        If GridFont <> 10 Then
            styles.GridDisplay.FontSize = GridFont
        End If
        ' Bold is set here but never cleared.
        If GFB = True Then
            styles.GridDisplay.FontStyle = FontStyle.Bold
        End If
        ' The test is against SystemColors.Control, matching the initializer, so an unsaved GCB
        ' leaves BorderColor alone.
        If GCB <> SystemColors.Control Then
            styles.GridDisplay.BorderColor = GCB
        End If

        ' Size 10 counts as unchanged. A restored 14, for example, becomes the tab strip font
        ' size.
        If TabFont <> 10 Then
            styles.TabDisplay.FontSize = TabFont
        End If
        If TFB = True Then
            styles.TabDisplay.FontStyle = FontStyle.Bold
        End If

        ' The short-named block runs before the long-named block. That order matters for the pairs
        ' sharing a target: Pos, Neg, FO, BOT and SOT with their long names, the four inactive
        ' pairs, and both pit pairs.
        If Pos <> Color.Blue Then
            styles.PositiveDisplay.FontColor = Pos
        End If
        If Neg <> Color.Red Then
            styles.NegativeDisplay.FontColor = Neg
        End If
        ' Compares against the same gray as the initializer, FromArgb(164, 164, 164).
        If FO <> Color.FromArgb(164, 164, 164) Then
            styles.FinishedOrdersDisplay.BackColor = FO
        End If
        If BOT <> Color.Blue Then
            styles.BuyOrderDisplay.FontColor = BOT
        End If
        If IMB <> Color.White Then
            styles.InactiveMyBidDisplay.BackColor = IMB
        End If
        If IMO <> Color.White Then
            styles.InactiveMyOfferDisplay.BackColor = IMO
        End If
        If IB <> Color.White Then
            styles.InactiveBidDisplay.BackColor = IB
        End If
        If IO <> Color.White Then
            styles.InactiveOfferDisplay.BackColor = IO
        End If
        If SOT <> Color.DarkRed Then
            styles.SellOrderDisplay.FontColor = SOT
        End If
        If PitOfferBkg <> Color.LightPink Then
            styles.PitOfferDisplay.BackColor = PitOfferBkg
        End If
        If PitBidBkg <> Color.LightBlue Then
            styles.PitBidDisplay.BackColor = PitBidBkg
        End If
        ' Bid goes to AlternateBackColor here, while BidBackground in the next step goes to
        ' BackColor.
        If Bid <> Color.FromArgb(96, 96, 255) Then
            styles.BidDisplay.AlternateBackColor = Bid
        End If
        If BidBackground <> Color.LightBlue Then
            styles.BidDisplay.BackColor = BidBackground
        End If
        If BidPriceBackground <> Color.LightBlue Then
            styles.BidPriceDisplay.BackColor = BidPriceBackground
        End If
        If BidVolumeBackground <> Color.LightBlue Then
            styles.BidVolumeDisplay.BackColor = BidVolumeBackground
        End If
        ' Offer follows the same split as Bid: alternate back color here, and back color from
        ' OfferBackground next.
        If Offer <> Color.FromArgb(255, 96, 96) Then
            styles.OfferDisplay.AlternateBackColor = Offer
        End If
        If OfferBackground <> Color.LightPink Then
            styles.OfferDisplay.BackColor = OfferBackground
        End If
        If OfferPriceBackground <> Color.LightPink Then
            styles.OfferPriceDisplay.BackColor = OfferPriceBackground
        End If
        If OfferVolumeBackground <> Color.LightPink Then
            styles.OfferVolumeDisplay.BackColor = OfferVolumeBackground
        End If
        ' Both the bid and the offer font color take the single BidOfferText value.
        If BidOfferText <> Color.FromArgb(32, 32, 32) Then
            styles.BidDisplay.FontColor = BidOfferText
            styles.OfferDisplay.FontColor = BidOfferText
        End If
        ' This runs after the Pos step, so a customized PositiveValColor overrides a customized
        ' Pos. For example, Pos = Green with PositiveValColor = Blue leaves Green, because Blue
        ' counts as unchanged and is skipped.
        If PositiveValColor <> Color.Blue Then
            styles.PositiveDisplay.FontColor = PositiveValColor
        End If
        ' This follows the Neg step. A NegativeValColor of Red is skipped and leaves any Neg color
        ' in place.
        If NegativeValColor <> Color.Red Then
            styles.NegativeDisplay.FontColor = NegativeValColor
        End If
        ' Trade fills the alternate back color, while TradeBackground and TradeText below fill the
        ' back and font colors of the same style.
        If Trade <> Color.FromArgb(96, 128, 96) Then
            styles.TradeDisplay.AlternateBackColor = Me.Trade
        End If
        If TradeBackground <> Color.DarkSeaGreen Then
            styles.TradeDisplay.BackColor = TradeBackground
        End If
        If TradeText <> Color.FromArgb(32, 32, 32) Then
            styles.TradeDisplay.FontColor = TradeText
        End If
        If Settlement <> Color.Yellow Then
            styles.SettlementDisplay.BackColor = Settlement
        End If
        If SettlementText <> Color.Black Then
            styles.SettlementDisplay.FontColor = SettlementText
        End If
        If High <> Color.Blue Then
            styles.HighDisplay.FontColor = High
        End If
        If Low <> Color.Red Then
            styles.LowDisplay.FontColor = Low
        End If
        ' One background value is written to both the high and the low style.
        If HighLowBackground <> Color.White Then
            styles.HighDisplay.BackColor = HighLowBackground
            styles.LowDisplay.BackColor = HighLowBackground
        End If
        ' This follows the FO step, so a customized FinishedOrders replaces a customized FO.
        If FinishedOrders <> Color.FromArgb(164, 164, 164) Then
            styles.FinishedOrdersDisplay.BackColor = FinishedOrders
        End If
        If BuyOrderText <> Color.Blue Then
            styles.BuyOrderDisplay.FontColor = BuyOrderText
        End If
        If SellOrderText <> Color.DarkRed Then
            styles.SellOrderDisplay.FontColor = SellOrderText
        End If
        ' TimeAct and TimeActAlt fill the two back colors of the time-activation style, each with
        ' its own unchanged value.
        If TimeAct <> Color.FromArgb(243, 231, 197) Then
            styles.TimeActDisplay.BackColor = TimeAct
        End If
        If TimeActAlt <> Color.FromArgb(225, 197, 111) Then
            styles.TimeActDisplay.AlternateBackColor = TimeActAlt
        End If
        ' The comparison uses LightBlue, the initializer of PriceBackground.
        If PriceBackground <> Color.LightBlue Then
            styles.PriceDisplay.BackColor = PriceBackground
        End If
        ' Same base color as Bid, but the target is BidCountDisplay.
        If BidCount <> Color.FromArgb(96, 96, 255) Then
            styles.BidCountDisplay.AlternateBackColor = BidCount
        End If
        If BidCountBackground <> Color.LightBlue Then
            styles.BidCountDisplay.BackColor = BidCountBackground
        End If
        If OfferCount <> Color.FromArgb(255, 96, 96) Then
            styles.OfferCountDisplay.AlternateBackColor = OfferCount
        End If
        If OfferCountBackground <> Color.LightPink Then
            styles.OfferCountDisplay.BackColor = OfferCountBackground
        End If
        ' The four inactive steps here follow IMB, IMO, IB and IO above and take precedence over
        ' them.
        If InactiveMyBid <> Color.White Then
            styles.InactiveMyBidDisplay.BackColor = InactiveMyBid
        End If
        If InactiveMyOffer <> Color.White Then
            styles.InactiveMyOfferDisplay.BackColor = InactiveMyOffer
        End If
        If InactiveBid <> Color.White Then
            styles.InactiveBidDisplay.BackColor = InactiveBid
        End If
        If InactiveOffer <> Color.White Then
            styles.InactiveOfferDisplay.BackColor = InactiveOffer
        End If
        ' This follows the PitBidBkg step, so the long-named pit color wins when both are
        ' customized.
        If PitBidBackground <> Color.LightBlue Then
            styles.PitBidDisplay.BackColor = PitBidBackground
        End If
        If PitOfferBackground <> Color.LightPink Then
            styles.PitOfferDisplay.BackColor = PitOfferBackground
        End If
        ' The last step. The splitter color has no short-named counterpart.
        If FlatStyleSplitterBackcolor <> Color.FromArgb(228, 226, 222) Then
            styles.SplitterDisplay.BackColor = FlatStyleSplitterBackcolor
        End If

    End Sub

    ''' <summary>
    ''' Mirrors the Load mapping in reverse: each style value that differs from the property's
    ''' initializer is copied into the property, and then all properties are written to poNode. A
    ''' style value equal to the default does not reset the property, so a value loaded earlier
    ''' stays in place and is saved again. Each short/long pair receives the same style value, so
    ''' either one reproduces the same style on a later Load.
    ''' </summary>
    Public Sub SaveObsoleteSettings(poNode As Xml.XmlNode, styles As ThemeStyles)

        ' Size 10 counts as unchanged, matching the check in Load.
        If styles.GridDisplay.FontSize <> 10 Then
            GridFont = styles.GridDisplay.FontSize
        End If
        ' Only the bold case is recorded. A regular font style leaves GFB as it was.
        If styles.GridDisplay.FontStyle = FontStyle.Bold Then
            GFB = True
        End If
        If styles.GridDisplay.BorderColor <> SystemColors.Control Then
            GCB = styles.GridDisplay.BorderColor
        End If

        ' Same rule as the grid font size: only a size other than 10 is stored.
        If styles.TabDisplay.FontSize <> 10 Then
            TabFont = styles.TabDisplay.FontSize
        End If
        ' Only the bold case is recorded. A regular tab font leaves TFB as it was.
        If styles.TabDisplay.FontStyle = FontStyle.Bold Then
            TFB = True
        End If

        ' Pos and, further down, PositiveValColor both read PositiveDisplay.FontColor, so the two
        ' end up holding the same color whenever it is not Blue.
        If styles.PositiveDisplay.FontColor <> Color.Blue Then
            Pos = styles.PositiveDisplay.FontColor
        End If
        If styles.NegativeDisplay.FontColor <> Color.Red Then
            Neg = styles.NegativeDisplay.FontColor
        End If
        ' FO and FinishedOrders both read FinishedOrdersDisplay.BackColor, so they stay equal
        ' whenever the color is customized.
        If styles.FinishedOrdersDisplay.BackColor <> Color.FromArgb(164, 164, 164) Then
            FO = styles.FinishedOrdersDisplay.BackColor
        End If
        If styles.BuyOrderDisplay.FontColor <> Color.Blue Then
            BOT = styles.BuyOrderDisplay.FontColor
        End If
        If styles.InactiveMyBidDisplay.BackColor <> Color.White Then
            IMB = styles.InactiveMyBidDisplay.BackColor
        End If
        If styles.InactiveMyOfferDisplay.BackColor <> Color.White Then
            IMO = styles.InactiveMyOfferDisplay.BackColor
        End If
        If styles.InactiveBidDisplay.BackColor <> Color.White Then
            IB = styles.InactiveBidDisplay.BackColor
        End If
        If styles.InactiveOfferDisplay.BackColor <> Color.White Then
            IO = styles.InactiveOfferDisplay.BackColor
        End If
        If styles.SellOrderDisplay.FontColor <> Color.DarkRed Then
            SOT = styles.SellOrderDisplay.FontColor
        End If
        If styles.PitOfferDisplay.BackColor <> Color.LightPink Then
            PitOfferBkg = styles.PitOfferDisplay.BackColor
        End If
        If styles.PitBidDisplay.BackColor <> Color.LightBlue Then
            PitBidBkg = styles.PitBidDisplay.BackColor
        End If
        ' Bid takes the alternate back color, mirroring where Load put it.
        If styles.BidDisplay.AlternateBackColor <> Color.FromArgb(96, 96, 255) Then
            Bid = styles.BidDisplay.AlternateBackColor
        End If
        If styles.BidDisplay.BackColor <> Color.LightBlue Then
            BidBackground = styles.BidDisplay.BackColor
        End If
        If styles.BidPriceDisplay.BackColor <> Color.LightBlue Then
            BidPriceBackground = styles.BidPriceDisplay.BackColor
        End If
        If styles.BidVolumeDisplay.BackColor <> Color.LightBlue Then
            BidVolumeBackground = styles.BidVolumeDisplay.BackColor
        End If
        If styles.OfferDisplay.AlternateBackColor <> Color.FromArgb(255, 96, 96) Then
            Offer = styles.OfferDisplay.AlternateBackColor
        End If
        If styles.OfferDisplay.BackColor <> Color.LightPink Then
            OfferBackground = styles.OfferDisplay.BackColor
        End If
        If styles.OfferPriceDisplay.BackColor <> Color.LightPink Then
            OfferPriceBackground = styles.OfferPriceDisplay.BackColor
        End If
        If styles.OfferVolumeDisplay.BackColor <> Color.LightPink Then
            OfferVolumeBackground = styles.OfferVolumeDisplay.BackColor
        End If
        ' Read from BidDisplay only. OfferDisplay.FontColor is not consulted when saving this
        ' shared value.
        If styles.BidDisplay.FontColor <> Color.FromArgb(32, 32, 32) Then
            BidOfferText = styles.BidDisplay.FontColor
        End If
        If styles.PositiveDisplay.FontColor <> Color.Blue Then
            PositiveValColor = styles.PositiveDisplay.FontColor
        End If
        If styles.NegativeDisplay.FontColor <> Color.Red Then
            NegativeValColor = styles.NegativeDisplay.FontColor
        End If
        ' Trade takes the alternate back color of TradeDisplay, matching the Load step.
        If styles.TradeDisplay.AlternateBackColor <> Color.FromArgb(96, 128, 96) Then
            Trade = styles.TradeDisplay.AlternateBackColor
        End If
        If styles.TradeDisplay.BackColor <> Color.DarkSeaGreen Then
            TradeBackground = styles.TradeDisplay.BackColor
        End If
        If styles.TradeDisplay.FontColor <> Color.FromArgb(32, 32, 32) Then
            TradeText = styles.TradeDisplay.FontColor
        End If
        If styles.SettlementDisplay.BackColor <> Color.Yellow Then
            Settlement = styles.SettlementDisplay.BackColor
        End If
        If styles.SettlementDisplay.FontColor <> Color.Black Then
            SettlementText = styles.SettlementDisplay.FontColor
        End If
        If styles.HighDisplay.FontColor <> Color.Blue Then
            High = styles.HighDisplay.FontColor
        End If
        If styles.LowDisplay.FontColor <> Color.Red Then
            Low = styles.LowDisplay.FontColor
        End If
        ' HighLowBackground is taken from HighDisplay alone. LowDisplay.BackColor is not read.
        If styles.HighDisplay.BackColor <> Color.White Then
            HighLowBackground = styles.HighDisplay.BackColor
        End If
        If styles.FinishedOrdersDisplay.BackColor <> Color.FromArgb(164, 164, 164) Then
            FinishedOrders = styles.FinishedOrdersDisplay.BackColor
        End If
        If styles.BuyOrderDisplay.FontColor <> Color.Blue Then
            BuyOrderText = styles.BuyOrderDisplay.FontColor
        End If
        If styles.SellOrderDisplay.FontColor <> Color.DarkRed Then
            SellOrderText = styles.SellOrderDisplay.FontColor
        End If
        If styles.TimeActDisplay.BackColor <> Color.FromArgb(243, 231, 197) Then
            TimeAct = styles.TimeActDisplay.BackColor
        End If
        If styles.TimeActDisplay.AlternateBackColor <> Color.FromArgb(225, 197, 111) Then
            TimeActAlt = styles.TimeActDisplay.AlternateBackColor
        End If
        ' The unchanged value is LightBlue, the same value Load tests against.
        If styles.PriceDisplay.BackColor <> Color.LightBlue Then
            PriceBackground = styles.PriceDisplay.BackColor
        End If
        If styles.BidCountDisplay.AlternateBackColor <> Color.FromArgb(96, 96, 255) Then
            BidCount = styles.BidCountDisplay.AlternateBackColor
        End If
        If styles.BidCountDisplay.BackColor <> Color.LightBlue Then
            BidCountBackground = styles.BidCountDisplay.BackColor
        End If
        If styles.OfferCountDisplay.AlternateBackColor <> Color.FromArgb(255, 96, 96) Then
            OfferCount = styles.OfferCountDisplay.AlternateBackColor
        End If
        If styles.OfferCountDisplay.BackColor <> Color.LightPink Then
            OfferCountBackground = styles.OfferCountDisplay.BackColor
        End If
        ' The long-named inactive properties read the same style values as IMB, IMO, IB and IO
        ' above.
        If styles.InactiveMyBidDisplay.BackColor <> Color.White Then
            InactiveMyBid = styles.InactiveMyBidDisplay.BackColor
        End If
        If styles.InactiveMyOfferDisplay.BackColor <> Color.White Then
            InactiveMyOffer = styles.InactiveMyOfferDisplay.BackColor
        End If
        If styles.InactiveBidDisplay.BackColor <> Color.White Then
            InactiveBid = styles.InactiveBidDisplay.BackColor
        End If
        If styles.InactiveOfferDisplay.BackColor <> Color.White Then
            InactiveOffer = styles.InactiveOfferDisplay.BackColor
        End If
        ' The pit properties read the same styles as PitBidBkg and PitOfferBkg, so each pair
        ' receives one color.
        If styles.PitBidDisplay.BackColor <> Color.LightBlue Then
            PitBidBackground = styles.PitBidDisplay.BackColor
        End If
        If styles.PitOfferDisplay.BackColor <> Color.LightPink Then
            PitOfferBackground = styles.PitOfferDisplay.BackColor
        End If
        If styles.SplitterDisplay.BackColor <> Color.FromArgb(228, 226, 222) Then
            FlatStyleSplitterBackcolor = styles.SplitterDisplay.BackColor
        End If

        ' This runs last so the node receives the values copied above, together with any values
        ' left from a previous Load.
        ConfigUtil.SaveConfigSettings(Me, poNode, False, False, ConfigContext.Default, True)

    End Sub

End Class
