' Holds the user-editable trading settings for a contract window and exposes them to the T4Grid
' configuration framework through IConfigurable. Attributes on each property give its label, user
' level and default value. Whenever the TradingEnabled setter receives False, it clears the
' trading-dependent features. IsEnabled then disables those same settings, plus OrderTag, for as
' long as trading stays off. Setting TradingEnabled back to True does not restore the cleared
' values.
Option Strict On
Imports System.ComponentModel
Imports DALLEDEX.T4Grid.Configuration
Namespace ContractWindow.Config
    <ConfigurableAttribute("Trading Config", "User configurable settings.")>
    Public Class TradingConfig
        Implements IConfigurable
        <PropertyConfig("Buy/Sell Bar", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property BuySellBarEnabled As Boolean = False
        <PropertyConfig("Contract Ticket", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property ContractTicketEnabled As Boolean = False
        <PropertyConfig("Market History", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property MarketHistoryEnabled As Boolean = False
        <PropertyConfig("Mini Market", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property MiniMarketEnabled As Boolean = False
        ''' <summary>
        ''' Backing field for OrderTag; starts empty to match its DefaultValue attribute.
        ''' </summary>
        Private msOrderTag As String = ""
        <PropertyConfig("Order Tag", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue("")>
        Public Property OrderTag() As String
            Get
                Return msOrderTag
            End Get
            Set(ByVal value As String)
                msOrderTag = value
            End Set
        End Property
        Private mblnShowOrderTag As Boolean = False
        <PropertyConfig("Order Tag List", "Displays a drop down allowing for the selection of a specfic tag to be applied to the next order."), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property ShowOrderTagList() As Boolean
            Get
                Return mblnShowOrderTag
            End Get
            Set(ByVal value As Boolean)
                mblnShowOrderTag = value
            End Set
        End Property
        ''' <summary>
        ''' The DefaultValue attribute names enum value "0" as a string, converted to
        ''' RightClickVolumeType, while the initializer uses Undefined; the TradingEnabled setter
        ''' resets to Undefined as well.
        ''' </summary>
        <PropertyConfig("Right Click Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(GetType(RightClickVolumeType), "0")>
        Public Property RightClickVolume As RightClickVolumeType = RightClickVolumeType.Undefined
        ''' <summary>
        ''' RightClickFixedPriceType is not reset when trading is disabled, unlike RightClickVolume.
        ''' </summary>
        Private meRightClickFixedPriceType As RightClickPriceType = RightClickPriceType.Undefined
        <PropertyConfig("Right Click Fixed Order Type", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(GetType(RightClickPriceType), "0")>
        Public Property RightClickFixedPriceType() As RightClickPriceType
            Get
                Return meRightClickFixedPriceType
            End Get
            Set(ByVal value As RightClickPriceType)
                meRightClickFixedPriceType = value
            End Set
        End Property
        <PropertyConfig("Time Entry", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property TimeEntry As Boolean = False
        <PropertyConfig("Volume Bar", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property EnableNumPickerBar As Boolean = False
        Private mblnTradingEnabled As Boolean = False
        <PropertyConfig("Trading Enabled", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.Normal), DefaultValue(False)>
        Public Property TradingEnabled As Boolean
            Get
                Return mblnTradingEnabled
            End Get
            Set(value As Boolean)
                mblnTradingEnabled = value
                ' Runs only when trading is switched off. MarketHistoryEnabled, MiniMarketEnabled,
                ' OrderTag, ShowOrderTagList and RightClickFixedPriceType keep their values.
                ' Turning trading back on leaves the cleared flags False.
                If Not mblnTradingEnabled Then
                    BuySellBarEnabled = False
                    ContractTicketEnabled = False
                    RightClickVolume = RightClickVolumeType.Undefined
                    TimeEntry = False
                    EnableNumPickerBar = False
                End If
            End Set
        End Property
        ''' <summary>
        ''' IsFXCurrency carries no PropertyConfig attribute; it is read only by FilterProperty.
        ''' </summary>
        Private mblnIsFXCurrency As Boolean = False
        Public Property IsFXCurrency As Boolean
            Get
                Return mblnIsFXCurrency
            End Get
            Set(value As Boolean)
                mblnIsFXCurrency = value
            End Set
        End Property
#Region "IConfigurable"

        ''' <summary>
        ''' Category and ObjectName both return the fixed text "Trading".
        ''' </summary>
        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Trading"
            End Get
        End Property
        ''' <summary>
        ''' A new Guid is generated per instance, so each TradingConfig gets a different ObjectId
        ''' and nothing here persists it.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid

        ''' <summary>
        ''' Returns True only for "ForwardPoints" while IsFXCurrency is False; every other name, and
        ''' ForwardPoints on an FX currency, gives False.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "ForwardPoints" Then
                If Not mblnIsFXCurrency Then
                    Return True
                End If
            End If
            Return False
        End Function

        Public Function IsEnabled(propertyname As String) As Boolean Implements IConfigurable.IsEnabled
            ' Example: with trading off, "OrderTag" gives False even though the setter never
            ' cleared it, and "MarketHistoryEnabled" gives True because it is not listed.
            If Not TradingEnabled Then
                Select Case propertyname
                    Case "BuySellBarEnabled", "ContractTicketEnabled", "RightClickVolume", "TimeEntry", "EnableNumPickerBar", "OrderTag"
                        Return False
                End Select
            Else
                ' With trading on, OrderTag is disabled only when ShowOrderTagList is True, since
                ' the tag then comes from the drop-down list. Every other name falls through to
                ' True.
                Select Case propertyname
                    Case "OrderTag"
                        If ShowOrderTagList Then Return False
                End Select
            End If
            Return True
        End Function

        ReadOnly Property ObjectId As String Implements IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property

        ReadOnly Property ObjectName As String Implements IConfigurable.ObjectName
            Get
                Return "Trading"
            End Get
        End Property

#End Region


    End Class
End Namespace
