' Carries the same balance data as MsgAccountBalance, but with nullable decimals and no Cash
' field, as an AccountBalance2 message at version 1. Nullable decimals go through the 7-bit
' nullable helpers, while the account, dates, details and flag use plain BinaryWriter calls.
' Parsing reads the same sequence with no version branch, and the XML output leaves out some
' fields when they have no value.
Imports System.Xml
Imports System.IO

Public Class MsgAccountBalance2
    Inherits Message

    Private Const mciMessageVersion As Short = 1
    Public AccountID As String

    Public NetLiqOrBalance As Nullable(Of Decimal)
    Public ImportedNetLiq As Nullable(Of Decimal)
    Public ImportedIntradayFees As Nullable(Of Decimal)
    Public ImportedIntradayCommissions As Nullable(Of Decimal)
    Public ImportedIntradayCashAdjustments As Nullable(Of Decimal)
    ''' <summary>
    ''' Dates are not nullable, so an unset date is written as zero ticks and read back as Date's
    ''' default.
    ''' </summary>
    Public ImportedNetLiqDate As Date
    Public PrevImportedNetLiq As Nullable(Of Decimal)
    Public PrevImportedNetLiqDate As Date
    Public BalanceDetails As String
    Public IsBalance As Boolean 'as opposed to NetLiq (ISO and AIM)

    Public Sub New()
        MyBase.New(MessageType.AccountBalance2, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountBalance2, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
    End Sub


    Protected Overrides Sub InitMessageData()
        AccountID = ""
    End Sub


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMS As MemoryStream
        Dim moWriter As BinaryWriter

        'Create memory stream that we'll write data to
        moMS = New MemoryStream()
        moWriter = New BinaryWriter(moMS, System.Text.Encoding.UTF8)

        moWriter.Write(IfNull(AccountID, ""))
        ' The order here is NetLiqOrBalance, ImportedNetLiq, ImportedNetLiqDate,
        ' PrevImportedNetLiq, PrevImportedNetLiqDate, then details, flag and intraday values;
        ' ParseMessageBytes must follow it exactly.
        Write7BitDecimalN(moWriter, NetLiqOrBalance)
        Write7BitDecimalN(moWriter, ImportedNetLiq)
        moWriter.Write(ImportedNetLiqDate.Ticks)
        Write7BitDecimalN(moWriter, PrevImportedNetLiq)
        moWriter.Write(PrevImportedNetLiqDate.Ticks)
        moWriter.Write(IfNull(BalanceDetails, ""))
        WriteBoolean(moWriter, IsBalance)
        Write7BitDecimalN(moWriter, ImportedIntradayFees)
        Write7BitDecimalN(moWriter, ImportedIntradayCommissions)
        Write7BitDecimalN(moWriter, ImportedIntradayCashAdjustments)

        Return moMS.ToArray
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMS As System.IO.MemoryStream
        Dim moReader As BinaryReader

        moMS = New MemoryStream(pbData)
        moReader = New BinaryReader(moMS, System.Text.Encoding.UTF8)

        ' AccountID is read with ReadString and upper-cased, matching the length-prefixed Write on
        ' the other side.
        AccountID = UCase(moReader.ReadString)
        NetLiqOrBalance = Read7BitDecimalN(moReader)
        ImportedNetLiq = Read7BitDecimalN(moReader)
        ImportedNetLiqDate = New Date(moReader.ReadInt64)
        PrevImportedNetLiq = Read7BitDecimalN(moReader)
        PrevImportedNetLiqDate = New Date(moReader.ReadInt64)
        BalanceDetails = moReader.ReadString
        IsBalance = ReadBoolean(moReader)
        ImportedIntradayFees = Read7BitDecimalN(moReader)
        ImportedIntradayCommissions = Read7BitDecimalN(moReader)
        ImportedIntradayCashAdjustments = Read7BitDecimalN(moReader)
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim loMessage As New XmlDocument
        Dim loItem As XmlNode

        loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loMessage.AppendChild(loItem)

        SaveAttribute(loItem, "AccountID", AccountID)
        ' This field is passed while still nullable, unlike the others, which are unwrapped first.
        SaveAttribute(loItem, "Balance", NetLiqOrBalance)
        ' GetValueOrDefault turns a missing ImportedNetLiq into zero, so the XML cannot tell a
        ' missing value from zero for this field.
        SaveAttribute(loItem, "ImportedNetLiq", ImportedNetLiq.GetValueOrDefault)
        SaveAttribute(loItem, "ImportedNetLiqDate", ImportedNetLiqDate)
        ' These nullable fields are left out entirely when empty: PrevImportedNetLiq = Nothing
        ' gives no PrevImportedNetLiq attribute, while 0 gives one with zero.
        If PrevImportedNetLiq.HasValue Then SaveAttribute(loItem, "PrevImportedNetLiq", PrevImportedNetLiq.GetValueOrDefault)
        ' Date attributes are always written, even at the default value.
        SaveAttribute(loItem, "PrevImportedNetLiqDate", PrevImportedNetLiqDate)
        SaveAttribute(loItem, "BalanceDetails", BalanceDetails)
        SaveAttribute(loItem, "IsBeginningBalance", IsBalance)
        If ImportedIntradayFees.HasValue Then SaveAttribute(loItem, "ImportedIntradayFees", ImportedIntradayFees.GetValueOrDefault)
        If ImportedIntradayCommissions.HasValue Then SaveAttribute(loItem, "ImportedIntradayCommissions", ImportedIntradayCommissions.GetValueOrDefault)
        If ImportedIntradayCashAdjustments.HasValue Then SaveAttribute(loItem, "ImportedIntradayCashAdjustments", ImportedIntradayCashAdjustments.GetValueOrDefault)

        Return loItem.OuterXml
    End Function
End Class
