' Carries an order modification. The layout is the base header, instrument ID, order ID, new
' price, new size and a flags byte, written and read in the same order.
Imports DALLEDEX.Messages.Miax.App.Market.Types

Public Class MiaxAppMarketModifyOrderMessage
    Inherits MiaxAppMarketBase

    Public InstrumentId As UInteger
    Public OrderId As ULong
    Public Price As Decimal
    Public Size As UInteger
    Public Flags As OrderModificationFlags

    Public Sub New()
    End Sub

    Public Sub New(Reader As System.IO.BinaryReader)
        ReadBytes(Reader)
    End Sub

    Protected Overrides Sub InitData()
        MyBase.InitData()
        Me.MessageType = MarketMessageType.ModifyOrderMessage
    End Sub

    Public Overrides Sub WriteBytes(Writer As IO.BinaryWriter)
        MyBase.WriteBytes(Writer)
        Writer.Write(Me.InstrumentId)
        Writer.Write(Me.OrderId)
        WritePrice9(Writer, Me.Price)
        Writer.Write(Me.Size)
        Writer.Write(CByte(Me.Flags))
    End Sub

    Public Overrides Sub ReadBytes(Reader As IO.BinaryReader)
        MyBase.ReadBytes(Reader)
        Me.InstrumentId = Reader.ReadUInt32()
        Me.OrderId = Reader.ReadUInt64
        Me.Price = ReadPrice9(Reader)
        Me.Size = Reader.ReadUInt32()
        ' The byte is kept as read, so bits with no named flag are preserved and WriteBytes writes
        ' them back unchanged.
        Me.Flags = Reader.ReadByte()
    End Sub

    Protected Overrides Sub WriteXML(ByRef Root As Xml.XmlNode)
        MyBase.WriteXML(Root)
        XMLUtil.SaveAttribute(Root, "InstrumentId", Me.InstrumentId)
        XMLUtil.SaveAttribute(Root, "OrderId", Me.OrderId)
        XMLUtil.SaveAttribute(Root, "Price", Me.Price)
        XMLUtil.SaveAttribute(Root, "Size", Me.Size)
        ' XML shows only whether the PositionLost bit is set, as a LostPosition boolean. No other
        ' flag bits are exported, so Flags cannot be rebuilt from the XML.
        XMLUtil.SaveAttribute(Root, "LostPosition", (Me.Flags And OrderModificationFlags.PositionLost) <> 0)
    End Sub
End Class
