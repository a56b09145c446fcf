' Carries an account's balance or net liquidation value, its cash, imported net-liquidation
' figures and intraday adjustments as an AccountBalance message at version 5. Fields are written
' with plain BinaryWriter calls: strings are length-prefixed, doubles take 8 bytes, decimals take
' 16, and dates are stored as Int64 ticks. ParseMessageBytes reads them back in the same order and
' skips the imported net-liquidation block for version 1 payloads.
Imports System.IO
Imports System.Xml

Public Class MsgAccountBalance
    Inherits Message

    Private Const mciMessageVersion As Short = 5
    Public AccountID As String
    ''' <summary>
    ''' These are Doubles, unlike the Decimal imported figures, so values such as 0.1 are stored
    ''' approximately.
    ''' </summary>
    Public NetLiqOrBalance As Double
    Public Cash As Double
    Public ImportedNetLiq As Decimal
    Public ImportedIntradayFees As Decimal
    Public ImportedIntradayCommissions As Decimal
    Public ImportedIntradayCashAdjustments As Decimal
    Public ImportedNetLiqDate As Date
    Public PrevImportedNetLiq As Decimal
    Public PrevImportedNetLiqDate As Date
    Public BalanceDetails As String
    Public IsBalance As Boolean 'as opposed to NetLiq (ISO and AIM)

    Public Sub New()
        MyBase.New(MessageType.AccountBalance, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.AccountBalance, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True)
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

        ' The account passes through IfNull with an empty-string fallback, since
        ' BinaryWriter.Write throws on a Nothing string.
        moWriter.Write(IfNull(AccountID, ""))
        moWriter.Write(NetLiqOrBalance)
        moWriter.Write(Cash)
        moWriter.Write(ImportedNetLiq)
        ' Ticks round-trip through New Date on read, which restores the value but not its Kind.
        moWriter.Write(ImportedNetLiqDate.Ticks)
        moWriter.Write(PrevImportedNetLiq)
        moWriter.Write(PrevImportedNetLiqDate.Ticks)
        moWriter.Write(IfNull(BalanceDetails, ""))
        ' The three intraday decimals come after IsBalance on the wire, not next to ImportedNetLiq
        ' as they are declared.
        WriteBoolean(moWriter, IsBalance)
        moWriter.Write(ImportedIntradayFees)
        moWriter.Write(ImportedIntradayCommissions)
        moWriter.Write(ImportedIntradayCashAdjustments)

        Return moMS.ToArray
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMS As System.IO.MemoryStream
        Dim moReader As BinaryReader

        moMS = New MemoryStream(pbData)
        moReader = New BinaryReader(moMS, System.Text.Encoding.UTF8)

        ' The account is upper-cased, so a lower-case ID written out comes back changed.
        AccountID = UCase(moReader.ReadString)
        NetLiqOrBalance = moReader.ReadDouble
        Cash = moReader.ReadDouble
        ' Only these four reads depend on the version; BalanceDetails, IsBalance and the intraday
        ' decimals are read for every version.
        If MyBase.MessageVersion > 1 Then
            ImportedNetLiq = moReader.ReadDecimal
            ImportedNetLiqDate = New Date(moReader.ReadInt64)
            PrevImportedNetLiq = moReader.ReadDecimal
            PrevImportedNetLiqDate = New Date(moReader.ReadInt64)
        End If
        BalanceDetails = moReader.ReadString
        IsBalance = ReadBoolean(moReader)
        ImportedIntradayFees = moReader.ReadDecimal
        ImportedIntradayCommissions = moReader.ReadDecimal
        ImportedIntradayCashAdjustments = moReader.ReadDecimal
    End Sub


    Protected Overrides Function BuildMessageXML() As String
        Dim loMessage As New XmlDocument
        Dim loItem As XmlNode

        loItem = loMessage.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        loMessage.AppendChild(loItem)

        SaveAttribute(loItem, "AccountID", AccountID)
        ' Several attribute names differ from the field names: NetLiqOrBalance appears as Balance
        ' and IsBalance as IsBeginningBalance, so anything reading the XML must use the attribute
        ' names.
        SaveAttribute(loItem, "Balance", NetLiqOrBalance)
        SaveAttribute(loItem, "Cash", Cash)
        SaveAttribute(loItem, "ImportedNetLiq", ImportedNetLiq)
        SaveAttribute(loItem, "ImportedNetLiqDate", ImportedNetLiqDate)
        SaveAttribute(loItem, "PrevImportedNetLiq", PrevImportedNetLiq)
        SaveAttribute(loItem, "PrevImportedNetLiqDate", PrevImportedNetLiqDate)
        SaveAttribute(loItem, "BalanceDetails", BalanceDetails)
        SaveAttribute(loItem, "IsBeginningBalance", IsBalance)
        SaveAttribute(loItem, "ImportedIntradayFees", ImportedIntradayFees)
        SaveAttribute(loItem, "ImportedIntradayCommissons", ImportedIntradayCommissions)
        SaveAttribute(loItem, "ImportedIntradayCashAdjustments", ImportedIntradayCashAdjustments)

        Return loItem.OuterXml
    End Function
End Class
