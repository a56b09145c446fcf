Imports DALLEDEX.T4Grid.Configuration
Imports DALLEDEX.T4Screen2.Properties.Config
Imports System.ComponentModel

#Disable Warning BC42376
Namespace OrderBook.Config
    ''' <summary>
    ''' Each Boolean turns one order book column on or off (named as the column); its attributes
    ''' give the label, the lowest user level that may change it and the grid's default.
    ''' </summary>
    Public Class ColumnConfig
        Inherits ColumnConfigBase

        ''' <summary>
        ''' Market through Account, the first 12 flags, default to True and the rest to False.
        ''' DefaultValue only records that default for code that reads the attribute; it does not
        ''' set the auto-property, which as a Boolean starts False.
        ''' </summary>
        <PropertyConfig("Market", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Market As Boolean

        ''' <summary>
        ''' The Starter level here applies to every flag through UniqueID; only the three flags at
        ''' the end of the class require Admin.
        ''' </summary>
        <PropertyConfig("Buy/Sell", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property BuySell As Boolean

        ''' <summary>
        ''' The label reads Volume, but the flag is CurrentVolume, paired with NewVolume further
        ''' down, which defaults to False; the label and the property name are set separately.
        ''' </summary>
        <PropertyConfig("Volume", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property CurrentVolume As Boolean

        ''' <summary>
        ''' Summary_OrderType is the only Summary_ flag that defaults to True; Summary_Status,
        ''' Summary_Volume, Summary_Activation and Summary_ExchangeOrderRef all default to False.
        ''' </summary>
        <PropertyConfig("Order Type", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Summary_OrderType As Boolean

        ''' <summary>
        ''' CurrentLimitPrice and CurrentStopPrice default to True, while their counterparts
        ''' NewLimitPrice and NewStopPrice default to False.
        ''' </summary>
        <PropertyConfig("Limit", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property CurrentLimitPrice As Boolean

        <PropertyConfig("Stop", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property CurrentStopPrice As Boolean

        ''' <summary>
        ''' Status is one of three status flags, with StatusDetail and Summary_Status, and it is the
        ''' only one of them that defaults to True.
        ''' </summary>
        <PropertyConfig("Status", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Status As Boolean

        ''' <summary>
        ''' WorkingVolume and TotalFillVolume are columns separate from CurrentVolume, each with its
        ''' own flag, and all three default to True.
        ''' </summary>
        <PropertyConfig("Working", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property WorkingVolume As Boolean

        <PropertyConfig("Filled", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property TotalFillVolume As Boolean

        ''' <summary>
        ''' FillAvgPrice defaults to True, whereas FirstFillTime, LastFillTime and the Fills flag
        ''' default to False.
        ''' </summary>
        <PropertyConfig("Avg Fill", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property FillAvgPrice As Boolean

        ''' <summary>
        ''' Time is the only time column that defaults to True; SubmitTime, ExchangeTime, TradeDate,
        ''' FirstFillTime and LastFillTime all default to False.
        ''' </summary>
        <PropertyConfig("Time", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Time As Boolean

        ''' <summary>
        ''' Account is the last flag that defaults to True; the other account flags, AccountNumber,
        ''' AccountID and AccountCode, follow it and default to False.
        ''' </summary>
        <PropertyConfig("Account", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(True)>
        Public Property Account As Boolean

        ''' <summary>
        ''' From here to the end of the class, every flag defaults to False, so the attributes mark
        ''' each of these columns as off by default.
        ''' </summary>
        <PropertyConfig("Account Number", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AccountNumber As Boolean

        <PropertyConfig("Account ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AccountID As Boolean

        <PropertyConfig("Account Code", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AccountCode As Boolean

        ''' <summary>
        ''' Firm and ImpliedFirm are two separate flags; the latter is labelled Order Firm, so both
        ''' labels name a firm while the properties differ.
        ''' </summary>
        <PropertyConfig("Firm", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Firm As Boolean

        <PropertyConfig("Exchange ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExchangeID As Boolean

        <PropertyConfig("Contract ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ContractID As Boolean

        ''' <summary>
        ''' TimeType and PriceType each switch a column of their own; they are not settings of the
        ''' Time column or of the price columns.
        ''' </summary>
        <PropertyConfig("Time Type", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property TimeType As Boolean

        <PropertyConfig("Price Type", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property PriceType As Boolean

        <PropertyConfig("Status Detail", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property StatusDetail As Boolean

        <PropertyConfig("Change", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Change As Boolean

        <PropertyConfig("Response Pending", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ResponsePending As Boolean

        <PropertyConfig("Submit Time", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property SubmitTime As Boolean

        <PropertyConfig("Exchange Time", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExchangeTime As Boolean

        <PropertyConfig("Trade Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property TradeDate As Boolean

        ''' <summary>
        ''' NewVolume, NewLimitPrice, NewStopPrice and NewMaxShow each have a Current flag in this
        ''' class, and none of the New flags defaults to True.
        ''' </summary>
        <PropertyConfig("New Volume", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property NewVolume As Boolean

        <PropertyConfig("New Limit", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property NewLimitPrice As Boolean

        <PropertyConfig("New Stop", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property NewStopPrice As Boolean

        ''' <summary>
        ''' CurrentMaxShow is the one Current flag that defaults to False, unlike CurrentVolume,
        ''' CurrentLimitPrice and CurrentStopPrice.
        ''' </summary>
        <PropertyConfig("Max Show", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property CurrentMaxShow As Boolean

        <PropertyConfig("New Max Show", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property NewMaxShow As Boolean

        <PropertyConfig("Trail Price", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property TrailPrice As Boolean

        <PropertyConfig("Action Price", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ActionPrice As Boolean

        ''' <summary>
        ''' The Summary_ prefix is part of the property name only; the labels do not all carry it,
        ''' as with Summary_Activation, which is labelled Activation.
        ''' </summary>
        <PropertyConfig("Summary Status", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Summary_Status As Boolean

        <PropertyConfig("Summary Volume", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Summary_Volume As Boolean

        <PropertyConfig("Activation", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Summary_Activation As Boolean

        <PropertyConfig("Exchange Order Ref", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Summary_ExchangeOrderRef As Boolean

        ''' <summary>
        ''' ExchangeOrderID and Summary_ExchangeOrderRef are different flags, with the different
        ''' labels Exchange Order ID and Exchange Order Ref.
        ''' </summary>
        <PropertyConfig("Exchange Order ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExchangeOrderID As Boolean

        ''' <summary>
        ''' ExchangeLoginID and ExecutingLoginID are labelled Exchange Login and Executing Login, so
        ''' the ID suffix appears only in the property names.
        ''' </summary>
        <PropertyConfig("Exchange Login", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExchangeLoginID As Boolean

        <PropertyConfig("Executing Login", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExecutingLoginID As Boolean

        ''' <summary>
        ''' The property Username is labelled User, and UserAddress is labelled User Address;
        ''' ImpliedUser, further down, is labelled Order User.
        ''' </summary>
        <PropertyConfig("User", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Username As Boolean

        <PropertyConfig("User Address", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property UserAddress As Boolean

        <PropertyConfig("Application", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AppName As Boolean

        <PropertyConfig("Open/Close", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OpenClose As Boolean

        <PropertyConfig("CTI", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property CTI As Boolean

        <PropertyConfig("Origin", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Origin As Boolean

        <PropertyConfig("Member Allocation", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property MemberAllocation As Boolean

        <PropertyConfig("Trader Allocation", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property TraderAllocation As Boolean

        <PropertyConfig("Customer Reference", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property CustomerReference As Boolean

        <PropertyConfig("Billing Fee", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property BillingFee As Boolean

        ''' <summary>
        ''' OmnibusAccount, RiskAccount and ExecutionAccount are further account flags, separate
        ''' from Account, and all are off by default.
        ''' </summary>
        <PropertyConfig("Omnibus Account", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OmnibusAccount As Boolean

        ''' <summary>
        ''' OrderLink and OrdersLinked are two distinct flags, labelled Order Link and Orders
        ''' Linked, and they differ only in name and label.
        ''' </summary>
        <PropertyConfig("Order Link", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OrderLink As Boolean

        <PropertyConfig("Orders Linked", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OrdersLinked As Boolean

        <PropertyConfig("Fills", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Fills As Boolean

        <PropertyConfig("Speed", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Speed As Boolean

        ''' <summary>
        ''' The property is Tag, but its label is Order Tag; the Admin flag TagList at the end is
        ''' labelled Order Tags.
        ''' </summary>
        <PropertyConfig("Order Tag", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property Tag As Boolean

        <PropertyConfig("Tag Relation ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property TagRelationID As Boolean

        ''' <summary>
        ''' LastTradingDate and ExpiryDate are distinct flags, and TradeDate above is a third date
        ''' flag.
        ''' </summary>
        <PropertyConfig("Last Trading Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property LastTradingDate As Boolean

        <PropertyConfig("Expiry Date", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExpiryDate As Boolean

        <PropertyConfig("SMP ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property SMPID As Boolean

        <PropertyConfig("ATS Regulatory ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ATSRegulatoryID As Boolean

        <PropertyConfig("Hosted At", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property HostedAt As Boolean

        <PropertyConfig("Controlled By", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ControlledBy As Boolean

        <PropertyConfig("Authorized Trader ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property AuthorizedTraderID As Boolean

        ''' <summary>
        ''' OrderSource and OrderSourceMethod are separate flags, and nothing in this class ties the
        ''' second to the first being on.
        ''' </summary>
        <PropertyConfig("Order Source", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OrderSource As Boolean

        <PropertyConfig("Order Source Method", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property OrderSourceMethod As Boolean

        <PropertyConfig("Risk Account", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property RiskAccount As Boolean

        <PropertyConfig("Execution Account", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ExecutionAccount As Boolean

        <PropertyConfig("Instruction Extra", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property InstructionExtra As Boolean

        <PropertyConfig("First Fill", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property FirstFillTime As Boolean

        <PropertyConfig("Last Fill", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property LastFillTime As Boolean

        ''' <summary>
        ''' PIQOrders and PIQContracts are labelled Orders Ahead and Contracts Ahead, so the labels
        ''' do not show the prefix.
        ''' </summary>
        <PropertyConfig("Orders Ahead", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property PIQOrders As Boolean

        <PropertyConfig("Contracts Ahead", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property PIQContracts As Boolean

        ''' <summary>
        ''' The three Implied flags have labels that start with Order (Order Text, Order User, Order
        ''' Firm), so the Implied part appears only in the property names.
        ''' </summary>
        <PropertyConfig("Order Text", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ImpliedOrderText As Boolean

        <PropertyConfig("Order User", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ImpliedUser As Boolean

        <PropertyConfig("Order Firm", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property ImpliedFirm As Boolean

        ''' <summary>
        ''' UniqueID is the last Starter flag; the next three differ from it in user level and in
        ''' group.
        ''' </summary>
        <PropertyConfig("Unique ID", "")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Starter)>
        <DefaultValue(False)>
        Public Property UniqueID As Boolean
        ''' <summary>
        ''' Chk1, Chk2 and TagList are the only flags with a CustomGroup, Advanced Columns, and the
        ''' only ones at the Admin level, so they stand apart from the 77 Starter flags above; all
        ''' three default to False.
        ''' </summary>
        <PropertyConfig("Order Check 1", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property Chk1 As Boolean

        ''' <summary>
        ''' Chk2 has the same attributes as Chk1 except for its label, Order Check 2.
        ''' </summary>
        <PropertyConfig("Order Check 2", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property Chk2 As Boolean

        ''' <summary>
        ''' TagList is labelled Order Tags, one letter away from Order Tag, the label of the Starter
        ''' flag Tag, so the two labels differ only by the plural.
        ''' </summary>
        <PropertyConfig("Order Tags", "", CustomGroup:="Advanced Columns")>
        <UserLevel(UserLevelAttribute.ConfigUserLevel.Admin)>
        <DefaultValue(False)>
        Public Property TagList As Boolean

    End Class
End Namespace
#Enable Warning BC42376
