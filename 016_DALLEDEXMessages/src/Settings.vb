' Two account messages are defined here: one holds a firm's settings for a single contract, the
' other holds a firm's own details. Each one writes all of its fields into a binary payload at its
' current version, and reads a payload back with gates on the sender's version. Fields the
' sender's version lacks get fixed defaults. Each class also renders its fields as a single XML
' element. The write order in BuildMessageBytes and the read order in ParseMessageBytes must match
' field for field. A new field must be added at the end of both, with a new version gate and a
' higher version constant.
Imports System.IO
Imports Newtonsoft.Json

Public Class MsgFirmContract : Inherits Message

  ''' <summary>
  ''' The version stamped on payloads from the parameterless constructor. Each step from 2 to 7
  ''' matches one gated block in ParseMessageBytes, so version 7 is the first that carries
  ''' ActiveMonth.
  ''' </summary>
  Private Const mciMessageVersion As Short = 7
  Public FirmID As String
  Public ExchangeID As String
  Public ContractID As String
  ''' <summary>
  ''' ThreeState lets an update say "no change": Apply skips Enabled when it is Unknown.
  ''' </summary>
  Public Enabled As ThreeState
  Public Margin As Double
  Public StrategyMargin As Double
  Public CustomerFee As Double
  Public MemberFee As Double
  ''' <summary>
  ''' On the wire this takes the short width (WriteInt/ReadInt with IntSize.Short), even though the
  ''' field is an Integer.
  ''' </summary>
  Public BlockExpiring As Integer
  Public BlockExpiringCanOverride As Boolean
  Public FixedMargin As Boolean
  Public AutoLiquidate As AutoLiquidateDetails
  Public ActiveMonth As ActiveMonthDetails

  'constructors

  Public Sub New()
    MyBase.New(MessageType.FirmContract, MessageCategory.Account, mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Used for received payloads. piMessageVersion is the sender's version, and the version gates in
  ''' ParseMessageBytes compare against it, not against mciMessageVersion.
  ''' </summary>
  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.FirmContract, MessageCategory.Account, piMessageVersion, _
               mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Gives the string fields and nested details non-null starting values. Numeric and Boolean
  ''' fields keep their type defaults of 0 and False.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    FirmID = ""
    ExchangeID = ""
    ContractID = ""
    Enabled = ThreeState.Unknown
    AutoLiquidate = New AutoLiquidateDetails
    ActiveMonth = New ActiveMonthDetails

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As New MemoryStream()
    Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    ' BinaryWriter.Write(String) writes a length prefix followed by the UTF-8 bytes, and
    ' ReadString reads the same form back. IfNull keeps a null field from reaching Write.
    loBW.Write(IfNull(Me.FirmID, ""))
    loBW.Write(IfNull(Me.ExchangeID, ""))
    loBW.Write(IfNull(Me.ContractID, ""))
    ' The enum goes out as its Int32 value, and ParseMessageBytes turns it back with DirectCast on
    ' ReadInt32. The two widths must stay the same.
    loBW.Write(Convert.ToInt32(Me.Enabled))
    loBW.Write(Me.Margin)
    loBW.Write(Me.StrategyMargin)
    loBW.Write(Me.CustomerFee)
    loBW.Write(Me.MemberFee)
    WriteInt(loBW, Me.BlockExpiring, IntSize.Short)
    WriteBoolean(loBW, Me.BlockExpiringCanOverride)
    WriteBoolean(loBW, Me.FixedMargin)
    ' The nested details travel as one length-prefixed string each, via ToInvariant here and
    ' FromInvariant on read.
    loBW.Write(AutoLiquidateDetails.ToInvariant(Me.AutoLiquidate))

    loBW.Write(ActiveMonthDetails.ToInvariant(Me.ActiveMonth))

    Return loMS.ToArray

  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    ' FirmID is uppercased on read but not on write, so a round trip normalises its case.
    ' ExchangeID and ContractID keep their case.
    Me.FirmID = UCase(loBR.ReadString)
    Me.ExchangeID = loBR.ReadString
    Me.ContractID = loBR.ReadString
    Me.Enabled = DirectCast(loBR.ReadInt32, ThreeState)
    Me.Margin = loBR.ReadDouble
    Me.StrategyMargin = loBR.ReadDouble

    ' Each gate reads the fields added at that version or uses a fallback. For example, a version
    ' 3 payload reads up to BlockExpiring, then gets BlockExpiringCanOverride = True, FixedMargin
    ' = False and fresh nested details.
    If MyBase.MessageVersion > 1 Then
      Me.CustomerFee = loBR.ReadDouble
      Me.MemberFee = loBR.ReadDouble
    Else
      Me.CustomerFee = 0
      Me.MemberFee = 0
    End If

    If MyBase.MessageVersion > 2 Then
      Me.BlockExpiring = ReadInt(loBR, IntSize.Short)
    Else
      Me.BlockExpiring = 0
    End If

    If MyBase.MessageVersion > 3 Then
      Me.BlockExpiringCanOverride = ReadBoolean(loBR)
    Else
      ' Older senders are treated as allowing the override, so the fallback is True rather than
      ' the Boolean default.
      Me.BlockExpiringCanOverride = True
    End If

    If MyBase.MessageVersion > 4 Then
      Me.FixedMargin = ReadBoolean(loBR)
    Else
      Me.FixedMargin = False
    End If

    If MyBase.MessageVersion > 5 Then
      Me.AutoLiquidate = AutoLiquidateDetails.FromInvariant(loBR.ReadString())
    Else
      Me.AutoLiquidate = New AutoLiquidateDetails
    End If

    If MyBase.MessageVersion > 6 Then
      Me.ActiveMonth = ActiveMonthDetails.FromInvariant(loBR.ReadString())
    Else
      Me.ActiveMonth = New ActiveMonthDetails
    End If

  End Sub

  ''' <summary>
  ''' Builds one element named after the MessageType, with one attribute per field. CustomerFee and
  ''' MemberFee are passed as Double.ToString text, which follows the current culture. The other
  ''' numbers go through SaveAttribute directly.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim loXMLDoc As New Xml.XmlDocument
    Dim loXMLNode As Xml.XmlNode
    loXMLNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loXMLDoc.AppendChild(loXMLNode)

    XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(loXMLNode, "ExchangeID", Me.ExchangeID)
    XMLUtil.SaveAttribute(loXMLNode, "ContractID", Me.ContractID)
    XMLUtil.SaveAttribute(loXMLNode, "Enabled", Me.Enabled.ToString)
    XMLUtil.SaveAttribute(loXMLNode, "Margin", Me.Margin)
    XMLUtil.SaveAttribute(loXMLNode, "StrategyMargin", Me.StrategyMargin)
    XMLUtil.SaveAttribute(loXMLNode, "CustomerFee", Me.CustomerFee.ToString)
    XMLUtil.SaveAttribute(loXMLNode, "MemberFee", Me.MemberFee.ToString)
    XMLUtil.SaveAttribute(loXMLNode, "BlockExpiring", Me.BlockExpiring)
    XMLUtil.SaveAttribute(loXMLNode, "BlockExpiringCanOverride", Me.BlockExpiringCanOverride)
    XMLUtil.SaveAttribute(loXMLNode, "FixedMargin", Me.FixedMargin)
    XMLUtil.SaveAttribute(loXMLNode, "AutoLiquidate", AutoLiquidateDetails.ToInvariant(Me.AutoLiquidate))
    XMLUtil.SaveAttribute(loXMLNode, "ActiveMonth", ActiveMonthDetails.ToInvariant(Me.ActiveMonth))

    Return loXMLDoc.OuterXml

  End Function

  ''' <summary>
  ''' Overwrites every field from poUpdate, including the IDs and zero or empty values. The one
  ''' exception is Enabled, which stays as it is when the update carries Unknown. A null poUpdate
  ''' fails at the first access.
  ''' </summary>
  Public Sub Apply(poUpdate As MsgFirmContract)

    If poUpdate.Enabled <> ThreeState.Unknown Then
      Me.Enabled = poUpdate.Enabled
    End If

    Me.FirmID = poUpdate.FirmID
    Me.ExchangeID = poUpdate.ExchangeID
    Me.ContractID = poUpdate.ContractID
    Me.Margin = poUpdate.Margin
    Me.StrategyMargin = poUpdate.StrategyMargin
    Me.CustomerFee = poUpdate.CustomerFee
    Me.MemberFee = poUpdate.MemberFee
    Me.BlockExpiring = poUpdate.BlockExpiring
    Me.BlockExpiringCanOverride = poUpdate.BlockExpiringCanOverride
    Me.FixedMargin = poUpdate.FixedMargin
    Me.AutoLiquidate = poUpdate.AutoLiquidate
    Me.ActiveMonth = poUpdate.ActiveMonth

  End Sub

End Class

Public Class MsgFirmDetails : Inherits Message

  ''' <summary>
  ''' Version 16 is the first that carries AutoLiqJSON. Each earlier step from 2 to 15 matches one
  ''' gate in ParseMessageBytes.
  ''' </summary>
  Private Const mciMessageVersion As Short = 16
  Public FirmID As String
  Public Firm As String
  Public Description As String
  Public Enabled As Boolean
  Public ParentFirmID As String
  Public [Alias] As String
  Public BrandName As String
  Public Statements As Boolean
  Public Salesman As String
  Public AdministratorUserID As String
  Public PwdComplexity As Boolean
  Public PwdExpireDays As Integer
  Public PwdHistoryDays As Integer
  Public HasLiveSim As Boolean
  Public MaxClipSize As Integer
  Public MaxPosition As Integer
  Public UsePremium As Boolean
  Public PwdLockout As Integer
  Public EditMargin As Boolean
  Public PreTradeDisabled As Boolean
  Public Balance As Double
  Public AlertEmail As String
  Public AlertRepeatDelay As Integer
  Public NewBackofficeImport As Boolean
  Public ExpireExchangeAccess As Boolean
  Public AlgoIdentifiers As AlgoIdentifierDetails
  Public TriggerActionJSON As String
  ''' <summary>
  ''' This field is never exposed, but it is still written and read at version 14 and above. It
  ''' keeps TriggerActionJSON and AutoLiqJSON at the byte positions readers expect.
  ''' </summary>
  Private UnusedPlaceholder As Boolean
  Public AutoLiqJSON As String

  'constructors

  Public Sub New()
    MyBase.New(MessageType.FirmDetails, MessageCategory.Account, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.FirmDetails, MessageCategory.Account, piMessageVersion, _
               mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' PwdExpireDays 100000, PwdLockout 5 and AlertRepeatDelay 5 match the parse fallbacks for older
  ''' senders. HasLiveSim, the size limits and Balance stay 0 or False.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    Me.FirmID = ""
    Me.Firm = ""
    Me.Description = ""
    Me.ParentFirmID = ""
    Me.Alias = ""
    Me.BrandName = ""
    Me.Statements = False
    Me.Salesman = ""
    Me.AdministratorUserID = ""
    Me.PwdComplexity = False
    Me.PwdExpireDays = 100000
    Me.PwdHistoryDays = 0
    Me.PwdLockout = 5
    Me.AlertEmail = ""
    Me.AlertRepeatDelay = 5
    Me.NewBackofficeImport = False
    Me.ExpireExchangeAccess = False
    Me.AlgoIdentifiers = New AlgoIdentifierDetails

    Me.TriggerActionJSON = ""
    Me.AutoLiqJSON = ""

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim loMS As New MemoryStream()
    Dim loBW As New BinaryWriter(loMS, System.Text.Encoding.UTF8)

    loBW.Write(IfNull(Me.FirmID, ""))
    loBW.Write(IfNull(Me.Firm, ""))
    loBW.Write(IfNull(Me.Description, ""))
    ' Enabled, Statements and PwdComplexity use BinaryWriter's own Boolean write and are read with
    ' loBR.ReadBoolean. The later flags use the WriteBoolean/ReadBoolean helpers. Each field must
    ' keep the same pair on both sides.
    loBW.Write(Me.Enabled)
    loBW.Write(IfNull(Me.ParentFirmID, ""))
    loBW.Write(IfNull(Me.Alias, ""))
    loBW.Write(IfNull(Me.BrandName, ""))
    loBW.Write(Me.Statements)
    loBW.Write(IfNull(Me.Salesman, ""))
    loBW.Write(IfNull(Me.AdministratorUserID, ""))
    loBW.Write(Me.PwdComplexity)
    loBW.Write(Me.PwdExpireDays)
    loBW.Write(Me.PwdHistoryDays)
    WriteBoolean(loBW, Me.HasLiveSim)
    loBW.Write(Me.MaxClipSize)
    loBW.Write(Me.MaxPosition)
    loBW.Write(Me.PwdLockout)
    WriteBoolean(loBW, Me.EditMargin)
    WriteBoolean(loBW, Me.PreTradeDisabled)
    loBW.Write(Me.Balance)
    ' AlertEmail uses the WriteShortString/ReadShortString pair, not the length-prefixed string
    ' form the other text fields use.
    WriteShortString(loBW, Me.AlertEmail)
    loBW.Write(Me.AlertRepeatDelay)
    WriteBoolean(loBW, Me.NewBackofficeImport)
    ' UsePremium sits here, after NewBackofficeImport, because it arrived at version 11. The wire
    ' order follows the version order, not the field declaration order.
    WriteBoolean(loBW, Me.UsePremium)
    WriteBoolean(loBW, Me.ExpireExchangeAccess)
    loBW.Write(AlgoIdentifierDetails.ToInvariant(Me.AlgoIdentifiers))
    WriteBoolean(loBW, Me.UnusedPlaceholder)
    loBW.Write(IfNull(Me.TriggerActionJSON, ""))
    loBW.Write(IfNull(Me.AutoLiqJSON, ""))

    Return loMS.ToArray

  End Function

  ''' <summary>
  ''' Reads the fields in write order and stops after the last block the sender's version allows.
  ''' Any field beyond that keeps the fallback shown in its Else branch.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Dim loMS As New MemoryStream(pbData)
    Dim loBR As New BinaryReader(loMS, System.Text.Encoding.UTF8)

    Me.FirmID = UCase(loBR.ReadString)
    Me.Firm = loBR.ReadString
    Me.Description = loBR.ReadString
    Me.Enabled = loBR.ReadBoolean
    ' ParentFirmID is uppercased like FirmID, so parent lookups compare in one case.
    Me.ParentFirmID = UCase(loBR.ReadString)


    If Me.MessageVersion > 1 Then
      Me.Alias = loBR.ReadString
      Me.BrandName = loBR.ReadString
      Me.Statements = loBR.ReadBoolean
      Me.Salesman = loBR.ReadString
    Else
      Me.Alias = ""
      Me.BrandName = ""
      Me.Statements = False
      Me.Salesman = ""
    End If

    If Me.MessageVersion > 2 Then
      Me.AdministratorUserID = loBR.ReadString
    Else
      Me.AdministratorUserID = ""
    End If

    If Me.MessageVersion > 3 Then
      Me.PwdComplexity = loBR.ReadBoolean
      Me.PwdExpireDays = loBR.ReadInt32
      Me.PwdHistoryDays = loBR.ReadInt32
    Else
      Me.PwdComplexity = False
      Me.PwdExpireDays = 100000
      Me.PwdHistoryDays = 0
    End If

    If Me.MessageVersion > 4 Then
      Me.HasLiveSim = ReadBoolean(loBR)
    Else
      Me.HasLiveSim = False
    End If

    If Me.MessageVersion > 5 Then
      Me.MaxClipSize = loBR.ReadInt32
      Me.MaxPosition = loBR.ReadInt32
    Else
      Me.MaxClipSize = 0
      Me.MaxPosition = 0
    End If

    If Me.MessageVersion > 6 Then
      Me.PwdLockout = loBR.ReadInt32
    Else
      Me.PwdLockout = 5
    End If


    ' For example, a version 8 payload reads EditMargin, PreTradeDisabled and Balance here. It
    ' then falls back to AlertEmail "" and AlertRepeatDelay 5, and to False or empty for
    ' everything after. Senders older than 8 get EditMargin and PreTradeDisabled as True.
    If Me.MessageVersion > 7 Then
      Me.EditMargin = ReadBoolean(loBR)
      Me.PreTradeDisabled = ReadBoolean(loBR)
      Me.Balance = loBR.ReadDouble
    Else
      Me.EditMargin = True
      Me.PreTradeDisabled = True
      Me.Balance = 0
    End If

    If Me.MessageVersion > 8 Then
      Me.AlertEmail = ReadShortString(loBR)
      Me.AlertRepeatDelay = loBR.ReadInt32
    Else
      Me.AlertEmail = ""
      Me.AlertRepeatDelay = 5
    End If

    If Me.MessageVersion > 9 Then
      Me.NewBackofficeImport = ReadBoolean(loBR)
    Else
      Me.NewBackofficeImport = False
    End If

    If Me.MessageVersion > 10 Then
      Me.UsePremium = ReadBoolean(loBR)
    Else
      Me.UsePremium = False
    End If

    If Me.MessageVersion > 11 Then
      Me.ExpireExchangeAccess = ReadBoolean(loBR)
    Else
      Me.ExpireExchangeAccess = False
    End If

    ' AlgoIdentifiers travels as one ToInvariant string and is rebuilt with FromInvariant.
    ' Versions before 13 get a fresh, empty instance.
    If Me.MessageVersion > 12 Then
      Me.AlgoIdentifiers = AlgoIdentifierDetails.FromInvariant(loBR.ReadString())
    Else
      Me.AlgoIdentifiers = New AlgoIdentifierDetails
    End If
    If Me.MessageVersion > 13 Then
      Me.UnusedPlaceholder = ReadBoolean(loBR)
    Else
      Me.UnusedPlaceholder = False
    End If

    If Me.MessageVersion > 14 Then
      Me.TriggerActionJSON = loBR.ReadString
    Else
      Me.TriggerActionJSON = ""
    End If

    If Me.MessageVersion > 15 Then
      Me.AutoLiqJSON = loBR.ReadString
    Else
      Me.AutoLiqJSON = ""
    End If

  End Sub

  ''' <summary>
  ''' Renders every public field as an attribute of one element named after the MessageType.
  ''' UnusedPlaceholder is left out, and the result is the element's own OuterXml.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Dim loXMLDoc As New Xml.XmlDocument
    Dim loXMLNode As Xml.XmlNode
    loXMLNode = loXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loXMLDoc.AppendChild(loXMLNode)

    XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
    XMLUtil.SaveAttribute(loXMLNode, "Firm", Me.Firm)
    XMLUtil.SaveAttribute(loXMLNode, "Description", Me.Description)
    XMLUtil.SaveAttribute(loXMLNode, "Enabled", Me.Enabled)
    XMLUtil.SaveAttribute(loXMLNode, "ParentFirmID", Me.ParentFirmID)
    XMLUtil.SaveAttribute(loXMLNode, "Alias", Me.Alias)
    XMLUtil.SaveAttribute(loXMLNode, "BrandName", Me.BrandName)
    XMLUtil.SaveAttribute(loXMLNode, "Statements", Me.Statements)
    XMLUtil.SaveAttribute(loXMLNode, "Salesman", Me.Salesman)
    XMLUtil.SaveAttribute(loXMLNode, "AdministratorUserID", Me.AdministratorUserID)
    XMLUtil.SaveAttribute(loXMLNode, "PwdComplexity", Me.PwdComplexity)
    XMLUtil.SaveAttribute(loXMLNode, "PwdExpireDays", Me.PwdExpireDays)
    XMLUtil.SaveAttribute(loXMLNode, "PwdHistoryDays", Me.PwdHistoryDays)
    XMLUtil.SaveAttribute(loXMLNode, "HasLiveSim", Me.HasLiveSim)
    XMLUtil.SaveAttribute(loXMLNode, "MaxClipSize", Me.MaxClipSize)
    XMLUtil.SaveAttribute(loXMLNode, "MaxPosition", Me.MaxPosition)
    XMLUtil.SaveAttribute(loXMLNode, "PwdLockout", Me.PwdLockout)
    XMLUtil.SaveAttribute(loXMLNode, "EditMargin", Me.EditMargin)
    XMLUtil.SaveAttribute(loXMLNode, "PreTradeDisabled", Me.PreTradeDisabled)
    XMLUtil.SaveAttribute(loXMLNode, "Balance", Me.Balance)
    XMLUtil.SaveAttribute(loXMLNode, "AlertEmail", Me.AlertEmail)
    XMLUtil.SaveAttribute(loXMLNode, "AlertRepeatDelay", Me.AlertRepeatDelay)
    XMLUtil.SaveAttribute(loXMLNode, "NewBackofficeImport", Me.NewBackofficeImport)
    XMLUtil.SaveAttribute(loXMLNode, "UsePremium", Me.UsePremium)
    XMLUtil.SaveAttribute(loXMLNode, "ExpireExchangeAccess", Me.ExpireExchangeAccess)
    XMLUtil.SaveAttribute(loXMLNode, "AlgoIdentifiers", AlgoIdentifierDetails.ToInvariant(Me.AlgoIdentifiers))
    XMLUtil.SaveAttribute(loXMLNode, "TriggerActionJSON", Me.TriggerActionJSON)
    XMLUtil.SaveAttribute(loXMLNode, "AutoLiqJSON", Me.AutoLiqJSON)

    Return loXMLNode.OuterXml

  End Function

End Class
