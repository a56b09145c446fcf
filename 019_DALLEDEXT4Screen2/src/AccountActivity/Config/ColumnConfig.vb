' Holds one on/off flag for each column the account activity grid can show. Each of the nineteen
' Boolean properties carries the same attribute set: a display label for configuration screens, a
' User configuration level, and DefaultValue(False). The constructor runs the base constructor
' first and then sets every flag to False. As a result, a new instance starts with all columns
' off, which matches the declared defaults. Code that reads these flags turns columns on or off,
' and DefaultValue lets a serializer or property editor tell a changed flag from an untouched one.
Imports DALLEDEX.T4Grid.Configuration

Namespace AccountActivity.Config
    Public Class ColumnConfig
        Inherits Properties.Config.ColumnConfigBase

        ''' <summary>
        ''' Each of the nineteen flags is set to False after the base constructor has run, so a new
        ''' instance always agrees with its DefaultValue(False) attributes. When adding a column
        ''' flag, add it both here and as a property with the same attribute set below.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            Account = False
            AccountNumber = False
            Activity = False
            BuySell = False
            Change = False
            ExchangeID = False
            Fill = False
            Fills = False
            FillVolume = False
            Firm = False
            Market = False
            OrderType = False
            SeqTime = False
            SubmitTime = False
            TotalFillVolume = False
            TradeDate = False
            UserName = False
            Volume = False
            WorkingVolume = False
        End Sub

        ''' <summary>
        ''' The label shown for a flag comes from the PropertyConfig text, not the property name.
        ''' Here Account appears as "Account Name", separate from AccountNumber below.
        ''' </summary>
        <PropertyConfig("Account Name", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Account As Boolean
        <PropertyConfig("Account Number", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property AccountNumber As Boolean
        <PropertyConfig("Activity", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Activity As Boolean
        ''' <summary>
        ''' The label "Buy/Sell" differs from the property name BuySell, so a search by label will
        ''' not find the property.
        ''' </summary>
        <PropertyConfig("Buy/Sell", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property BuySell As Boolean
        <PropertyConfig("Change", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Change As Boolean
        ''' <summary>
        ''' This label has no space, unlike most others, and is shown exactly as written.
        ''' </summary>
        <PropertyConfig("ExchangeID", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property ExchangeID As Boolean
        <PropertyConfig("Fill", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Fill As Boolean
        <PropertyConfig("Fills", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Fills As Boolean
        <PropertyConfig("Fill Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property FillVolume As Boolean
        <PropertyConfig("Firm", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Firm As Boolean
        <PropertyConfig("Market", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Market As Boolean
        <PropertyConfig("OrderType", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property OrderType As Boolean
        ''' <summary>
        ''' SeqTime is presented to users as "Sequence Time".
        ''' </summary>
        <PropertyConfig("Sequence Time", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property SeqTime As Boolean
        <PropertyConfig("Submit Time", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property SubmitTime As Boolean
        <PropertyConfig("Total Fill Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property TotalFillVolume As Boolean
        <PropertyConfig("Trade Date", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property TradeDate As Boolean
        <PropertyConfig("User Name", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property UserName As Boolean
        <PropertyConfig("Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property Volume As Boolean
        <PropertyConfig("Working Volume", ""), UserLevel(UserLevelAttribute.ConfigUserLevel.User)>
        <System.ComponentModel.DefaultValue(False)>
        Public Property WorkingVolume As Boolean

    End Class
End Namespace
