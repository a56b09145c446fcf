' Defines a complex instrument with its list of legs and converts it to and from a fixed binary
' layout and to XML. InitData sets defaults for exchange, ID source, instrument type, both
' currencies and match algorithm. WriteBytes writes fixed-width fields, a 17-byte zero filler, a
' 16-bit leg count, and then each leg followed by a 9-byte filler. ReadBytes walks the same
' layout, skips the fillers without checking them, and builds Legs as a new list.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketComplexInstrumentDefinition
    Inherits MiaxAppMarketBase

    Public Class ComplexInstrumentLeg
        Public InstrumentID As UInteger
        Public LegRatioAndSide As Integer
        Public MaturityMonthYear As DateTime
    End Class

    Public StrategyID As UInt32
    Public UnderlyingAssetType As AssetType
    Public UnderlyingAsset As String
    Public ProductGroupCode As String
    Public SpreadType As SpreadType
    Public Exchange As String
    Public InstrumentIDSource As InstrumentIDSource
    Public InstrumentType As InstrumentType
    Public Currency As Byte
    Public SettlementCurrency As Byte
    Public MatchAlgorithm As MatchAlgorithm
    Public MinimumSize As UInteger
    Public MaximumSize As UInteger
    Public Tick As Decimal
    Public UnitOfMeasure As String
    Public UnitOfMeasureQuantity As UInteger
    Public TradingCollarVariationType As TradingCollarVariationType
    Public TradingCollarVariation As Decimal
    ''' <summary>
    ''' Neither InitData nor the parameterless constructor creates this list, so it must be set
    ''' before WriteBytes or WriteXML, which both loop over it. ReadBytes replaces it with a new
    ''' list.
    ''' </summary>
    Public Legs As List(Of ComplexInstrumentLeg)
    ''' <summary>
    ''' Nothing ever writes to this array, so the filler sent on the wire is all zero bytes. Its
    ''' length must match the 17 bytes that ReadBytes skips.
    ''' </summary>
    Private ReadOnly Padding(16) As Byte    ' 17 bytes padding
    ''' <summary>
    ''' Written once after each leg. It must stay the same length as the 9 bytes that ReadBytes
    ''' skips for each leg.
    ''' </summary>
    Private ReadOnly LegPadding(8) As Byte  ' 9 bytes padding

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.ComplexInstrumentDefinition
        Me.Exchange = "XMGE"
        Me.InstrumentIDSource = InstrumentIDSource.Exchange
        Me.InstrumentType = InstrumentType.Futures
        ' Asc returns the character code, so both currency bytes default to 85, the code for "U".
        Me.Currency = Asc("U")
        Me.SettlementCurrency = Asc("U")
        Me.MatchAlgorithm = MatchAlgorithm.Price
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)

        Writer.Write(Me.StrategyID)
        Writer.Write(CByte(Me.UnderlyingAssetType))
        ' The fixed widths 4, 6, 4 and 5 must match the lengths that ReadPaddedString uses in
        ' ReadBytes, or every later field shifts.
        WritePaddedString(Writer, Me.UnderlyingAsset, 4)
        WritePaddedString(Writer, Me.ProductGroupCode, 6)
        Writer.Write(CByte(Me.SpreadType))
        WritePaddedString(Writer, Me.Exchange, 4)
        Writer.Write(CByte(Me.InstrumentIDSource))
        Writer.Write(CByte(Me.InstrumentType))
        Writer.Write(Me.Currency)
        Writer.Write(Me.SettlementCurrency)
        Writer.Write(CByte(Me.MatchAlgorithm))
        Writer.Write(Me.MinimumSize)
        Writer.Write(Me.MaximumSize)
        WritePrice9(Writer, Me.Tick)
        WritePaddedString(Writer, Me.UnitOfMeasure, 5)
        Writer.Write(Me.UnitOfMeasureQuantity)
        Writer.Write(CByte(Me.TradingCollarVariationType))
        WritePrice9(Writer, Me.TradingCollarVariation)
        Writer.Write(Padding)
        ' CUShort is a checked conversion, so more than 65535 legs raises OverflowException. An
        ' empty list writes a count of 0 and no leg records.
        Writer.Write(CUShort(Legs.Count))
        For Each Leg In Legs
            Writer.Write(Leg.InstrumentID)
            Writer.Write(Leg.LegRatioAndSide)
            WriteMonthYear(Writer, Leg.MaturityMonthYear)
            Writer.Write(LegPadding)
        Next
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)

        Me.StrategyID = Reader.ReadUInt32
        Me.UnderlyingAssetType = Reader.ReadByte()
        Me.UnderlyingAsset = ReadPaddedString(Reader, 4)
        Me.ProductGroupCode = ReadPaddedString(Reader, 6)
        Me.SpreadType = Reader.ReadByte()
        Me.Exchange = ReadPaddedString(Reader, 4)
        Me.InstrumentIDSource = Reader.ReadByte()
        Me.InstrumentType = Reader.ReadByte()
        Me.Currency = Reader.ReadByte()
        Me.SettlementCurrency = Reader.ReadByte()
        Me.MatchAlgorithm = Reader.ReadByte()
        Me.MinimumSize = Reader.ReadUInt32()
        Me.MaximumSize = Reader.ReadUInt32()
        Me.Tick = ReadPrice9(Reader)
        Me.UnitOfMeasure = ReadPaddedString(Reader, 5)
        Me.UnitOfMeasureQuantity = Reader.ReadUInt32()
        Me.TradingCollarVariationType = Reader.ReadByte()
        Me.TradingCollarVariation = ReadPrice9(Reader)
        ' Discards the filler that came from Padding and does not check its contents.
        Reader.ReadBytes(17)    ' junk
        ' The count is a 16-bit unsigned value, so it ranges from 0 to 65535. With 0 the loop does
        ' not run and Legs becomes an empty list.
        Dim Count As Integer = Reader.ReadUInt16()
        ' Reserves capacity for the count just read.
        Me.Legs = New List(Of ComplexInstrumentLeg)(Count)
        For Index As Integer = 0 To Count - 1
            Dim Leg As New ComplexInstrumentLeg
            Leg.InstrumentID = Reader.ReadUInt32
            Leg.LegRatioAndSide = Reader.ReadInt32
            Leg.MaturityMonthYear = ReadMonthYear(Reader)
            ' Skips the per-leg filler that came from LegPadding, so the next leg starts at the
            ' right offset.
            Reader.ReadBytes(9)
            Me.Legs.Add(Leg)
        Next
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)

        XMLUtil.SaveAttribute(Root, "StrategyID", Me.StrategyID)
        XMLUtil.SaveAttribute(Root, "UnderlyingAssetType", Me.UnderlyingAssetType.ToString)
        XMLUtil.SaveAttribute(Root, "UnderlyingAsset", Me.UnderlyingAsset)
        XMLUtil.SaveAttribute(Root, "ProductGroupCode", Me.ProductGroupCode)
        XMLUtil.SaveAttribute(Root, "SpreadType", Me.SpreadType.ToString)
        XMLUtil.SaveAttribute(Root, "Exchange", Me.Exchange)
        XMLUtil.SaveAttribute(Root, "InstrumentIDSource", Me.InstrumentIDSource.ToString)
        XMLUtil.SaveAttribute(Root, "InstrumentType", Me.InstrumentType.ToString)
        XMLUtil.SaveAttribute(Root, "Currency", Me.Currency)
        XMLUtil.SaveAttribute(Root, "SettlementCurrency", Me.SettlementCurrency)
        XMLUtil.SaveAttribute(Root, "MatchAlgorithm", Me.MatchAlgorithm.ToString)
        XMLUtil.SaveAttribute(Root, "MinimumSize", Me.MinimumSize)
        XMLUtil.SaveAttribute(Root, "MaximumSize", Me.MaximumSize)
        XMLUtil.SaveAttribute(Root, "Tick", Me.Tick)
        XMLUtil.SaveAttribute(Root, "UnitOfMeasure", Me.UnitOfMeasure)
        XMLUtil.SaveAttribute(Root, "UnitOfMeasureQuantity", Me.UnitOfMeasureQuantity)
        XMLUtil.SaveAttribute(Root, "TradingCollarVariationType", Me.TradingCollarVariationType.ToString)
        XMLUtil.SaveAttribute(Root, "TradingCollarVariation", Me.TradingCollarVariation)
        ' The Legs element is created in the empty namespace even when there are no legs. Neither
        ' filler is written to XML.
        Dim LegsNode = Root.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Legs", "")
        Root.AppendChild(LegsNode)
        For Each Leg In Me.Legs
            Dim LegNode = Root.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Leg", "")
            LegsNode.AppendChild(LegNode)
            XMLUtil.SaveAttribute(LegNode, "InstrumentID", Leg.InstrumentID)
            XMLUtil.SaveAttribute(LegNode, "LegRatioAndSide", Leg.LegRatioAndSide)
            XMLUtil.SaveAttribute(LegNode, "MaturityMonthYear", Leg.MaturityMonthYear)
        Next
    End Sub
End Class
