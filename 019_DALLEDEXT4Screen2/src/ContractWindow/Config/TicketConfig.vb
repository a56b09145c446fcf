' Holds the user-editable ticket settings and presents them through IConfigurable under a fixed
' category and object name "Ticket". Each public property carries attributes giving its display
' label, optional group, user level and, for the volumes, an allowed range. The only state is a
' per-instance Guid and the auto-property values.
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration

Namespace ContractWindow.Config
    ''' <summary>
    ''' User configurable settings for the ticket.
    ''' </summary>
    <Configurable("Ticket Config", "User configurable settings.")>
    Public Class TicketConfig
        Implements IConfigurable


        Public Sub New()

        End Sub

        ''' <summary>
        ''' A new Guid is made for each instance and never reassigned, so two TicketConfig objects
        ''' always report different ObjectIds.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid()

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Ticket"
            End Get
        End Property

        ''' <summary>
        ''' Returns False for every property name, including Nothing, without looking at the
        ''' argument.
        ''' </summary>
        Public Function FilterProperty(ByVal propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            Return False
        End Function

        ''' <summary>
        ''' Returns True for every property name, so no setting is ever reported as disabled.
        ''' </summary>
        Public Function IsEnabled(ByVal propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            Return True
        End Function


        Public ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                ' Guid.ToString with no format gives the hyphenated 36-character form.
                Return mConfigId.ToString
            End Get
        End Property

        Public ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Ticket"
            End Get
        End Property


        ''' <summary>
        ''' The DefaultValue attribute does not set the value; the initializer does, so the two must
        ''' be kept equal when a default changes.
        ''' </summary>
        <DefaultValue(False)>
        <PropertyConfig("Order Summary", CustomGroup:="Order Details")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property ShowOrderSummary As Boolean = False


        <DefaultValue(True)>
        <PropertyConfig("Working Orders", CustomGroup:="Order Details")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property ShowWorkingOrders As Boolean = True

        <DefaultValue(True)>
        <PropertyConfig("Reset Price Tracking")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property ResetPriceTracking As Boolean = True


        ''' <summary>
        ''' The 1 to 99999 range lives only in the attribute; the auto-property itself accepts any
        ''' Integer, including zero or negatives.
        ''' </summary>
        <DefaultValue(1)>
        <PropertyConfig("Volume 1", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume1 As Integer = 1

        <DefaultValue(2)>
        <PropertyConfig("Volume 2", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume2 As Integer = 2

        <DefaultValue(5)>
        <PropertyConfig("Volume 3", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume3 As Integer = 5

        <DefaultValue(10)>
        <PropertyConfig("Volume 4", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume4 As Integer = 10

        <DefaultValue(15)>
        <PropertyConfig("Volume 5", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume5 As Integer = 15

        ''' <summary>
        ''' The six volume defaults climb 1, 2, 5, 10, 15, 20, and each initializer matches its
        ''' DefaultValue.
        ''' </summary>
        <DefaultValue(20)>
        <PropertyConfig("Volume 6", CustomGroup:="Trading Volumes", MinValue:=1, MaxValue:=99999, ValueIncrement:=1, displayDecimals:=0)>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        Public Property TradeVolume6 As Integer = 20


    End Class

End Namespace
