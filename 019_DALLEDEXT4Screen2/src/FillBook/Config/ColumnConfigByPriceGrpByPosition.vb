' Declares the Boolean column switches for a second fill grid layout, using the same
' PropertyConfigAttribute, UserLevel and DefaultValue triple as the by-order class. The list
' matches that class except that it has no Submit Time or Submit Time Full switches. Only Fill
' Volume and Price start switched on.
Option Explicit On
Option Strict On

Imports System.Windows.Forms
Imports DALLEDEX.T4Grid
Imports IG = DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Grid.Configuration

Namespace FillBook.Config

    ''' <summary>
    ''' The class adds switches on top of ColumnConfigBase and holds no other state or behaviour.
    ''' Its properties mirror the by-order class, so a label, tier or default changed there is not
    ''' picked up here unless it is repeated.
    ''' </summary>
    Public Class ColumnConfigByPriceGrpByPosition
        Inherits DALLEDEX.T4Screen2.Properties.Config.ColumnConfigBase

#Region " grid Display configuration  "

        ''' <summary>
        ''' The label passed to the attribute is what the user sees. Here AccountNumber appears as
        ''' "Account" and Account appears as "Account Name".
        ''' </summary>
        <IG.PropertyConfigAttribute("Account", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property AccountNumber() As Boolean

        <IG.PropertyConfigAttribute("Account ID", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property AccountID() As Boolean

        <IG.PropertyConfigAttribute("Account Name", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Account() As Boolean

        <IG.PropertyConfigAttribute("Buy/Sell", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property BuySell() As Boolean

        <IG.PropertyConfigAttribute("Contract ID", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property ContractID() As Boolean

        <IG.PropertyConfigAttribute("Exchange ID", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property ExchangeID() As Boolean

        <IG.PropertyConfigAttribute("Fills", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Fills() As Boolean

        ''' <summary>
        ''' The attribute and the initializer both say True. The attribute alone would not turn the
        ''' column on for a new instance, so keep the two in step.
        ''' </summary>
        <IG.PropertyConfigAttribute("Fill Volume", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(True)> _
        Public Property TotalFillVolume() As Boolean = True

        <IG.PropertyConfigAttribute("Firm", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Firm() As Boolean

        <IG.PropertyConfigAttribute("First Fill", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property FirstFillTime() As Boolean

        <IG.PropertyConfigAttribute("Group ID", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property GroupObject() As Boolean

        <IG.PropertyConfigAttribute("Last Fill", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property LastFillTime() As Boolean

        ''' <summary>
        ''' Market is the last of six Mandatory columns in this class, alongside Buy/Sell, Fills,
        ''' First Fill, Group ID and Last Fill. Each of them still defaults to off.
        ''' </summary>
        <IG.PropertyConfigAttribute("Market", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Mandatory)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Market() As Boolean

        ''' <summary>
        ''' In this class, Order Tag follows Market directly, because this layout has no submit-time
        ''' columns.
        ''' </summary>
        <IG.PropertyConfigAttribute("Order Tag", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property OrderTag() As Boolean

        <IG.PropertyConfigAttribute("Price", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Primary)> _
        <System.ComponentModel.DefaultValue(True)> _
        Public Property Price() As Boolean = True

        <IG.PropertyConfigAttribute("Unique ID", "")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property UniqueID() As Boolean

        ''' <summary>
        ''' The four check switches sit in the "Advanced Columns" custom group at the Secondary
        ''' tier. Each starts False, both through its initializer and through its DefaultValue
        ''' attribute.
        ''' </summary>
        <IG.PropertyConfigAttribute("Order Check 1", "", CustomGroup:="Advanced Columns")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Chk1() As Boolean = False

        <IG.PropertyConfigAttribute("Order Check 2", "", CustomGroup:="Advanced Columns")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property Chk2() As Boolean = False

        <IG.PropertyConfigAttribute("Fill Check 1", "", CustomGroup:="Advanced Columns")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property TradeChk1() As Boolean = False

        <IG.PropertyConfigAttribute("Fill Check 2", "", CustomGroup:="Advanced Columns")> _
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Secondary)> _
        <System.ComponentModel.DefaultValue(False)> _
        Public Property TradeChk2() As Boolean = False

#End Region

#Region "Required"
#End Region

    End Class

End Namespace
