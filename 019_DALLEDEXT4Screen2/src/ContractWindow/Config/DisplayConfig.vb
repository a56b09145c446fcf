' Holds per-contract-window display settings for the configuration grid: ladder scaling,
' auto-track, fonts, history, queue-position display, trade volume, a titlebar style and three
' button entries. The constructor receives three callbacks from its caller and wraps each in a
' ButtonValue with a localized caption, so pressing Set as Default, Save Copy or Resize Columns
' runs the caller's code. FilterProperty and IsEnabled read the current property values. The
' titlebar style is hidden unless a style exists and the theme turns custom titlebars on. Each
' manual scale value is disabled while its automatic counterpart is on.
Imports System.ComponentModel
Imports DALLEDEX.APIPlus
Imports DALLEDEX.T4Controls.MarketLadder
Imports DALLEDEX.T4Grid.Configuration

Namespace ContractWindow.Config

    ''' <summary>User configurable settings.</summary>
    <Configurable("Display Config", "User configurable settings.")>
    Public Class DisplayConfig
        Implements IConfigurable

        ''' <summary>
        ''' Callbacks kept from the constructor; they are read only when the buttons are built
        ''' there, so replacing a button property later leaves these fields unchanged.
        ''' </summary>
        Dim moSetAsDefaultAction As Action
        Dim moSaveCopyAction As Action
        Dim moResizeColumns As Action

        ''' <summary>
        ''' No argument is checked, so whatever is passed, Nothing included, goes straight into the
        ''' matching ButtonValue; the fields are set first so each button gets the callback just
        ''' stored.
        ''' </summary>
        Public Sub New(setasdefault As Action, savecopy As Action, resizecolumns As Action)
            moSetAsDefaultAction = setasdefault
            moSaveCopyAction = savecopy
            moResizeColumns = resizecolumns

            ' The caption comes from ResourceManager, keyed by this type and the English text.
            moSetAsDefaultButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType, "Set as Default"), moSetAsDefaultAction)
            moSaveCopyButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType, "Save Copy"), moSaveCopyAction)
            moResizeColumnButton = New ButtonValue(ResourceManager.GetResourceString(Me.GetType, "Resize Columns"), moResizeColumns)
        End Sub

        ''' <summary>
        ''' Has no initializer, so Name starts as Nothing although the declared default is the empty
        ''' string.
        ''' </summary>
        <PropertyConfig("Name", CustomGroup:="Layout"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue("")>
        Public Property Name As String

        ''' <summary>
        ''' A new StyleTitlebar is made per instance; FilterProperty hides this entry when it is
        ''' Nothing or the theme has custom titlebars off.
        ''' </summary>
        <PropertyConfig("Titlebar Style", "<h4>TITLEBAR STYLE</h4><hr><p>A style to be applied to the titlebar of windows representing a specific contract.</p>", CustomGroup:="Layout")>
        Public Property TitlebarStyle As StyleTitlebar = New StyleTitlebar()

        Dim moSetAsDefaultButton As ButtonValue
        ''' <summary>
        ''' The setter only swaps the stored button; the action field from the constructor stays as
        ''' it was.
        ''' </summary>
        <PropertyConfig("Layout", CustomGroup:="Layout"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        Public Property SetAsDefault As ButtonValue
            Get
                Return moSetAsDefaultButton
            End Get
            Set(value As ButtonValue)
                moSetAsDefaultButton = value
            End Set
        End Property

        Dim moSaveCopyButton As ButtonValue
        <PropertyConfig("Save", CustomGroup:="Layout"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        Public Property SaveCopy As ButtonValue
            Get
                Return moSaveCopyButton
            End Get
            Set(value As ButtonValue)
                moSaveCopyButton = value
            End Set
        End Property

        <PropertyConfig("Auto Order Scale", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(False)>
        Public Property AutoOrderCountScale As Boolean = False

        <PropertyConfig("Auto Proportional Scale", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(True)>
        Public Property AutoPropScale As Boolean = True

        <PropertyConfig("Auto-Track", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        <DefaultValue(AutoTrackMode.Smooth)>
        Public Property AutoTrack As AutoTrackMode = AutoTrackMode.Smooth

        <PropertyConfig("Fade Time", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        <DefaultValue(30)>
        Public Property VolumeFadeMinutes As Integer = 30

        ''' <summary>
        ''' Nullable, where Nothing means no override; when a value is set, the editor steps by 1
        ''' between 6 and 20 and shows no decimals.
        ''' </summary>
        <PropertyConfig("Grid Font Size Override", CustomGroup:="Display", ValueIncrement:=1.0, DisplayDecimals:=0, MinValue:=6, MaxValue:=20, CustomEditor:="NullableIntEditor"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        <DefaultValue(GetType(Decimal?), Nothing)>
        Public Property GridFontSize As Decimal? = Nothing

        <PropertyConfig("Max History", CustomGroup:="Display", ValueIncrement:=1.0, DisplayDecimals:=0, MinValue:=0, MaxValue:=10000), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(50)>
        Public Property MaxHistoryBars As Integer = 50

        <PropertyConfig("Middle Font Size", CustomGroup:="Display", MinValue:=6, MaxValue:=20), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(10)>
        Public Property MiddleFontSize As Integer = 10

        <PropertyConfig("Mouse Follow", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(True)>
        Public Property MouseFollow As Boolean = True

        <PropertyConfig("Order Counts", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(False)>
        Public Property ShowOrderCounts As Boolean = False

        ''' <summary>
        ''' Disabled while AutoOrderCountScale is True; with its default of False, the 500 stays
        ''' editable.
        ''' </summary>
        <PropertyConfig("Order Scale", CustomGroup:="Display", ValueIncrement:=1.0, DisplayDecimals:=0, MinValue:=0, MaxValue:=10000), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(500)>
        Public Property OrderCountScale As Integer = 500

        <PropertyConfig("Position in Queue", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(PIQDisplay.None)>
        Public Property PositionInQueue As PIQDisplay = PIQDisplay.None

        <PropertyConfig("Position in Queue Indicator", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(False)>
        Public Property ShowPositionInQueueIndicator As Boolean = False

        ''' <summary>
        ''' Editable only while AutoPropScale is False; with its default of True, the entry is
        ''' disabled and 1000 stays as it is.
        ''' </summary>
        <PropertyConfig("Proportional Scale", CustomGroup:="Display", ValueIncrement:=1.0, DisplayDecimals:=0, MinValue:=0, MaxValue:=10000), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(1000)>
        Public Property VolumeProportion As Integer = 1000

        Private moResizeColumnButton As ButtonValue

        <PropertyConfig("Resize Columns", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default)>
        Public Property ResizeColumns As ButtonValue
            Get
                Return moResizeColumnButton
            End Get
            Set(value As ButtonValue)
                moResizeColumnButton = value
            End Set
        End Property

        <PropertyConfig("Total Trade Volume By Price", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(True)>
        Public Property ShowTotalTrades As Boolean = True

        <PropertyConfig("Trade History", CustomGroup:="Display"), UserLevel(DALLEDEX.UserLevelAttribute.ConfigUserLevel.Default), DefaultValue(True)>
        Public Property ShowTradeHistory As Boolean = True

        ''' <summary>
        ''' Carries no PropertyConfig attribute; its only use here is to decide in IsEnabled whether
        ''' AutoTrack can be edited.
        ''' </summary>
        Public Property EnableAutoTrack As Boolean = True

        Public ReadOnly Property Category As String Implements IConfigurable.Category
            Get
                Return "Display"
            End Get
        End Property

        ''' <summary>
        ''' Created once per instance, so ObjectId is stable for this object and distinct from other
        ''' DisplayConfig instances.
        ''' </summary>
        Private mConfigId As Guid = Guid.NewGuid

        ''' <summary>
        ''' True means hide. For example, with TitlebarStyle set and
        ''' Theme.Instance.Config.ShowCustomTitleBar False, the name "TitlebarStyle" returns True;
        ''' every other name falls through to False.
        ''' </summary>
        Public Function FilterProperty(propertyname As String) As Boolean Implements IConfigurable.FilterProperty
            If propertyname = "TitlebarStyle" Then
                If TitlebarStyle Is Nothing OrElse Not Theme.Instance.Config.ShowCustomTitleBar Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' The checks run in order on the property name. For example, "VolumeProportion" with
        ''' AutoPropScale True gives False; with AutoPropScale False the chain reaches the Else
        ''' branch and gives True. "AutoTrack" mirrors EnableAutoTrack, and any other name gives
        ''' True.
        ''' </summary>
        Public Function IsEnabled(propertyname As String) As Boolean Implements DALLEDEX.T4Grid.Configuration.IConfigurable.IsEnabled
            If propertyname = "VolumeProportion" AndAlso AutoPropScale Then
                Return False
            ElseIf propertyname = "OrderCountScale" AndAlso AutoOrderCountScale Then
                Return False
            ElseIf propertyname = "AutoTrack" Then
                Return EnableAutoTrack
            Else
                Return True
            End If
        End Function
        Public ReadOnly Property ObjectId As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectId
            Get
                Return mConfigId.ToString
            End Get
        End Property
        Public ReadOnly Property ObjectName As String Implements DALLEDEX.T4Grid.Configuration.IConfigurable.ObjectName
            Get
                Return "Display"
            End Get
        End Property
    End Class

End Namespace
