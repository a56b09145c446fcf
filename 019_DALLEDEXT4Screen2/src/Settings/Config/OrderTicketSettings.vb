' Keeps the order ticket preferences and the keyboard ticket switch, which OrderEntrySettings also
' reads and writes through GlobalCore.Settings. The constructor and LoadSettings both start from
' the DefaultSettings constants. LoadSettings reads each value from a short attribute code on the
' given node, and SaveSettings writes an attribute only when the value differs from its default.
' For a save followed by a load to give back the same values, a missing attribute must therefore
' load as its default.
Imports System.Xml
Imports System.Xml.Serialization
Imports DALLEDEX.APIPlus
Imports T4.Core
Imports DALLEDEX.T4Grid.Configuration

Namespace Settings.Config

    <ConfigurableAttribute("Global Settings")>
    Public Class OrderTicketSettings
        Implements ISettings, IConfigurable

#Region "Constructor"

        ''' <summary>
        ''' Uses the same DefaultSettings constants that LoadSettings passes to GetAttribute as
        ''' fallbacks.
        ''' </summary>
        Sub New()
            OrderTicketAdvancedMode = DefaultSettings.DEF_OrderTicketAdvancedMode
            OrderTicketPriceProtection = DefaultSettings.DEF_OrderTicketPriceProtection
            OrderTicketSubmitValid = DefaultSettings.DEF_OrderTicketSubmitValid
            OrderTicketRevisionTracking = DefaultSettings.DEF_OrderTicketRevisionTracking

            KeyboardTicket = DefaultSettings.DEF_KeyboardTicket
        End Sub

#End Region

#Region "Config Properties"

        <PropertyConfig("Advanced", "<h4>Advanced</h4><hr><p>Whether the order ticket is displayed with advanced features.</p>",
            CustomGroup:="Order Ticket")>
        Public Property OrderTicketAdvancedMode As Boolean

        <PropertyConfig("Price Protection", "<h4>Price Protection</h4><hr><p>Whether or not price protection is enabled.</p>",
            CustomGroup:="Order Ticket")>
        Public Property OrderTicketPriceProtection As Boolean

        <PropertyConfig("Submit Valid Only", "<h4>Submit Valid Only</h4><hr><p>The order ticket will submit orders that are valid leaving invalid orders still in the list.</p>",
            CustomGroup:="Order Ticket")>
        Public Property OrderTicketSubmitValid As Boolean

        <PropertyConfig("Revision Tracking", "<h4>Revision Tracking</h4><hr><p>The order ticket will stay open until manually closed or the orders complete.</p>",
            CustomGroup:="Order Ticket")>
        Public Property OrderTicketRevisionTracking As Boolean

        <PropertyConfig("Keyboard Tickets Enabled", "<h4>Keyboard Tickets Enabled</h4><hr><p>Whether keyboard order entry tickets are enabled.  NOT available for Risk Managers or Administrators.</p>",
            CustomGroup:="Keyboard Ticket")>
        Public Property KeyboardTicket As Boolean

#End Region

#Region "File Save + Restore"

        ''' <summary>
        ''' Each attribute code belongs to one property and must match the code used in
        ''' SaveSettings: OTAM, OTPP, OTSV, OTRT and KTKT. Every property is reassigned, so any
        ''' in-memory change made before the load is replaced.
        ''' </summary>
        Sub LoadSettings(Optional ByVal poNode As XmlNode = Nothing) Implements ISettings.LoadSettings

            OrderTicketAdvancedMode = GetAttribute(poNode, "OTAM", DefaultSettings.DEF_OrderTicketAdvancedMode)
            OrderTicketPriceProtection = GetAttribute(poNode, "OTPP", DefaultSettings.DEF_OrderTicketPriceProtection)
            OrderTicketSubmitValid = GetAttribute(poNode, "OTSV", DefaultSettings.DEF_OrderTicketSubmitValid)
            OrderTicketRevisionTracking = GetAttribute(poNode, "OTRT", DefaultSettings.DEF_OrderTicketRevisionTracking)

            KeyboardTicket = GetAttribute(poNode, "KTKT", DefaultSettings.DEF_KeyboardTicket)

        End Sub

        ''' <summary>
        ''' Values equal to their default are skipped, so the node holds only changed settings.
        ''' Booleans go through CInt, which in VB gives -1 for True and 0 for False. Example:
        ''' KeyboardTicket True against a False default writes KTKT as -1.
        ''' </summary>
        Sub SaveSettings(ByVal poNode As XmlNode, Optional ByVal pblnMinimum As Boolean = False) Implements ISettings.SaveSettings

            If Me.OrderTicketAdvancedMode <> DefaultSettings.DEF_OrderTicketAdvancedMode Then SaveAttribute(poNode, "OTAM", CInt(Me.OrderTicketAdvancedMode))
            If Me.OrderTicketPriceProtection <> DefaultSettings.DEF_OrderTicketPriceProtection Then SaveAttribute(poNode, "OTPP", CInt(Me.OrderTicketPriceProtection))
            If Me.OrderTicketSubmitValid <> DefaultSettings.DEF_OrderTicketSubmitValid Then SaveAttribute(poNode, "OTSV", CInt(Me.OrderTicketSubmitValid))
            If Me.OrderTicketRevisionTracking <> DefaultSettings.DEF_OrderTicketRevisionTracking Then SaveAttribute(poNode, "OTRT", CInt(Me.OrderTicketRevisionTracking))

            If Me.KeyboardTicket <> DefaultSettings.DEF_KeyboardTicket Then SaveAttribute(poNode, "KTKT", CInt(Me.KeyboardTicket))

        End Sub

#End Region

#Region "Single"

        ''' <summary>
        ''' The category is a dot-separated path that begins with Order Entry.
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Order Entry.Order Ticket"
            End Get
        End Property

        ''' <summary>
        ''' No entry is filtered, and IsEnabled below reports every entry as enabled.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' A per-instance GUID backs ObjectId; it is created with the object.
        ''' </summary>
        Private mConfigID As String = Guid.NewGuid.ToString

        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function

        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigID
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "OrderTicket"
            End Get
        End Property

#End Region


    End Class

End Namespace
