' Declares two settings objects that the configuration framework reaches through IConfigurable and
' the Configurable/PropertyConfig attributes: one for the Quote Board window and one for the
' global RTD options. Each class answers the framework's queries with fixed values: a dotted
' Category string, a display name, a GUID id made per instance, every property enabled, and a
' filter that flags at most one property. In QuoteBoardSettings the order-confirmation choice is
' stored once in TradeConfirmations. TradeConfirmationsDisplay shows that choice, translating both
' ways between the two enums. RTDSettings keeps its price display on the instance but passes the
' RTD server switch straight through to GlobalCore.Host.
Imports System.ComponentModel
Imports T4.T4Definitions.Enumerators
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config

    <Configurable("Quote Board Settings")>
    Public Class QuoteBoardSettings
        Implements IConfigurable

#Region " Submission "
        ''' <summary>
        ''' Each Hide* flag starts False, matching its DefaultValue, so by default the Flatten, Pull
        ''' and Reverse items are all kept.
        ''' </summary>
        <PropertyConfig("Hide Flatten Menu", "<h4>Hide Flatten Menu</h4><hr>" & _
                        "<p>Eliminate the Flatten menu item from the Quote Board right click menu.  " & _
                        "Check this option if you are concerned you may accidentally click Flatten.</p>", _
                        CustomGroup:="Submission"), DefaultValue(False)>
        Public Property HideFlattenMenu As Boolean = False

        <PropertyConfig("Hide Pull Menu", "<h4>Hide Pull Menu</h4><hr>" & _
                         "<p>Eliminate the Pull menu item from the Quote Board right click menu.  " & _
                         "Check this option if you are concerned you may accidentally click Pull.</p>", _
                         CustomGroup:="Submission"), DefaultValue(False)>
        Public Property HidePullMenu As Boolean = False

        <PropertyConfig("Hide Reverse Menu", "<h4>Hide Reverse Menu</h4><hr>" & _
                         "<p>Eliminate the Reverse menu item from the Quote Board right click menu.  " & _
                         "Check this option if you are concerned you may accidentally click Reverse.</p>", _
                         CustomGroup:="Submission"), DefaultValue(False)>
        Public Property HideReverseMenu As Boolean = False

        <PropertyConfig("Reverse Hit / Join", "<h4>Reverse Buy/Sell</h4><hr>" & _
                        "<p>False: hit price and join volume.  " & _
                        "True: join price and hit volume.</p>", _
                        CustomGroup:="Submission"), DefaultValue(False)>
        Public Property ReverseHitJoin As Boolean = False

        ''' <summary>
        ''' Stores the confirmation mode as the raw TradeConfirm value. The initializer and
        ''' DefaultValue both use -1, which matches none of the three named cases below, so
        ''' TradeConfirmationsDisplay reports it as Undefined.
        ''' </summary>
        <PropertyConfig("Order Confirmation", "", CustomGroup:="Submission"), DefaultValue(GetType(TradeConfirm), "-1")>
        Public Property TradeConfirmations As TradeConfirm = -1

        ''' <summary>
        ''' Editable face of TradeConfirmations, sharing its caption and typed as the
        ''' DefaultSettings enum whose Description attributes give readable names. It has no storage
        ''' of its own and is marked Restorable:=False, so the value lives only in
        ''' TradeConfirmations.
        ''' </summary>
        <PropertyConfig("Order Confirmation", "<h4>Order Confirmation</h4><hr>" & _
                     "<p>Provides confirmation of an order prior to being submitted.</p>", _
                     CustomGroup:="Submission", Restorable:=False)>
        Public Property TradeConfirmationsDisplay As DefaultSettings.TradeConfirmDisplayOnly
            Get
                ' Only OrderTicket, PricePrompt and PricePromptOutside pass through by name; any
                ' other stored value, such as the initial -1, reads back as Undefined.
                Select Case TradeConfirmations
                    Case TradeConfirm.OrderTicket : Return DefaultSettings.TradeConfirmDisplayOnly.OrderTicket
                    Case TradeConfirm.PricePrompt : Return DefaultSettings.TradeConfirmDisplayOnly.PricePrompt
                    Case TradeConfirm.PricePromptOutside : Return DefaultSettings.TradeConfirmDisplayOnly.PricePromptOutside
                    Case Else : Return DefaultSettings.TradeConfirmDisplayOnly.Undefined
                End Select
            End Get
            Set(value As DefaultSettings.TradeConfirmDisplayOnly)
                ' Mapping back is not an exact inverse: choosing Undefined stores
                ' TradeConfirm.Undefined. So a stored -1 that is read as Undefined and written
                ' back becomes TradeConfirm.Undefined, not -1.
                Select Case value
                    Case DefaultSettings.TradeConfirmDisplayOnly.OrderTicket : TradeConfirmations = TradeConfirm.OrderTicket
                    Case DefaultSettings.TradeConfirmDisplayOnly.PricePrompt : TradeConfirmations = TradeConfirm.PricePrompt
                    Case DefaultSettings.TradeConfirmDisplayOnly.PricePromptOutside : TradeConfirmations = TradeConfirm.PricePromptOutside
                    Case Else : TradeConfirmations = TradeConfirm.Undefined
                End Select
            End Set
        End Property
#End Region

#Region " IConfigurable Members "
        ''' <summary>
        ''' Fixed dotted category string, in the same form as RTDSettings ("General.RTD") and
        ''' FillsSettings ("Windows.Fills").
        ''' </summary>
        ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "Windows.Quote Board"
            End Get
        End Property

        ''' <summary>
        ''' Answers True only for the name TradeConfirmations, the raw enum that shares its caption
        ''' with TradeConfirmationsDisplay. Every other name gets False, the display property
        ''' included.
        ''' </summary>
        Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "TradeConfirmations" Then Return True
            Return False
        End Function

        Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function


        ''' <summary>
        ''' A new GUID string is made when each instance is constructed, so each QuoteBoardSettings
        ''' object has its own ObjectId and the id is not kept from one run to the next.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString
        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Quote Board"
            End Get
        End Property

#End Region

    End Class

    <Configurable("Global Settings")>
    Public Class RTDSettings
        Implements IConfigurable

#Region " RTD "
        ''' <summary>
        ''' Has no backing field: reads and writes go straight to GlobalCore.Host.EnableRTDServer.
        ''' Every RTDSettings instance therefore shows the same host-wide value, and assigning here
        ''' changes the host setting directly.
        ''' </summary>
        <PropertyConfig("Enable RTD Server", "<h4>Enable RTD Server</h4><hr>" & _
                        "<p>If true enables Excel and other RTD clients to connect to and pull data from T4.</p>", _
                        CustomGroup:="RTD"), DefaultValue(False)>
        Public Overloads Property EnableRTDServer As Boolean
            Get
                Return GlobalCore.Host.EnableRTDServer
            End Get
            Set(ByVal value As Boolean)
                GlobalCore.Host.EnableRTDServer = value
            End Set
        End Property

        ''' <summary>
        ''' Backing field for PriceDisplay, starting at Price_Format. Unlike EnableRTDServer it is
        ''' held per instance, and the property has no DefaultValue attribute.
        ''' </summary>
        Private menPriceDisplay As PriceDisplayMode = PriceDisplayMode.Price_Format
        <PropertyConfig("Price Display (used only for creating correct RTD formulas)", "<h4>Price Display</h4><hr>" & _
                       "<p>How to display prices:</p>" & _
                       "<h5>Price Format and Decimal</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br />" & _
                       "<h5>Decimal</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 210825<br />Japanese Yen = 9304.5<br />" & _
                       "<h5>Real</h5>Corn = 427.25<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br />" & _
                       "<h5>Clearing</h5>Corn = 4.2725<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br />" & _
                       "<h5>Price Format and Real</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br />" & _
                       "<h5>Price Format and Clearing</h5>Corn = 4272<br />E-Mini S&amp;P 500 = 2108.25<br />Japanese Yen = 0.0093045<br />" & _
                       "<p><b>You must save settings and restart the application to see this change take effect.</b></p>", _
                       CustomGroup:="Price Display")>
        Public Property PriceDisplay As PriceDisplayMode
            Get
                Return menPriceDisplay
            End Get
            Set(ByVal Value As PriceDisplayMode)
                menPriceDisplay = Value
            End Set
        End Property

#End Region

#Region " IConfigurable Members "
        ReadOnly Property Category() As String Implements IConfigurable.Category
            Get
                Return "General.RTD"
            End Get
        End Property

        ''' <summary>
        ''' No RTD property is flagged; FilterProperty returns False for every name.
        ''' </summary>
        Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function


        ''' <summary>
        ''' Fresh GUID per instance, as in QuoteBoardSettings, so the id differs for each object and
        ''' each run.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString
        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "RTD"
            End Get
        End Property
#End Region
    End Class

End Namespace
