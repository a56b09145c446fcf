' Holds one Boolean switch per grid column, each decorated with T4Grid configuration attributes: a
' PropertyConfigAttribute whose first argument is the label and second the help text, a
' UserLevelAttribute tag, and DefaultValue(False). Every switch here is tagged Beginner and
' defaults to False. Switches that set CustomGroup are gathered under either Volume or
' Theoreticals, and the rest have no group. Any behaviour beyond these flags comes from
' ColumnConfigBase; this class only adds the switches and their metadata.
Imports System.ComponentModel
Imports DALLEDEX.Utility
Imports DALLEDEX.T4Grid
Imports DALLEDEX.T4Grid.Configuration
Namespace ContractHistory.Config


    ''' <summary>
    ''' To add a column, add another Boolean property with the same three attributes. The label
    ''' passed to PropertyConfigAttribute and the property name are independent, so the text shown
    ''' to the user can differ from the name that code reads.
    ''' </summary>
    Public Class ColumnConfig
        Inherits Properties.Config.ColumnConfigBase
        ''' <summary>
        ''' Does no setup of its own. An auto-implemented Boolean starts as False, which matches
        ''' each DefaultValue(False), so a new instance already holds every switch at its declared
        ''' default.
        ''' </summary>
        Sub New()

        End Sub

        <PropertyConfigAttribute("Contract ID", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property ContractID As Boolean

        ''' <summary>
        ''' The label is written "ContractType" with no space, unlike the other multi-word labels.
        ''' This switch is separate from the Type switch in the Theoreticals group.
        ''' </summary>
        <PropertyConfigAttribute("ContractType", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property ContractType As Boolean

        <PropertyConfigAttribute("Exchange ID", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property ExchangeID As Boolean

        <PropertyConfigAttribute("Gamma", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Gamma As Boolean

        ''' <summary>
        ''' The property is named Description but its label is "Market". Code that reads the flag
        ''' uses the name Description, while the label is what the attribute supplies for display.
        ''' </summary>
        <PropertyConfigAttribute("Market", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Description As Boolean


        <PropertyConfigAttribute("Net Edge", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property NetEdge As Boolean


        <PropertyConfigAttribute("OEG", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property OEG As Boolean


        <PropertyConfigAttribute("OET", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property OET As Boolean


        <PropertyConfigAttribute("OEV", "")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property OEV As Boolean

        ''' <summary>
        ''' Price and Time are the only ungrouped switches whose help text is not empty; every other
        ''' ungrouped switch passes "" as its description.
        ''' </summary>
        <PropertyConfigAttribute("Price", "Trade Price")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Price As Boolean

        <PropertyConfigAttribute("Time", "Trade Time")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Time As Boolean

        ''' <summary>
        ''' Volume and TradeVolume are the only members of the Volume group. Volume carries the
        ''' "Total Volume" label and TradeVolume the "Trade Volume" label, and both help texts point
        ''' to the same global setting for whether spread trades are counted.
        ''' </summary>
        <PropertyConfigAttribute("Total Volume", "The total volume that has traded consecutivly at the same price.  It can also include or exclude spread trades ( Global Settings / Last Trade Includes Spreads ).", _
            CustomGroup:="Volume")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Volume As Boolean

        <PropertyConfigAttribute("Trade Volume", "The volume of the most recent trade.  It can also include or exclude spread trades ( Global Settings / Last Trade Includes Spreads ).", _
              CustomGroup:="Volume")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property TradeVolume As Boolean

        ''' <summary>
        ''' The label text includes a trailing period. This switch opens the Theoreticals group, and
        ''' every property from here to the end of the class sets CustomGroup to Theoreticals.
        ''' </summary>
        <PropertyConfigAttribute("Crux Volatility.", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property CruxVolatility As Boolean

        <PropertyConfigAttribute("Delta", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Delta As Boolean

        <PropertyConfigAttribute("Difference from Theo", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property TheoDifference As Boolean

        <PropertyConfigAttribute("Theo", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Theo As Boolean

        <PropertyConfigAttribute("Theta", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Theta As Boolean

        <PropertyConfigAttribute("Theta $", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property ThetaDollars As Boolean

        ''' <summary>
        ''' Uses implicit line continuation instead of trailing underscores. The attributes apply
        ''' exactly as they do on the other properties.
        ''' </summary>
        <PropertyConfigAttribute("Trade Volatility Difference", "",
            CustomGroup:="Theoreticals")>
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property TradeVolatilityDifference As Boolean

        ''' <summary>
        ''' Vega appears in three variants: plain, "(TradeVolume)" and "(Volume)", each paired with
        ''' a Vega$ counterpart. Only the parenthesised part of the label tells the variants apart
        ''' in the list.
        ''' </summary>
        <PropertyConfigAttribute("Vega (TradeVolume)", "", _
              CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property TradeVolumeVega As Boolean

        <PropertyConfigAttribute("Vega$ (TradeVolume)", "", _
                     CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property TradeVolumeVegaCash As Boolean

        <PropertyConfigAttribute("TTV", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property TTV As Boolean

        ''' <summary>
        ''' Labelled just "Type". It sits in the Theoreticals group and is a separate flag from the
        ''' ungrouped ContractType switch.
        ''' </summary>
        <PropertyConfigAttribute("Type", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Type As Boolean

        <PropertyConfigAttribute("Underlying Price", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property UnderlyingPrice As Boolean

        <PropertyConfigAttribute("Vega", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property Vega As Boolean

        <PropertyConfigAttribute("Vega$", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property VegaDollars As Boolean

        <PropertyConfigAttribute("Volatility Initiator", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property VolatilityInitiator As Boolean


        <PropertyConfigAttribute("Vega (Volume)", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property VolumeVega As Boolean

        <PropertyConfigAttribute("Vega$ (Volume)", "", _
             CustomGroup:="Theoreticals")> _
        <UserLevelAttribute(UserLevelAttribute.ConfigUserLevel.Beginner)> _
        <DefaultValue(False)> _
        Public Property VolumeVegaCash As Boolean


    End Class
End Namespace
