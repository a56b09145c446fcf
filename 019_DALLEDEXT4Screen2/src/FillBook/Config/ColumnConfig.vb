' Declares one Boolean switch per fill-book column. Each switch is tagged with a display label, a
' user-level tier and a declared default, so code built on ColumnConfigBase can read these
' attributes to label, filter and reset the switches. Most switches start False, while
' TotalFillVolume and Price start True. The last four carry a CustomGroup so they sit apart under
' "Advanced Columns".
Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config
Imports System.ComponentModel

#Disable Warning BC42376
Namespace FillBook.Config
    ''' <summary>
    ''' All state lives in the auto-properties below, and nothing here reads or combines them, so
    ''' any behaviour comes from how ColumnConfigBase and its callers interpret the attributes.
    ''' </summary>
    Public Class ColumnConfig
        Inherits ColumnConfigBase

#Region "Public Properties"

        ''' <summary>
        ''' The first PropertyConfig argument is the label, not the property name: AccountNumber is
        ''' labelled "Account" while the property named Account is labelled "Account Name", so map
        ''' by property name rather than label.
        ''' </summary>
        <PropertyConfig("Account", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AccountNumber As Boolean

        ''' <summary>
        ''' Admin tier, like the submit-time pair, OrderTag, UniqueID and the four check switches;
        ''' changing a tier changes the level this switch reports.
        ''' </summary>
        <PropertyConfig("Account ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property AccountID As Boolean

        <PropertyConfig("Account Name", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Account As Boolean

        <PropertyConfig("Buy/Sell", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property BuySell As Boolean

        <PropertyConfig("Contract ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ContractID As Boolean

        <PropertyConfig("Exchange ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExchangeID As Boolean

        <PropertyConfig("Fills", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property Fills As Boolean

        ''' <summary>
        ''' DefaultValue is metadata only and does not assign the property, so the = True
        ''' initializer is what makes a new instance start True; keep the two in step, or resetting
        ''' to the attribute's default and creating a fresh instance would disagree.
        ''' </summary>
        <PropertyConfig("Fill Volume", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property TotalFillVolume As Boolean = True

        <PropertyConfig("Firm", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Firm As Boolean

        <PropertyConfig("First Fill", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property FirstFillTime As Boolean

        <PropertyConfig("Group ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property GroupObject As Boolean

        <PropertyConfig("Last Fill", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property LastFillTime As Boolean

        <PropertyConfig("Market", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property Market As Boolean

        <PropertyConfig("Submit Time Full", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property SubmitTimeFull As Boolean

        <PropertyConfig("Submit Time", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property SubmitTime As Boolean

        <PropertyConfig("Order Tag", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property OrderTag As Boolean

        ''' <summary>
        ''' Same pairing as TotalFillVolume: attribute and initializer both say True.
        ''' </summary>
        <PropertyConfig("Price", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Price As Boolean = True

        <PropertyConfig("Trade Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Beginner)>
        <DefaultValue(False)>
        Public Property TradeDate As Boolean

        <PropertyConfig("Unique ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property UniqueID As Boolean

        ''' <summary>
        ''' The explicit = False matches what a Boolean auto-property gets anyway, so these four
        ''' start like the other False switches; only CustomGroup sets them apart.
        ''' </summary>
        <PropertyConfig("Order Check 1", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property Chk1() As Boolean = False

        <PropertyConfig("Order Check 2", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property Chk2() As Boolean = False

        <PropertyConfig("Fill Check 1", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property TradeChk1() As Boolean = False

        <PropertyConfig("Fill Check 2", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property TradeChk2() As Boolean = False
#End Region

    End Class
End Namespace
#Enable Warning BC42376
