' Requests creation of a market with a contract type, a strategy type and a set of legs, each
' carrying identifiers, ratio, side, price and option delta. Unlike the depth messages, it derives
' from Message directly and mostly uses plain BinaryWriter calls: length-prefixed strings, 32-bit
' integers for enums and counts, and 64-bit tick counts for dates. Legs live in LegList, a
' dictionary keyed by leg index. BuildMessageBytes and BuildMessageXML look legs up by indices 0
' to Count-1, which LegList.Validate confirms are all present, and ParseMessageBytes stores leg n
' under key n.
Imports System.IO
Imports System.Text

Public Class MsgMarketCreationRequest
  Inherits Message

#Region " Const "
  ''' <summary>
  ''' ParseMessageBytes has no version checks and reads every field whatever version arrives.
  ''' </summary>
  Private Const mciMessageVersion As Int16 = 2
#End Region

#Region " Public Class Members "
  Public RequestID As String
  Public MarketID As String
  Public ExpiryDate As Integer
  Public LastTradingDate As Date
  Public ContractType As ContractType
  Public StrategyType As StrategyType
  Public CreationTime As Date
  ''' <summary>
  ''' Created empty by InitMessageData and replaced with a fresh list by ParseMessageBytes.
  ''' </summary>
  Private moLegs As LegList
#End Region

#Region " Constructor "
  Public Sub New()
    MyBase.New(MessageType.MarketCreationRequest, MessageCategory.Misc, MsgMarketCreationRequest.mciMessageVersion)
  End Sub
  Public Sub New(piMessageVersion As Int16, pbData() As Byte)
    MyBase.New(MessageType.MarketCreationRequest, MessageCategory.Misc, piMessageVersion, MsgMarketCreationRequest.mciMessageVersion, pbData, True)
  End Sub
#End Region

#Region " New Methods "
#End Region

