' Carries a last-sale message for one instrument. The layout is the base header, a 4-byte
' instrument ID, an 8-byte trade ID, one correction-number byte, a Price9-encoded price and a
' 4-byte size, written and read in that exact order. All fields are saved as XML attributes.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketLastSaleMessage
    Inherits MiaxAppMarketBase

    Public InstrumentID As UInteger
    Public TradeID As ULong
    Public CorrectionNumber As Byte
    Public Price As Decimal
    Public Size As UInteger

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.LastSaleMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentID)
        Writer.Write(Me.TradeID)
        ' CorrectionNumber is a single byte, so its value runs from 0 to 255.
        Writer.Write(Me.CorrectionNumber)
        WritePrice9(Writer, Me.Price)
        Writer.Write(Me.Size)
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentID = Reader.ReadUInt32()
        Me.TradeID = Reader.ReadUInt64()
        Me.CorrectionNumber = Reader.ReadByte()
        ' The price must be decoded with ReadPrice9 to mirror WritePrice9 in WriteBytes, or Size
        ' would be read from the wrong offset.
        Me.Price = ReadPrice9(Reader)
        Me.Size = Reader.ReadUInt32()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentID", Me.InstrumentID)
        XMLUtil.SaveAttribute(Root, "TradeID", Me.TradeID)
        XMLUtil.SaveAttribute(Root, "CorrectionNumber", Me.CorrectionNumber)
        XMLUtil.SaveAttribute(Root, "Price", Me.Price)
        XMLUtil.SaveAttribute(Root, "Size", Me.Size)
    End Sub
End Class
