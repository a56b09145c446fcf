' Carries back-office balance details for one account as a Message of type AccountBOBalanceDetails
' in the Account category. The parameterless constructor builds an outgoing message at version 3,
' and the second constructor hands received bytes and their version to the base Message.
' BuildMessageBytes and ParseMessageBytes must walk the same 23 fields in the same order, because
' nothing in the byte stream names a field. BuildMessageXML emits those fields, in that order, as
' attributes of one element.
Imports System.Xml
Imports System.IO

Public Class MsgAccountBOBalanceDetails
    Inherits Message

    ''' <summary>
    ''' Current layout version, passed to the base in both constructors; ParseMessageBytes does not
    ''' branch on the received version.
    ''' </summary>
    Private Const mciMessageVersion As Short = 3

    Public Account As String
    ''' <summary>
    ''' Still written and read at its slot in the byte layout, so dropping it would shift every
    ''' later field.
    ''' </summary>
    <Obsolete("No Longer Supported")> Public NetLiq As Decimal
    Public NetCashOperations As Decimal
    ''' <summary>
    ''' InitMessageData never sets it, so an unset date goes out as Date's default value.
    ''' </summary>
    Public CycleDate As Date
    Public Currency As String
    Public AdminAction As Integer
    Public AccountName As String
    Public FirmCode As String
    Public OfficeCode As String
    Public SalesCode As String
    Public TotalEndingCashBalance As Decimal
    Public PurchasingPower As Decimal
    Public StartOfDayNetLiquidationValue As Decimal
    Public MarginCredit As Decimal
    Public IntradayCommissionsApplied As Decimal
    Public IntradayFeesApplied As Decimal
    Public SecuritiesOnDeposit As Decimal
    Public InitialMargin As Decimal
    Public InitialMarginNominal As Decimal
    Public InitialMarginIncludingOrders As Decimal
    Public MaintenanceMargin As Decimal
    Public MaintenanceMarginNominal As Decimal
    Public MaintenanceMarginIncludingOrders As Decimal

    Public Sub New()
        MyBase.New(MessageType.AccountBOBalanceDetails, MessageCategory.Account, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' For received data: the sender's version, this class's version and the payload go to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountBOBalanceDetails, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    ''' <summary>
    ''' Only the six strings get empty values; the numbers and the date keep their type defaults
    ''' (zero, and the minimum Date).
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Account = ""
        Currency = ""
        AccountName = ""
        FirmCode = ""
        OfficeCode = ""
        SalesCode = ""
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMS As MemoryStream
        Dim moWriter As BinaryWriter

        'Create memory stream that we'll write data to
        moMS = New MemoryStream()
        moWriter = New BinaryWriter(moMS, System.Text.Encoding.UTF8)

        ' The write order differs from the declaration order: Currency follows NetCashOperations
        ' and comes before CycleDate, and ParseMessageBytes mirrors exactly this sequence.
        WriteShortString(moWriter, Account)
        Write7BitDecimal(moWriter, NetLiq)
        Write7BitDecimal(moWriter, NetCashOperations)
        WriteShortString(moWriter, Currency)
        Write7BitDatetime(moWriter, CycleDate)
        ' AdminAction is the only integer field, and it uses the 7-bit integer helper rather than
        ' the decimal one.
        Write7BitInt(moWriter, AdminAction)
        WriteShortString(moWriter, AccountName)
        WriteShortString(moWriter, FirmCode)
        WriteShortString(moWriter, OfficeCode)
        WriteShortString(moWriter, SalesCode)
        ' The remaining 13 decimals follow in a fixed run; a field appended after
        ' MaintenanceMarginIncludingOrders here needs the matching read at the end of
        ' ParseMessageBytes.
        Write7BitDecimal(moWriter, TotalEndingCashBalance)
        Write7BitDecimal(moWriter, PurchasingPower)
        Write7BitDecimal(moWriter, StartOfDayNetLiquidationValue)
        Write7BitDecimal(moWriter, MarginCredit)
        Write7BitDecimal(moWriter, IntradayCommissionsApplied)
        Write7BitDecimal(moWriter, IntradayFeesApplied)
        Write7BitDecimal(moWriter, SecuritiesOnDeposit)
        Write7BitDecimal(moWriter, InitialMargin)
        Write7BitDecimal(moWriter, InitialMarginNominal)
        Write7BitDecimal(moWriter, InitialMarginIncludingOrders)
        Write7BitDecimal(moWriter, MaintenanceMargin)
        Write7BitDecimal(moWriter, MaintenanceMarginNominal)
        Write7BitDecimal(moWriter, MaintenanceMarginIncludingOrders)

        ' ToArray returns only the bytes written, not the stream's spare capacity.
        Return moMS.ToArray
    End Function


    ''' <summary>
    ''' There is no version check: every field is read for any incoming version, so the payload must
    ''' hold all 23 fields in write order.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMS As System.IO.MemoryStream
        Dim moReader As BinaryReader

        moMS = New MemoryStream(pbData)
        moReader = New BinaryReader(moMS, System.Text.Encoding.UTF8)

        Account = ReadShortString(moReader)
        NetLiq = Read7BitDecimal(moReader)
        NetCashOperations = Read7BitDecimal(moReader)
        Currency = ReadShortString(moReader)
        ' CycleDate is read fifth, after Currency, matching the writer.
        CycleDate = Read7BitDatetime(moReader)
        AdminAction = Read7BitInt(moReader)
        AccountName = ReadShortString(moReader)
        FirmCode = ReadShortString(moReader)
        OfficeCode = ReadShortString(moReader)
        SalesCode = ReadShortString(moReader)
        TotalEndingCashBalance = Read7BitDecimal(moReader)
        PurchasingPower = Read7BitDecimal(moReader)
        StartOfDayNetLiquidationValue = Read7BitDecimal(moReader)
        MarginCredit = Read7BitDecimal(moReader)
        IntradayCommissionsApplied = Read7BitDecimal(moReader)
        IntradayFeesApplied = Read7BitDecimal(moReader)
        SecuritiesOnDeposit = Read7BitDecimal(moReader)
        InitialMargin = Read7BitDecimal(moReader)
        InitialMarginNominal = Read7BitDecimal(moReader)
        InitialMarginIncludingOrders = Read7BitDecimal(moReader)
        MaintenanceMargin = Read7BitDecimal(moReader)
        MaintenanceMarginNominal = Read7BitDecimal(moReader)
        MaintenanceMarginIncludingOrders = Read7BitDecimal(moReader)
    End Sub


    ''' <summary>
    ''' Builds a detached XmlDocument whose root element is named after the MessageType property,
    ''' and returns that element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loMessage As New XmlDocument
        Dim loItem As XmlNode

        loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loMessage.AppendChild(loItem)

        SaveAttribute(loItem, "Account", Account)
        ' The obsolete NetLiq is still emitted, and the attributes follow the byte order rather
        ' than the declaration order.
        SaveAttribute(loItem, "NetLiq", NetLiq)
        SaveAttribute(loItem, "NetCashOperations", NetCashOperations)
        SaveAttribute(loItem, "Currency", Currency)
        SaveAttribute(loItem, "CycleDate", CycleDate)
        SaveAttribute(loItem, "AdminAction", AdminAction)
        SaveAttribute(loItem, "AccountName", AccountName)
        SaveAttribute(loItem, "FirmCode", FirmCode)
        SaveAttribute(loItem, "OfficeCode", OfficeCode)
        SaveAttribute(loItem, "SalesCode", SalesCode)
        SaveAttribute(loItem, "TotalEndingCashBalance", TotalEndingCashBalance)
        SaveAttribute(loItem, "PurchasingPower", PurchasingPower)
        SaveAttribute(loItem, "StartOfDayNetLiquidationValue", StartOfDayNetLiquidationValue)
        SaveAttribute(loItem, "MarginCredit", MarginCredit)
        SaveAttribute(loItem, "IntradayCommissionsApplied", IntradayCommissionsApplied)
        SaveAttribute(loItem, "IntradayFeesApplied", IntradayFeesApplied)
        SaveAttribute(loItem, "SecuritiesOnDeposit", SecuritiesOnDeposit)
        SaveAttribute(loItem, "InitialMargin", InitialMargin)
        SaveAttribute(loItem, "InitialMarginNominal", InitialMarginNominal)
        SaveAttribute(loItem, "InitialMarginIncludingOrders", InitialMarginIncludingOrders)
        SaveAttribute(loItem, "MaintenanceMargin", MaintenanceMargin)
        SaveAttribute(loItem, "MaintenanceMarginNominal", MaintenanceMarginNominal)
        SaveAttribute(loItem, "MaintenanceMarginIncludingOrders", MaintenanceMarginIncludingOrders)

        Return loItem.OuterXml
    End Function
End Class