#Region " Implemented Methods "
  ''' <summary>
  ''' Strings start empty and moLegs has no entries, so a freshly made message writes a leg count of
  ''' zero.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    RequestID = ""
    MarketID = ""
    moLegs = New LegList
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemoryStream As MemoryStream
    Dim loMessageWriter As BinaryWriter

    loMemoryStream = New MemoryStream
    loMessageWriter = New BinaryWriter(loMemoryStream, Encoding.UTF8)

    ' BinaryWriter.Write(String) writes a length prefix then the UTF-8 bytes, and
    ' BinaryReader.ReadString reads that back. The header strings use this form rather than
    ' WriteShortString, so the encoding must match on both sides for each field.
    With loMessageWriter
      .Write(Message.IfNull(RequestID, ""))
      .Write(Message.IfNull(MarketID, ""))
      .Write(ExpiryDate)
      ' Only the tick count is sent, so the Date's Kind is not kept.
      .Write(LastTradingDate.Ticks)
      ' Enums go out as 32-bit integers, so renumbering ContractType or StrategyType changes what
      ' existing payloads mean.
      .Write(System.Convert.ToInt32(ContractType))
      .Write(System.Convert.ToInt32(StrategyType))
      .Write(CreationTime.Ticks)
      ' The loop below assumes keys 0 through Count-1. With keys {0, 2}, Count is 2, moLegs(1)
      ' returns Nothing, and the With block fails on it.
      .Write(moLegs.Count)
      For liIndex As Integer = 0 To moLegs.Count - 1
        ' Each leg is three short strings, then two length-prefixed strings, then ratio, side and
        ' price as Int32 and OptionDelta as Double, in the order the parse loop expects.
        With moLegs(liIndex)
          WriteShortString(loMessageWriter, .MarketID)
          WriteShortString(loMessageWriter, .ContractID)
          WriteShortString(loMessageWriter, .ExchangeID)
          loMessageWriter.Write(Message.IfNull(.MarketIDSource, ""))
          loMessageWriter.Write(Message.IfNull(.MarketIDDescription, ""))
          loMessageWriter.Write(.RatioQuantity)
          loMessageWriter.Write(System.Convert.ToInt32(.Side))
          loMessageWriter.Write(.Price)
          loMessageWriter.Write(.OptionDelta)
        End With
      Next
    End With

    Return loMemoryStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim loMemoryStream As MemoryStream
    Dim loMessageReader As BinaryReader

    loMemoryStream = New MemoryStream(pbData)
    loMessageReader = New BinaryReader(loMemoryStream, Encoding.UTF8)

    With loMessageReader
      RequestID = .ReadString
      MarketID = .ReadString
      ExpiryDate = .ReadInt32
      ' Rebuilt from ticks alone, so the resulting Date has Kind Unspecified.
      LastTradingDate = New Date(.ReadInt64)
      ContractType = CType(.ReadInt32, ContractType)
      StrategyType = CType(.ReadInt32, StrategyType)
      CreationTime = New Date(.ReadInt64)
      moLegs = New LegList
      ' The Int32 leg count is read once as the loop bound; a count of zero leaves moLegs empty.
      For liIndex As Integer = 0 To .ReadInt32 - 1
        Dim loLeg As New LegItem
        loLeg.MarketID = ReadShortString(loMessageReader)
        loLeg.ContractID = ReadShortString(loMessageReader)
        loLeg.ExchangeID = ReadShortString(loMessageReader)
        loLeg.MarketIDSource = .ReadString
        loLeg.MarketIDDescription = .ReadString
        loLeg.RatioQuantity = .ReadInt32
        loLeg.Side = CType(.ReadInt32, BuySell)
        loLeg.Price = .ReadInt32
        loLeg.OptionDelta = .ReadDouble
        ' Assigning through Items adds the key, so parsed legs sit under keys 0 to n-1 and pass
        ' Validate.
        moLegs.Items(liIndex) = loLeg
      Next
    End With
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDocument As New Xml.XmlDocument
    Dim loRoot As Xml.XmlNode

    loRoot = loDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    loDocument.AppendChild(loRoot)

    XMLUtil.SaveAttribute(loRoot, "RequestID", RequestID)
    XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
    XMLUtil.SaveAttribute(loRoot, "ExpiryDate", ExpiryDate)
    XMLUtil.SaveAttribute(loRoot, "LastTradingDate", LastTradingDate.ToString)
    XMLUtil.SaveAttribute(loRoot, "ContractType", ContractType.ToString)
    XMLUtil.SaveAttribute(loRoot, "StrategyType", StrategyType.ToString)
    XMLUtil.SaveAttribute(loRoot, "CreationTime", CreationTime.ToString)

    ' This is the dictionary's indexer, which throws KeyNotFoundException on a missing key rather
    ' than returning Nothing as LegList's default property does.
    For liIndex As Integer = 0 To moLegs.Count - 1
      moLegs.Items(liIndex).BuildMessageXML(loRoot)
    Next

    Return loRoot.OuterXml
  End Function
#End Region
#Region " Classes "
  ''' <summary>
  ''' A new leg defaults to ratio 1, side Sell, price 0, delta 0 and empty strings.
  ''' </summary>
  Public Class LegItem
    Public MarketID As String
    Public MarketIDSource As String
    Public MarketIDDescription As String
    Public ContractID As String
    Public ExchangeID As String
    Public RatioQuantity As Integer
    Public Side As BuySell
    Public Price As Integer
    Public OptionDelta As Double
    Public Sub New(psMarketID As String, psContractID As String, psExchangeID As String)
      ' Runs the default constructor first so every other field gets its default before the three
      ' IDs are set.
      Me.New()
      MarketID = psMarketID
      ContractID = psContractID
      ExchangeID = psExchangeID
    End Sub
    Public Sub New()
      InitMessageData()
    End Sub
    Public Sub InitMessageData()
      MarketID = ""
      MarketIDSource = ""
      MarketIDDescription = ""
      ContractID = ""
      ExchangeID = ""
      RatioQuantity = 1
      Side = BuySell.Sell
      Price = 0
      OptionDelta = 0
    End Sub
    Public Sub BuildMessageXML(poRoot As Xml.XmlNode)
      Dim loLeg As Xml.XmlNode
      loLeg = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
      poRoot.AppendChild(loLeg)
      XMLUtil.SaveAttribute(loLeg, "MarketID", MarketID)
      XMLUtil.SaveAttribute(loLeg, "MarketIDSource", MarketIDSource)
      XMLUtil.SaveAttribute(loLeg, "MarketIDDescription", MarketIDDescription)
      XMLUtil.SaveAttribute(loLeg, "ContractID", ContractID)
      XMLUtil.SaveAttribute(loLeg, "ExchangeID", ExchangeID)
      XMLUtil.SaveAttribute(loLeg, "RatioQuantity", RatioQuantity)
      ' Side is saved as its integer value, whereas the header saves its enums by name.
      XMLUtil.SaveAttribute(loLeg, "Side", CInt(Side))
      XMLUtil.SaveAttribute(loLeg, "Price", Price)
      XMLUtil.SaveAttribute(loLeg, "OptionDelta", OptionDelta)
    End Sub
  End Class
  ''' <summary>
  ''' Holds legs keyed by index rather than in sequence, so they can be added in any order and gaps
  ''' are possible until Validate runs.
  ''' </summary>
  Public Class LegList
    Private moCol As Dictionary(Of Integer, LegItem)
    ''' <summary>
    ''' Friend, so only code in this assembly can create a list.
    ''' </summary>
    Friend Sub New()
      moCol = New Dictionary(Of Integer, LegItem)
    End Sub
    ''' <summary>
    ''' If the index exists and all three IDs match, the existing leg stays with its ratio, side,
    ''' price and delta. If any ID differs, it is replaced by a fresh leg with defaults, and an
    ''' unused index adds a new leg.
    ''' </summary>
    Public Sub Add(piIndex As Integer, psMarketID As String, psContractID As String, psExchangeID As String)
      Dim loItem As LegItem = Nothing
      If moCol.TryGetValue(piIndex, loItem) Then
        If (loItem.MarketID <> psMarketID) OrElse (loItem.ContractID <> psContractID) OrElse (loItem.ExchangeID <> psExchangeID) Then
          moCol(piIndex) = New LegItem(psMarketID, psContractID, psExchangeID)
        End If
      Else
        moCol.Add(piIndex, New LegItem(psMarketID, psContractID, psExchangeID))
      End If
    End Sub
    ''' <summary>
    ''' Returns Nothing for an absent index instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
      Get
        Dim loItem As LegItem = Nothing
        moCol.TryGetValue(index, loItem)
        Return loItem
      End Get
    End Property
    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property
    ''' <summary>
    ''' Returns the dictionary itself, so callers can add or remove entries without going through
    ''' Add.
    ''' </summary>
    Public ReadOnly Property Items() As Dictionary(Of Integer, LegItem)
      Get
        Return moCol
      End Get
    End Property
    ''' <summary>
    ''' Walks indices upward from 0 until one is missing; if that index equals Count, the keys are
    ''' exactly 0 to Count-1 and Nothing is returned. Example: keys {0, 1, 3} stop at 2 with Count
    ''' 3, giving "Index 2 returned no item, Leg count: 3". An empty list returns Nothing at once.
    ''' </summary>
    Public Function Validate() As String
      Dim liIndex As Integer = 0
      Do
        Dim loLegItem As LegItem = Nothing
        If moCol.TryGetValue(liIndex, loLegItem) Then
          liIndex += 1
          Continue Do
        Else
          If liIndex = moCol.Count Then
            Return Nothing
          Else
            Return String.Format("Index {0} returned no item, Leg count: {1}", liIndex, moCol.Count)
          End If
        End If
      Loop
    End Function
  End Class
#End Region
End Class
